Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Evaluates a formula against two string lists and returns a whole number. dat1 and dat2
    ''' come in as list IDs on the outer call and as list positions on nested calls. tempRA,
    ''' when given, is used for dth rolls. Steps run in this order: bracket evaluation, then
    ''' name lookup, then commands, then operators.
    ''' </summary>
    Function CheckLogicString2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal logicString As String, ByVal nestedCall As Integer, Optional ByRef tempRA As Random = Nothing) As Integer
        '3.75.2 Do not copy this logic to CheckLogicString3. CheckLogicString2 is a specialized function designed to parse bug fix 801 (dth(1,2)< ... which became popular with the
        '2154 mod. programming.  It is for bug report compatibility, while treating dth ourselves with more functionality.  CheckLogicString3 has normal dth handling, and should
        '   have improved bug fixes to it, including bug 801 and 802

        '3.75.5: Changed tempRa type to this to make it easier to program
        ' Note that nested_call variable can be used to count the number of time this function is called from itself
        'All the folllowing variables are for moving non-number variables (from stringlists, flags, ...) into this function
        'If we move string data instead rather than their value, we have more leweight to find them later (when given a searchphrase).
        'This should make the program kore lenient on its inputs by the user, reducing the user error 
        Dim list As Integer = 0
        Dim int_return As Integer = 0
        Dim charIndex As Integer, inQuotes As Integer
        Dim matchColumn1 As Integer, matchColumn2 As Integer, keyColumn As Integer, valueColumn As Integer
        Dim commaSeparator() As String
        Dim targetList As Integer
        Dim sortPass As Integer, sortIndex As Integer, tokenIndex As Integer, partIndex As Integer, rowIndex As Integer, itemIndex As Integer
        Dim matchText1 As String, matchText2 As String
        Dim matchValue1 As Integer = 0, matchValue2 As Integer = 0
        Dim loopAgain As Boolean, bracketsFound As Boolean
        Dim tokens() As String, listParts() As String, nameParts() As String
        Dim separators() As String, dotSeparator() As String
        Dim tr1 As String, tr2 As String = Nothing, tr3 As String
        Dim text As String, diceText As String, sidesText As String, limitText As String
        Dim leftText As String, rightText As String
        Dim baseName As String, propertyName As String
        Dim arg1 As String, arg2 As String, arg3 As String, arg4 As String
        Dim swap As String
        Dim openPos As Integer, pos As Integer, commaPos As Integer, prefixedPos As Integer, markPos As Integer, nextPos As Integer
        Dim curlyOpen As Integer, curlyClose As Integer
        Dim num1 As Integer, num2 As Integer, num3 As Integer
        Dim foundValue As Integer = 0, bestValue As Integer, numberCheck As Integer, roll As Integer
        Dim int_temp As Integer = 0
        Dim numericValue As Double
        Dim found As Boolean, allowed As Boolean, singlePart As Boolean, anyMatch As Boolean, rowMatches As Boolean

        'First we make sure the logicString entry is not already a valid number if so
        'This will streamline this function and ensure efficeny
        'If the logicString is only numbers (which means this function has no purpose) return back that number
        '3.75: If logic string is a string and not number, skip this if statement.
        If (Not IsNothing(logicString)) Then
            ' Text that converts to an integer and prints back identically is returned at
            ' once. 12 and -5 return directly; 012 or 12+0 fall through to full parsing.
            Dim temp As Integer = CintVal(logicString)
            If temp.ToString = logicString Then
                Return CintVal(logicString)
            End If
        End If
        int_return = 0

        '3.07.5: Added dth ID to this statement
        'Special forms of dth included here for low level character creation flow control.  Logic:
        'First request from list 1, create a random number
        'Then request from list 2, but only include those who have a lower value than list 1
        'If multiple list 2 values result, choose the highest one
        'If no list 2 values result, treat normally and return 0
        If InStr(logicString, "dth(") > 0 And InStr(logicString, "<") > 0 Then
            text = logicString.ToLower
            text = Trim(text)
            pos = InStr(text, "dth(")
            markPos = InStr(text, ",")
            num1 = InStr(text, ")<")
            ' The shortcut applies only when dth( comes before the first comma and that comma
            ' comes before )<. For dth(2,6)<8: dice text is 2, sides text is 6, and limit text
            ' is 8.
            If (num1 > markPos And markPos > pos And pos > 0) Then
                'This is a special type of look to see if there is a # < # value quickly.  Else we skip it
                'Get die information (which usually is a string from value of another stringlist value.)
                diceText = Mid(text, pos + 4, markPos - (pos + 4))
                '3.07.5: Get other side of display
                sidesText = Mid(text, markPos + 1, num1 - (markPos + 1))
                '3.07.5: Get maximum number
                limitText = Right(text, text.Length - (num1 + 1))
                'Make sure they are all numeric, else skip it
                If CintVal(limitText).ToString = limitText And CintVal(sidesText).ToString = sidesText And CintVal(diceText).ToString = diceText Then
                    num3 = 0
                    num1 = CintVal(diceText)
                    num2 = CintVal(sidesText)
                    If Not IsNothing(tempRA) Then
                        ' Next's upper bound is exclusive, so each roll is 1 to num2. Two
                        ' six-sided rolls give a sum from 2 to 12.
                        For roll = 1 To num1
                            num3 += tempRA.Next(1, num2 + 1)
                        Next
                    Else
                        For roll = 1 To num1
                            num3 += localRA.Next(1, num2 + 1)
                        Next
                    End If

                    ' The comparison is strictly less than, so dth(2,6)<8 returns 1 only for
                    ' sums 2 to 7.
                    If num3 < CintVal(limitText) Then
                        Return 1
                    Else
                        Return 0
                    End If
                End If
            End If
        End If
        '3.75.2: Replaced Che with Chk
        logicString = System.Text.RegularExpressions.Regex.Replace(logicString, "(?<![A-Za-z0-9_])che(?=\s*[\(\[\{])", "chk")
        logicString = System.Text.RegularExpressions.Regex.Replace(logicString, "(?<![A-Za-z0-9_])CHE(?=\s*[\(\[\{])", "chk")
        ' Only the outer call converts IDs, lowercases and strips spaces. Nested calls pass 1
        ' and already hold list positions, so converting them again would use the wrong list.
        If nestedCall < 1 Then
            'Change the numbers into something the function can understand
            '3.37: Changed ID to listpos number format (above), int1 and int2 to dat1 and dat2.
            dat1 = game.HandyFunctionsObj.GetStringListByID(dat1)
            dat2 = game.HandyFunctionsObj.GetStringListByID(dat2)
            'Make all variables lowercase to prevent errors.  INVALID used instead of invalid.
            logicString = logicString.ToLowerInvariant()
            '3.37.9: Added reflect, verifiedrecuit, delete extra spaces
            'allies=12,min=2 or allies=14

            '3.62: Moved into one if statement below so most people can code again
            If game.Data.Product = 6 Then
                ' When Product is 6, spaces inside double quotes are kept. The other branch
                ' removes every space.
                charIndex = 1
                inQuotes = 0
                Do While charIndex <= logicString.Length
                    tr1 = Mid(logicString, charIndex, 1)
                    If LCase(tr1) = """" Then
                        If inQuotes = 1 Then
                            inQuotes = 0
                        Else
                            inQuotes = 1
                        End If
                    End If
                    If tr1 = " " And inQuotes <> 1 Then

                        ' charIndex is not advanced after a deletion because the next
                        ' character moves into the same position.
                        If charIndex > 1 Then
                            logicString = Left(logicString, charIndex - 1) & Mid(logicString, charIndex + 1)
                        Else
                            logicString = Mid(logicString, charIndex + 1)
                        End If
                    Else
                        charIndex += 1
                    End If
                Loop

            Else
                logicString = logicString.Replace(" ", "")
            End If

            bracketsFound = True
            'parse out any extra brackets around parentheses representing integers
            'ie 312987[5] > 3129875
            'ie 2[1273] > 2127
            'Function contains min(2,3) or min[3,4] or min{2,4} function syntax used.
            If InStr(logicString, "(") > 0 Then
                'First, trim all known text from logicString.
                'Must be an attribute, not item, flag/stringlist.
                pos = InStr(logicString, "rnd(")
                ' Each known function name is handed to Helper_ChangeStringBrackets only when
                ' its "name(" form is present. pos is used only as a found flag.
                If pos > 0 Then
                    logicString = Helper_ChangeStringBrackets(logicString, "rnd(")
                End If

                pos = InStr(logicString, "min(")
                If pos > 0 Then
                    logicString = Helper_ChangeStringBrackets(logicString, "min(")
                End If
                pos = InStr(logicString, "inv(")
                If pos > 0 Then
                    logicString = Helper_ChangeStringBrackets(logicString, "inv(")
                End If
                pos = InStr(logicString, "max(")
                If pos > 0 Then
                    logicString = Helper_ChangeStringBrackets(logicString, "max(")
                End If
                pos = InStr(logicString, "abs(")
                If pos > 0 Then
                    logicString = Helper_ChangeStringBrackets(logicString, "abs(")
                End If
                pos = InStr(logicString, "dth(")
                If pos > 0 Then
                    logicString = Helper_ChangeStringBrackets(logicString, "dth(")
                End If
                pos = InStr(logicString, "chk(")
                If pos > 0 Then
                    logicString = Helper_ChangeStringBrackets(logicString, "chk(")
                End If
                pos = InStr(logicString, "exe(")
                If pos > 0 Then
                    logicString = Helper_ChangeStringBrackets(logicString, "exe(")
                End If
            End If
        End If

        bracketsFound = True
        loopAgain = True

        'Scan logic formula for brackets [] or ().  Resolve these and recheck if all brackest are resolved.
        Do While bracketsFound = True
            bracketsFound = False
            loopAgain = True
            'Scan formula for brackets () which do not contain commas.  This indicates a function.

            Do While loopAgain = True
                loopAgain = False
                'Check for brackets that are only ()
                openPos = InStrRev(logicString, "(")
                If openPos > 0 Then
                    pos = InStr(openPos, logicString, ")")
                    commaPos = InStr(openPos, logicString, ",")
                    curlyOpen = InStr(openPos, logicString, "{") 'Curly bracket check is for functions that use this parsing as part of the function (delete string list, stringlist, etc)
                    curlyClose = InStr(openPos, logicString, "}") 'Curly bracket check is for functions that use this parsing as part of the function.
                    'Make sure no brackets are between openPos and pos, or that the bracket is out of the curly brackets range (SEPERATE THESE TWO CONDITIONS)
                    If pos > 0 And (commaPos = 0 Or ((commaPos > pos Or (curlyOpen < commaPos And curlyClose > commaPos And curlyClose < pos And curlyOpen < pos)))) Then

                        ' Because openPos is the last ( in the string, markPos always equals
                        ' openPos here.
                        markPos = InStrRev(logicString, "(", pos)
                        If markPos > 0 Then
                            loopAgain = True
                            bracketsFound = True
                            'The substring inside the brackets only needs to be processed.
                            tr1 = logicString.Substring(markPos, pos - markPos - 1)
                            'Only replace this substring.
                            num1 = CheckLogicString2(dat1, dat2, tr1, 1)
                            tr1 = Left(logicString, markPos - 1) & num1.ToString & Mid(logicString, pos + 1)
                            logicString = tr1
                        End If
                    End If
                End If
            Loop
            'Scan formula for brackets [] which may contain commas which indicate a list to process.  Unless the comma is in a range within {} brackets.
            loopAgain = True
            Do While loopAgain = True
                loopAgain = False
                'Then check for brackets that are only []
                openPos = InStrRev(logicString, "[")
                If openPos > 0 Then
                    pos = InStr(openPos, logicString, "]")
                    ' markPos keeps the ] position because pos may be moved to the comma
                    ' further down.
                    markPos = pos
                    commaPos = InStr(openPos, logicString, ",")
                    curlyOpen = InStr(openPos, logicString, "{") 'Curly bracket check is for functions that use this parsing as part of the function (delete string list, stringlist, etc)

                    'If brackets contains commas, do a special check to ensure that it can be parsed.  This usually breaks when dth{ comma } and stringlist[1,2,3] are both in the [] brackets.
                    'In this situation, we process stringlist[1,2,3] first and then try to process dth{4,5} afterwards.  This logic was originally included in dowhendata_call1 and reproduced again here for the neccesary function.
                    'This is also important for flags and globals in the [] bracket referencing them.

                    'Start: simulate 'golden commas' (outside of {} ranges) to see if anything is in[d_1,1,2]
                    'If commas exist in a []{} group then markPos or curlyClose and that kind of logic would allow this to parse correctly.
                    If InStr(commaPos + 1, logicString, ",") > 0 And InStr(commaPos + 1, logicString, ",") < pos And (curlyOpen < openPos Or curlyOpen > InStr(commaPos + 1, logicString, ",")) Then
                        tr1 = ""
                        '3.37.9: Do some more brackets checking for [] which seem to break parsing
                        tr2 = Mid(logicString, openPos + 1, pos - openPos - 1)
                        ' Empty entries are dropped, so [1,,2] becomes {1,2}.
                        listParts = tr2.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                        For partIndex = 0 To listParts.GetUpperBound(0)
                            tr3 = listParts(partIndex)
                            If game.Data.Product = 6 Then
                                '3.62: Rewrote this to better check for valid MML command formats, fixing a -reported- bug in MML.
                                If InStr(tr3, """") > 0 Then
                                    tr1 += tr3
                                Else
                                    num1 = CheckLogicString2(dat1, dat2, tr3, 1)
                                    tr1 += num1.ToString
                                End If
                            Else
                                num1 = CheckLogicString2(dat1, dat2, tr3, 1)
                                tr1 += num1.ToString

                            End If
                            If partIndex < listParts.GetUpperBound(0) Then
                                tr1 += ","
                            End If
                        Next
                        tr2 = tr1
                        tr1 = Left(logicString, openPos - 1) & "{"
                        tr1 += tr2
                        tr1 += "}" & Mid(logicString, markPos + 1)
                        loopAgain = True
                        logicString = tr1


                    ElseIf (commaPos < pos And commaPos > 0) Then
                        'This brackets contains commans.  This designates a list of commands.
                        'I plan on just taking the first variable in this case for now and seeing how I may expand this later.
                        If commaPos < pos Then pos = commaPos
                        If pos > 0 Then
                            tr2 = Mid(logicString, openPos + 1, pos - openPos - 1)
                            num1 = CheckLogicString2(dat1, dat2, tr2, 1)

                            tr2 = Mid(logicString, pos + 1, markPos - pos - 1)
                            num2 = CheckLogicString2(dat1, dat2, tr2, 1)


                            tr1 = Left(logicString, openPos - 1) & "{" & num1.ToString & "," & num2.ToString & "}" & Mid(logicString, markPos + 1)
                            tr2 = tr1
                            loopAgain = True
                            bracketsFound = True
                            logicString = tr2
                        End If
                    ElseIf openPos > 0 And pos > openPos Then '3.75.2: replaced same code with new block due to brackets rewrite. "pos > openPos" condition frees condition of price bracket.
                        'If no comma is found
                        tr2 = Mid(logicString, openPos + 1, pos - openPos - 1)
                        num1 = CheckLogicString2(dat1, dat2, tr2, 1)
                        tr1 = Left(logicString, openPos - 1) & "{" & num1.ToString & "}" & Mid(logicString, markPos + 1)
                        tr2 = tr1
                        loopAgain = True
                        bracketsFound = True
                        logicString = tr2
                    End If
                End If
            Loop
        Loop

        'Do not change any . below to a value.  These specify stringlist.stringname or stringlist.data.  A . is not another bracket.
        separators = New String() {"abs[", "inv[", "chk[", "exe[", "dth[", "rnd[", "max[", "min[", "]", ",", "*", "/", "+", "-", "+-", "*-", "&", "|", "<=", ">=", ">", "<", "==", "!=", "(", "((", ")", "))", "{", "}"}
        dotSeparator = New String() {"."}
        ' Operators and brackets are removed, so the tokens are operand names and numbers. A
        ' dot is not a separator, so list.name stays one token.
        tokens = logicString.Split(separators, StringSplitOptions.RemoveEmptyEntries)

        'Last character try to change the order of checking from longest to shortest string.  This ensures longer keywords do not
        'Conflict with smaller keywords.  I am hoping this will fix most string interactions
        For sortPass = 0 To tokens.GetUpperBound(0)
            For sortIndex = 0 To tokens.GetUpperBound(0) - 1
                If tokens(sortIndex).Length < tokens(sortIndex + 1).Length Then
                    swap = tokens(sortIndex)
                    tokens(sortIndex) = tokens(sortIndex + 1)
                    tokens(sortIndex + 1) = swap
                End If
            Next
        Next
        For tokenIndex = 0 To tokens.GetUpperBound(0)

            singlePart = False
            '3.7: Replaced "." with dotSeparator(0) to temp fix a syntax error
            nameParts = tokens(tokenIndex).Split(dotSeparator, StringSplitOptions.None)
            If nameParts.GetUpperBound(0) > 0 Then
                baseName = nameParts(0)
                propertyName = nameParts(1)
            Else
                baseName = tokens(tokenIndex)
                propertyName = ""
                singlePart = True
            End If
            found = False
            allowed = True
            '3.62: Changed value to not allow strings to banned values.  This is a catch all, should be used by all forms of bugfixing codes
            If game.Data.Product = 6 Then
                If InStr(baseName, """") > 0 Then
                    allowed = False
                End If
            End If
            If allowed = True Then
                '3.75.16: Changed topmost section to make sure the value can be converted into a number.  If it can, skip it.  This should improve performance.
                If singlePart = True Then
                    'Ensure value only has one entry while running the value.
                    numericValue = Val(baseName)
                    ' Tokens that Val prints back unchanged are plain numbers and skip every
                    ' list lookup.
                    If numericValue.ToString <> baseName Then
                        'This for loop adds al entries to a stringlist to this function if they do not fit; so stuff can be added into it if needed.
                        '3.75.17: Fix range error
                        found = False
                        For rowIndex = 0 To game.Data.StringListObj(dat2).Length
                            ' This matches column 0 without regard to case and takes column 1
                            ' from the first matching row.
                            If String.Equals(baseName, game.Data.StringListObj(dat2).Data(rowIndex, 0), StringComparison.OrdinalIgnoreCase) Then
                                found = True
                                foundValue = CInt(Val(game.Data.StringListObj(dat2).Data(rowIndex, 1)))
                                Exit For
                            End If

                        Next
                        If found Then
                            'More fine tuning, replace using listpos to replace off str2 at 1.
                            logicString = logicString.Replace(tokens(tokenIndex), foundValue.ToString)
                        End If

                        '3.5: Look through both stringlist for maximum usefulness
                        '3.62.10: Only do this if the en version is not being checked
                        If game.Data.Product <> 7 Then
                            If found = False Then
                                For rowIndex = 0 To game.Data.StringListObj(dat1).Length
                                    If String.Equals(baseName, game.Data.StringListObj(dat1).Data(rowIndex, 0), StringComparison.OrdinalIgnoreCase) Then
                                        found = True
                                        foundValue = CintVal(game.Data.StringListObj(dat1).Data(rowIndex, 1))
                                        Exit For
                                    End If

                                Next
                                If found Then
                                    'More fine tuning, replace using listpos to replace off str2 at 1.
                                    logicString = logicString.Replace(tokens(tokenIndex), foundValue.ToString)
                                End If
                            End If

                        End If
                    End If
                End If

                'Strings with just numbers are allowed into this function (which should have been changed to IDs before reaching this point, or value inputted instead of ID)
                If singlePart = False Or found = False Then
                    'value is just a string look for the string using stringlist 1

                    For rowIndex = 0 To game.Data.StringListObj(dat1).Length
                        ' found is reset for every row. A row that matches no target item lets
                        ' the search move on to the next row with the same name.
                        found = False
                        If String.Equals(baseName, game.Data.StringListObj(dat1).Data(rowIndex, 0), StringComparison.OrdinalIgnoreCase) Then
                            targetList = game.HandyFunctionsObj.GetStringListByID(CintVal(game.Data.StringListObj(dat1).Data(rowIndex, 1)))
                            matchColumn1 = CintVal(game.Data.StringListObj(dat1).Data(rowIndex, 2))
                            matchColumn2 = CintVal(game.Data.StringListObj(dat1).Data(rowIndex, 4))
                            keyColumn = CintVal(game.Data.StringListObj(dat1).Data(rowIndex, 6))
                            valueColumn = CintVal(game.Data.StringListObj(dat1).Data(rowIndex, 7))
                            matchText1 = game.Data.StringListObj(dat1).Data(rowIndex, 3)
                            matchText2 = game.Data.StringListObj(dat1).Data(rowIndex, 5)
                            '3.7: Changed cc > -1 to cc > -1 to fix 0 lengthstringlist fix
                            'Check for logic version 2 using string instead of value on non-value portions of stringlistobj.  This finds stuff like 0,strenth,4,=,armor,charm,1 in some logicstrings
                            If matchColumn1 > -1 Then
                                numberCheck = CintVal(matchText1)
                                '3.75.17: Fix data(, fix range error
                                If numberCheck.ToString <> Trim(matchText1) Then
                                    matchValue1 = CintVal(game.Data.StringListObj(dat2).GetData(0, matchText1, 1))
                                Else
                                    matchValue1 = CintVal(matchText1)
                                End If
                            End If
                            If matchColumn2 > -1 Then
                                numberCheck = CintVal(matchText2)
                                If numberCheck.ToString <> Trim(matchText2) Then
                                    matchValue2 = CintVal(game.Data.StringListObj(dat2).GetData(0, matchText2, 1))
                                Else
                                    matchValue2 = CintVal(matchText2)
                                End If
                            End If

                            bestValue = 0
                            anyMatch = False

                            For itemIndex = 0 To game.Data.StringListObj(targetList).Length

                                'look for ones which partly match find from EXE
                                '3.75.17: fix data(, range error
                                '3.75.18: Changed this check to allow even if all values pass.  This allows disabled stuff in stringlists to be activated if all parameters pass
                                'So if in stringlist 0 some items have no time {4} and %rest, they can be activaed if the rest of the parameter conditions are met.
                                rowMatches = True
                                If matchColumn1 > -1 Then
                                    If CintVal(game.Data.StringListObj(targetList).Data(itemIndex, matchColumn1)) <> matchValue1 Then
                                        rowMatches = False
                                    End If
                                End If
                                If matchColumn2 > -1 Then
                                    If CintVal(game.Data.StringListObj(targetList).Data(itemIndex, matchColumn2)) <> matchValue2 Then
                                        rowMatches = False
                                    End If
                                End If
                                '%437: Charm,xor,ALLY,lt,2,XOR,Charm,>=,2
                                '3.75.17: Max story foot fix (been there for weeks, it just exposed the bug as I added variables)
                                If keyColumn > -1 Then
                                    'Compare the request to a number or a variable depending on the syntax.
                                    numberCheck = CintVal(propertyName)
                                    ' A numeric property is compared as a number against the
                                    ' key column. Any other property is compared as text,
                                    ' without regard to case.
                                    If numberCheck.ToString <> propertyName Then
                                        If String.Equals(propertyName, game.Data.StringListObj(targetList).Data(itemIndex, keyColumn), StringComparison.OrdinalIgnoreCase) = False Then
                                            rowMatches = False
                                        End If
                                    Else
                                        If CintVal(game.Data.StringListObj(targetList).Data(itemIndex, keyColumn)) <> CintVal(propertyName) Then
                                            rowMatches = False
                                        End If
                                    End If

                                End If
                                If rowMatches = True Then
                                    'Look for something to set int_return value
                                    If valueColumn = -1 And CintVal(propertyName) >= 0 Then
                                        foundValue = CintVal(game.Data.StringListObj(targetList).Data(itemIndex, CintVal(propertyName)))
                                    Else
                                        foundValue = CintVal(game.Data.StringListObj(targetList).Data(itemIndex, valueColumn))
                                    End If
                                    'Code to get high or low value of list if fields are blank
                                    If foundValue > bestValue Or (foundValue < 0 And bestValue = 0) Then
                                        bestValue = foundValue
                                    End If
                                    anyMatch = True
                                End If
                            Next
                            If anyMatch = True Then
                                found = True
                                foundValue = bestValue
                            End If
                            'If we found a suitable string on list1, work it into this string.
                            If found Then
                                Exit For
                            End If
                        End If
                        'End of stringlist checks 0, in future I want to work on making all display keyword look in list one (de result list) 
                        'before any other list.  So errors in the value list are not inserted into the display text

                    Next 'End of input list
                    If found Then
                        logicString = logicString.Replace(tokens(tokenIndex), foundValue.ToString)
                    Else
                        'Finalizing find of variable as value
                        numberCheck = CintVal(Trim(tokens(tokenIndex)))
                        '3.07: Found invalid command crashing my game, but I cannot reproduce it.
                        If numberCheck.ToString <> Trim(tokens(tokenIndex)) And InStr(tokens(tokenIndex), "(") < 1 And InStr(tokens(tokenIndex), ")") < 1 And InStr(tokens(tokenIndex), "{") < 1 And InStr(tokens(tokenIndex), "}") < 1 Then
                            If tokens(tokenIndex) <> "dth" And tokens(tokenIndex) <> "rnd" And tokens(tokenIndex) <> "min" And tokens(tokenIndex) <> "max" And tokens(tokenIndex) <> "inv" And tokens(tokenIndex) <> "chk" And tokens(tokenIndex) <> "exe" And tokens(tokenIndex) <> "abs" Then
                                logicString = logicString.Replace(tokens(tokenIndex), "0")

                            End If
                        End If
                    End If
                End If
            End If
        Next
        loopAgain = True
        '3.74: Use another string split method unity can understand
        commaSeparator = New String() {","}

        'Start my new theorized flow of function
        'Calculate command functions
        If InStr(logicString, "{") > 0 Then
            Do While loopAgain = True
                loopAgain = False
                pos = InStr(logicString, "rnd{")
                If pos > 0 Then
                    markPos = InStr(pos, logicString, "}")
                    If markPos > 0 And markPos > pos Then
                        loopAgain = True
                        text = Mid(logicString, pos + 4, markPos - (pos + 4))
                        tokens = text.Split(commaSeparator, StringSplitOptions.None)
                        ' rnd, min, inv and max need at least two comma-separated values; any
                        ' further values are ignored.
                        num1 = CintVal(tokens(0))
                        num2 = CintVal(tokens(1))
                        'Search for random number generation
                        num3 = RandyNumber.Next(num1, num2 + 1)
                        logicString = Left(logicString, pos - 1) & num3.ToString & Mid(logicString, markPos + 1)
                    End If
                End If
            Loop
            loopAgain = True
            Do While loopAgain = True
                loopAgain = False
                pos = InStr(logicString, "min{")
                If pos > 0 Then
                    markPos = InStr(pos, logicString, "}")
                    If markPos > 0 And markPos > pos Then
                        loopAgain = True
                        text = Mid(logicString, pos + 4, markPos - (pos + 4))
                        tokens = text.Split(commaSeparator, StringSplitOptions.None)
                        num1 = CintVal(tokens(0))
                        num2 = CintVal(tokens(1))
                        num3 = Math.Min(num1, num2)
                        logicString = Left(logicString, pos - 1) & num3.ToString & Mid(logicString, markPos + 1)
                    End If
                End If
            Loop
            loopAgain = True
            Do While loopAgain = True
                loopAgain = False
                pos = InStr(logicString, "inv{")
                If pos > 0 Then
                    markPos = InStr(pos, logicString, "}")
                    If markPos > 0 And markPos > pos Then
                        loopAgain = True
                        text = Mid(logicString, pos + 4, markPos - (pos + 4))
                        tokens = text.Split(commaSeparator, StringSplitOptions.None)
                        num1 = CintVal(tokens(0))
                        num2 = CintVal(tokens(1))
                        num3 = GetInversePercentage(num1, num2, 100)
                        logicString = Left(logicString, pos - 1) & num3.ToString & Mid(logicString, markPos + 1)
                    End If
                End If
            Loop
            loopAgain = True
            Do While loopAgain = True
                loopAgain = False
                pos = InStr(logicString, "abs{")
                If pos > 0 Then
                    markPos = InStr(pos, logicString, "}")
                    If markPos > 0 And markPos > pos Then
                        loopAgain = True
                        text = Mid(logicString, pos + 4, markPos - (pos + 4))
                        num3 = CintVal(text)
                        num3 = Math.Abs(num3)
                        logicString = Left(logicString, pos - 1) & num3.ToString & Mid(logicString, markPos + 1)
                    End If
                End If
            Loop
            'Here are all the new calculations which I've PLANNED on including for quiet sometime.  This creates a new building block
            'I've always wanted to do with programming, which should be especially fun to experiment with.
            loopAgain = True
            Do While loopAgain = True
                loopAgain = False
                pos = InStr(logicString, "max{")
                If pos > 0 Then
                    markPos = InStr(pos, logicString, "}")
                    If markPos > 0 And markPos > pos Then
                        loopAgain = True
                        text = Mid(logicString, pos + 4, markPos - (pos + 4))
                        tokens = text.Split(commaSeparator, StringSplitOptions.None)
                        num1 = CintVal(tokens(0))
                        num2 = CintVal(tokens(1))
                        num3 = Math.Max(num1, num2)
                        logicString = Left(logicString, pos - 1) & num3.ToString & Mid(logicString, markPos + 1)
                    End If
                End If
            Loop
            loopAgain = True
            Do While loopAgain = True
                'dth{x,y} = sum of X amount of range Y dice rolls
                loopAgain = False
                pos = InStr(logicString, "dth{")
                If pos > 0 Then
                    markPos = InStr(pos, logicString, "}")
                    If markPos > 0 And markPos > pos Then
                        loopAgain = True
                        text = Mid(logicString, pos + 4, markPos - (pos + 4))
                        tokens = text.Split(commaSeparator, StringSplitOptions.None)
                        num1 = CintVal(tokens(0))
                        num2 = CintVal(tokens(1))
                        num3 = 0

                        If game.EditObj.se1_DthAverage = True Then
                            ' In average mode a roll is num1 times the mean face, rounded by
                            ' CInt to even. dth{3,6} gives 10.5, which rounds to 10; dth{1,6}
                            ' gives 3.5, which rounds to 4.
                            num3 += CInt(num1 * ((num2 + 1) / 2))
                        Else
                            If Not IsNothing(tempRA) Then
                                For roll = 1 To num1
                                    num3 += tempRA.Next(1, num2 + 1)
                                Next
                            Else
                                For roll = 1 To num1
                                    num3 += localRA.Next(1, num2 + 1)
                                Next
                            End If
                        End If

                        logicString = Left(logicString, pos - 1) & num3.ToString & Mid(logicString, markPos + 1)
                    End If
                End If
            Loop
            loopAgain = True
            Do While loopAgain = True
                'Add interaction with chk{} which does a DoCheck
                loopAgain = False
                pos = InStr(logicString, "chk{")
                If pos > 0 Then
                    markPos = InStr(pos, logicString, "}")
                    If markPos > 0 And markPos > pos Then
                        loopAgain = True
                        text = Mid(logicString, pos + 4, markPos - (pos + 4))
                        tokens = text.Split(commaSeparator, StringSplitOptions.None)
                        num1 = 0
                        arg1 = "0"
                        arg2 = "0"
                        arg3 = "0"
                        arg4 = "0"
                        ' Missing chk or exe arguments default to 0 and "0". The text DoCheck
                        ' returns is spliced in as-is.
                        If tokens.GetUpperBound(0) >= 0 Then num1 = CintVal(tokens(0))
                        If tokens.GetUpperBound(0) >= 1 Then arg1 = tokens(1)
                        If tokens.GetUpperBound(0) >= 2 Then arg2 = tokens(2)
                        If tokens.GetUpperBound(0) >= 3 Then arg3 = tokens(3)
                        If tokens.GetUpperBound(0) >= 4 Then arg4 = tokens(4)
                        tr1 = DoCheck(num1, arg1, arg2, arg3, arg4, -1)
                        logicString = Left(logicString, pos - 1) & tr1 & Mid(logicString, markPos + 1)
                    End If
                End If
            Loop
            loopAgain = True
            Do While loopAgain = True
                'exe{area,r1,r2,r3,r4,r5}
                '3.37.9: Added condition list aka r5.
                loopAgain = False
                pos = InStr(logicString, "exe{")
                If pos > 0 Then
                    markPos = InStr(pos, logicString, "}")
                    If markPos > 0 And markPos > pos Then
                        loopAgain = True
                        text = Mid(logicString, pos + 4, markPos - (pos + 4))
                        tokens = text.Split(commaSeparator, StringSplitOptions.None)
                        num1 = 0
                        arg1 = "0"
                        arg2 = "0"
                        arg3 = "0"
                        arg4 = "0"
                        tr1 = ""
                        If tokens.GetUpperBound(0) >= 0 Then num1 = CintVal(tokens(0))
                        If tokens.GetUpperBound(0) >= 1 Then arg1 = tokens(1)
                        If tokens.GetUpperBound(0) >= 2 Then arg2 = tokens(2)
                        If tokens.GetUpperBound(0) >= 3 Then arg3 = tokens(3)
                        If tokens.GetUpperBound(0) >= 4 Then arg4 = tokens(4)
                        If tokens.GetUpperBound(0) >= 5 Then tr1 = tokens(5)
                        'For the MML language, remove " from strings, which break MML when searching for numbers and stuff
                        If game.Data.Product = 6 Then
                            arg1 = arg1.Replace("""", "")
                            arg2 = arg2.Replace("""", "")
                            arg3 = arg3.Replace("""", "")
                            arg4 = arg4.Replace("""", "")
                        End If
                        ' DoExec is run for its effects only. The exe{...} text is removed and
                        ' leaves nothing in the formula.
                        Call DoExec(-1, num1, arg1, arg2, arg3, arg4, tr1)
                        tr1 = ""
                        logicString = Left(logicString, pos - 1) & tr1 & Mid(logicString, markPos + 1)
                    End If
                End If
            Loop

        End If

        '/* now attempt to evaluate command */
        list = 0

        ' A double minus becomes a plus, so 5--3 is evaluated as 5+3 = 8.
        logicString = logicString.Replace("--", "+")
        ' Parentheses the bracket loop could not resolve are dropped here. Their contents are
        ' then evaluated flat using the pass order below.
        logicString = logicString.Replace("(", "")
        logicString = logicString.Replace(")", "")
        Dim neg As Boolean = False
        ' A leading minus is held in neg and given to the first left operand, so -2*3 is read
        ' as (-2)*3.
        If logicString.Length > 1 Then
            If Left(logicString, 1) = "-" Then
                logicString = Mid(logicString, 2)
                neg = True
            End If
        End If
        ' Operator passes run from -1 to 14 in a fixed order: *- * / +- - + >= <= != == > < |
        ' & and <-. So subtraction is done before addition, | before &, and all arithmetic
        ' before any comparison. Pass 14 has no operator of its own.
        list = -1
        Do
            loopAgain = True
            Do While loopAgain = True
                tr1 = logicString


                ' *-, +- and <- become two-character tokens first so their minus is not masked
                ' or read as a separate subtraction. £ is one character, so tr1 keeps exactly
                ' the length of logicString.
                tr1 = tr1.Replace("*-", "%%")
                tr1 = tr1.Replace("+-", "~~")
                tr1 = tr1.Replace("<-", "££")




                ' tr1 is a mask of logicString, rebuilt on every loop. Every operator except
                ' this pass's one is overwritten with $ signs of the same length, so a
                ' position found in tr1 can be read straight out of logicString.
                If list <> -1 Then tr1 = tr1.Replace("%%", "$$")
                If list <> 0 Then tr1 = tr1.Replace("*", "$")
                If list <> 1 Then tr1 = tr1.Replace("/", "$")
                If list <> 2 Then tr1 = tr1.Replace("~~", "$$")
                If list <> 4 Then tr1 = tr1.Replace("+", "$")
                If list <> 13 Then tr1 = tr1.Replace("££", "$$")
                ' The minus stays visible in the > and < passes so a right operand keeps its
                ' sign. For example, 5>-3 reads -3 as the right operand; masking it would
                ' leave an empty operand.
                If list <> 3 And list <> 10 And list <> 9 Then tr1 = tr1.Replace("-", "$")
                ' >= and <= are masked before the bare > and < lines run, so passes 9 and 10
                ' never match half of a two-character comparison.
                If list <> 5 Then tr1 = tr1.Replace(">=", "$$")
                If list <> 6 Then tr1 = tr1.Replace("<=", "$$")
                If list <> 7 Then tr1 = tr1.Replace("!=", "$$")
                If list <> 8 Then tr1 = tr1.Replace("==", "$$")
                ' > is left unmasked in pass 5 and < in pass 6. Replacing them there would
                ' turn >= into $= and <= into $=, and the pass would find nothing.
                If list <> 9 And list <> 5 Then tr1 = tr1.Replace(">", "$") '3.52: Was 10 should be 11
                If list <> 10 And list <> 6 Then tr1 = tr1.Replace("<", "$") '3.52: Was 11 should be 10
                If list <> 11 Then tr1 = tr1.Replace("|", "$")
                If list <> 12 Then tr1 = tr1.Replace("&", "$")
                If list = -1 Then tr2 = "%%"
                If list = 0 Then tr2 = "*"
                If list = 1 Then tr2 = "/"
                If list = 4 Then tr2 = "+"
                If list = 2 Then tr2 = "~~"
                If list = 3 Then tr2 = "-"
                If list = 5 Then tr2 = ">="
                If list = 6 Then tr2 = "<="
                If list = 7 Then tr2 = "!="
                If list = 8 Then tr2 = "=="
                If list = 9 Then tr2 = ">"
                If list = 10 Then tr2 = "<"
                If list = 11 Then tr2 = "|"
                If list = 12 Then tr2 = "&"
                ' Pass 14 sets no operator, so tr2 keeps ££ from pass 13. Because ££ is masked
                ' in pass 14, that pass never matches.
                If list = 13 Then tr2 = "££"
                loopAgain = False
                pos = InStr(tr1, tr2)
                ' A minus right after this pass's operator is the sign of the right operand.
                If pos > 0 AndAlso Mid(logicString, pos + tr2.Length, 1) = "-" Then tr1 = Left(tr1, pos + tr2.Length - 1) & "-" & Mid(tr1, pos + tr2.Length + 1)
                ' An operator right after another operator is a sign, not this operation.
                ' While any such pair exists, this pass leaves the string alone.
                prefixedPos = InStr(tr1, "$" & tr2)
                If prefixedPos < 1 And pos > 0 And tr2.Length = 1 Then
                    ' Later copies of the same one-character operator are masked so the right
                    ' operand stops at the next one. This gives left-to-right order: 10-3-2 is
                    ' masked to 10-3$2, which gives 7-2 and then 5.
                    nextPos = InStr(pos + 1, tr1, tr2)
                    If nextPos > pos + 1 Then

                        tr1 = Left(tr1, nextPos - 1) & Mid(tr1, nextPos).Replace(tr2, "$")

                    End If
                End If
                ' pos must be above 1 so there is a left operand. An operator in the first
                ' position is never evaluated.
                If pos > 1 And prefixedPos < 1 Then
                    'Find the start of the left value
                    markPos = InStrRev(tr1, "$", pos)
                    'Get the xvalue
                    If markPos > 0 And markPos < pos Then
                        leftText = Mid(logicString, markPos + 1, pos - markPos - 1)
                        num1 = CintVal(leftText)
                    Else
                        ' With no $ before the operator, the left operand runs from the start
                        ' of the string. A leading minus held in neg is applied here once and
                        ' then cleared.
                        leftText = Left(logicString, pos - 1)
                        num1 = CintVal(leftText)
                        If neg Then
                            num1 = -num1
                            neg = False
                        End If
                    End If
                    num2 = InStr(pos + 1, tr1, "$")
                    If num2 > 0 And num2 > pos Then
                        rightText = Mid(logicString, pos + tr2.Length, num2 - (pos + tr2.Length))
                        num3 = CintVal(rightText)
                    Else
                        rightText = Mid(logicString, pos + tr2.Length)
                        num3 = CintVal(rightText)
                    End If
                    loopAgain = True
                    ' *- multiplies by the negated right operand: 4*-3 gives -12.
                    If list = -1 Then int_temp = num1 * (num3 * -1)
                    If list = 0 Then int_temp = num1 * num3
                    ' Division rounds toward negative infinity, so -7/2 gives -4. A zero
                    ' divisor is treated as 1, as the event SetVar division does.
                    If list = 1 And num3 = 0 Then num3 = 1
                    If list = 1 Then int_temp = CInt(Math.Floor(num1 / num3))
                    If list = 4 Then int_temp = num1 + num3
                    ' +- subtracts: 5+-2 gives 3.
                    If list = 2 Then int_temp = num1 - num3
                    If list = 3 Then int_temp = num1 - num3
                    If list = 5 Then If num1 >= num3 Then int_temp = 1 Else int_temp = 0 '3.08: was list=8, changed to >=
                    If list = 6 Then If num1 <= num3 Then int_temp = 1 Else int_temp = 0
                    If list = 7 Then If num1 <> num3 Then int_temp = 1 Else int_temp = 0
                    If list = 8 Then If num1 = num3 Then int_temp = 1 Else int_temp = 0
                    If list = 9 Then If num1 > num3 Then int_temp = 1 Else int_temp = 0
                    If list = 10 Then If num1 < num3 Then int_temp = 1 Else int_temp = 0
                    ' & and | treat only the value 1 as true, so 2&1 gives 0.
                    If list = 12 Then If num1 = 1 And num3 = 1 Then int_temp = 1 Else int_temp = 0
                    ' <- compares against the negated right operand: 1<-2 tests 1 < -2 and
                    ' gives 0.
                    If list = 13 Then If num1 < -num3 Then int_temp = 1 Else int_temp = 0
                    If list = 11 Then If num1 = 1 Or num3 = 1 Then int_temp = 1 Else int_temp = 0

                    ' The result replaces left operand, operator and right operand. The right
                    ' operand's length is taken from num3.ToString, so the operand text must
                    ' be in plain integer form. Example: 2*3+4 in pass 0 becomes 6+4, then 10
                    ' in pass 4.
                    logicString = Left(logicString, markPos) & int_temp.ToString & Mid(logicString, pos + num3.ToString.Length + tr2.Length)
                    ' If the new text starts with a minus but is not a single number, the
                    ' minus is moved into neg. For example, 2-5+1 becomes -3+1, then 3+1 with
                    ' neg set, and pass 4 reads -3+1 = -2.
                    If logicString.Length > 1 Then
                        If Left(logicString, 1) = "-" Then
                            numberCheck = CintVal(logicString)
                            If numberCheck.ToString <> logicString Then
                                logicString = Mid(logicString, 2)
                                neg = True
                            End If
                        End If
                    End If

                    If list = 4 AndAlso num1 = 0 And pos = 1 And logicString = int_temp.ToString Then
                        '3.75.17: Fix range error after fix for -1
                        list = 13
                        loopAgain = False
                    End If
                End If
            Loop
            list += 1
        Loop Until list > 14
        ' A sign that no operator consumed is put back. For example, -5 with no operators
        ' returns -5.
        If neg AndAlso Left(logicString, 1) <> "-" Then
            logicString = "-" & logicString
        End If
        'Reconvert back to norm
        int_return = CintVal(logicString)
        Return int_return

    End Function
End Class
