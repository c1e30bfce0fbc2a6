' Evaluates game logic strings. A string may be a literal integer, a single condition, or a
' ";"-separated list that mixes assignments and conditions. CheckLogicStringStart sends conditions
' to CheckLogicString2 and assignments to ExecSetLogic2; it returns 0 as soon as any condition
' yields 0, and otherwise the last nonzero condition value. Condition results are memoised in the
' shared cacheCheckLogic while useCacheCheckLogic is True, and the next call after it turns False
' drops the cache. CintVal does the leading-integer parsing used to spot literal strings, and the
' other functions are small standalone helpers.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns 1 when game.SuperAdminRights is set and 0 otherwise, the same 1/0 convention
    ''' CheckLogicStringStart returns.
    ''' </summary>
    Function CheckSuperAdmin(dat1 As Integer, dat2 As Integer, dat3 As Integer, dat4 As Integer) As Integer
        If game.SuperAdminRights = True Then
            Return 1
        End If
        Return 0
    End Function

    'finds first instance of starty
    'then finds the next ")" that occurs
    'change   starty+"blah)"    to "starty[blah]"
    Function Helper_ChangeStringBrackets(logicString As String, starty As String) As String

        Dim cc, okstart, okend, countit, kk, k As Integer
        Dim newx, cycountit As Boolean
        Dim newstarty, tempy As String
        okstart = 0
        okend = 0
        countit = 0

        ' newstarty is starty without its final character, so with starty "abc(" the rewritten
        ' text begins "abc[".
        newstarty = Left(starty, starty.Length - 1)

        newx = True
        ' Repeats while starty still occurs and a matching ")" lies after it, so each occurrence
        ' is rewritten in turn.
        While newx = True
            newx = False
            okstart = InStr(logicString, starty, CompareMethod.Binary)
            If okstart > 0 Then
                cycountit = True
                cc = okstart + 1
                countit = 0
                ' Counts each "(" met before the next ")". The "(" that ends starty is counted
                ' too, so the scan stops at the ")" that closes it. For "x+abc(d(e))" with "abc(",
                ' okstart is 3, the count rises to 2 at positions 6 and 8, falls at positions 10
                ' and 11, and okend ends at 11.
                While cycountit = True
                    okend = InStr(cc, logicString, ")", CompareMethod.Binary)
                    kk = InStr(cc, logicString, "(", CompareMethod.Binary)
                    If kk < okend And kk > 0 Then
                        countit = countit + 1
                        cc = kk + 1
                        cycountit = True
                    Else
                        countit = countit - 1
                        If countit <= 0 Then
                            cycountit = False
                        Else
                            cycountit = True
                            cc = okend + 1
                        End If
                    End If
                End While
                If okend > okstart Then
                    newx = True
                    tempy = Left(logicString, okstart - 1)
                    ' The inner text starts 4 characters past okstart. In the trace above, Left
                    ' gives "x+", Mid(s,7,4) gives "d(e)", and the result is "x+abc[d(e)]".
                    logicString = tempy + newstarty + "[" + Mid(logicString, okstart + 4, okend - okstart - 4) + "]" + Mid(logicString, okend + 1)
                End If
            End If
        End While
        Return logicString
    End Function

    Function CheckLogicStringStart(dat1 As Integer, dat2 As Integer, logicString As String, Optional nestedCall As Integer = 0, Optional ByRef tempRA As Random = Nothing) As Integer
        If IsNothing(logicString) = False Then
            ' A string that round-trips through CintVal, such as "5" or "-3", is taken as a
            ' literal result and skips evaluation. "007" or "5 " do not round-trip, so they are
            ' evaluated.
            If CintVal(logicString).ToString = logicString Then
                Return CintVal(logicString)
            End If
            ' For the ANP product a blank string is not short-circuited to 1; it falls through to
            ' evaluation.
            If game.Data.Product <> Product.ANP Then
                If Trim(logicString).Length < 1 Then Return 1
            End If
        End If

        ' Turning caching off discards the cache, so old entries are not reused if caching is
        ' later switched back on.
        If useCacheCheckLogic = False Then
            If Not IsNothing(cacheCheckLogic) Then
                cacheCheckLogic = Nothing
            End If
        End If

        Dim x, dimly, ele, baba As Integer
        Dim atmpstr() As String
        ' atmpstr first serves as the separator array for Split and then holds the segments.
        ReDim atmpstr(0) : atmpstr(0) = ";"
        Dim msaterp, tempint As Integer
        ' msaterp starts at 1, so a list holding only assignments or blank segments yields 1.
        msaterp = 1
        If InStr(logicString, ";", CompareMethod.Binary) > 0 Then
            atmpstr = logicString.Split(atmpstr, StringSplitOptions.None)
            For x = 0 To atmpstr.GetUpperBound(0)
                If atmpstr(x).Length > 0 Then
                    ' First pass: comparison segments containing "dth(" and no "TEMP" are checked
                    ' before any assignment in the string runs, wherever they sit. They are then
                    ' blanked so the second pass skips them.
                    If InStr(atmpstr(x), "dth(", CompareMethod.Binary) > 0 Then
                        If InStr(atmpstr(x), ">", CompareMethod.Binary) > 0 Or InStr(atmpstr(x), "<", CompareMethod.Binary) > 0 Then

                            If InStr(atmpstr(x), "TEMP", CompareMethod.Binary) < 1 Then
                                tempint = CheckLogicString2(dat1, dat2, atmpstr(x), 0, tempRA)
                                If tempint = 0 Then
                                    Return 0
                                Else : msaterp = tempint
                                End If
                                atmpstr(x) = ""
                            End If
                        End If
                    End If

                End If
            Next

            For x = 0 To atmpstr.GetUpperBound(0)
                If Not Trim(atmpstr(x)).Length = 0 Then
                    ' A segment with "=" but no "==", "<", ">" or "!" is an assignment.
                    ' Assignments placed before a failing condition still run; those after it
                    ' never do.
                    If InStr(atmpstr(x), "==") < 1 And InStr(atmpstr(x), "<") < 1 And InStr(atmpstr(x), ">") < 1 And InStr(atmpstr(x), "!") < 1 And InStr(atmpstr(x), "=") > 0 Then
                        ExecSetLogic2(dat1, dat2, atmpstr(x), tempRA)
                    Else
                        Dim cacheHit As Boolean = False
                        If useCacheCheckLogic = True Then
                            If Not IsNothing(cacheCheckLogic) Then
                                ' Cache keys compare case-insensitively, so "A==1" and "a==1"
                                ' share one entry.
                                For baba = 0 To cacheCheckLogic.Counter
                                    ' A cache hit supplies this segment's value, and later
                                    ' segments are still evaluated.
                                    If String.Equals(atmpstr(x), cacheCheckLogic.Id(baba), StringComparison.OrdinalIgnoreCase) = True Then
                                        tempint = cacheCheckLogic.Data1(baba)
                                        cacheHit = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        If cacheHit = False Then tempint = CheckLogicString2(dat1, dat2, atmpstr(x), 0, tempRA)
                        If useCacheCheckLogic = True And cacheHit = False Then
                            If IsNothing(cacheCheckLogic) Then cacheCheckLogic = New SimpleStringList
                            cacheCheckLogic.Add(atmpstr(x), 1, tempint, 0, 0, 0, 0, False, False)
                        End If

                        ' Any zero condition ends evaluation with 0. Otherwise the latest
                        ' condition value replaces msaterp.
                        If tempint = 0 Then
                            Return 0
                        Else : msaterp = tempint
                        End If
                    End If
                End If
            Next
        Else
            ' Without ";" the whole string is treated as one condition, never as an assignment,
            ' and it is evaluated after a cache lookup.
            If useCacheCheckLogic = True Then
                If Not IsNothing(cacheCheckLogic) Then
                    For baba = 0 To cacheCheckLogic.Counter
                        If String.Equals(logicString, cacheCheckLogic.Id(baba), StringComparison.OrdinalIgnoreCase) = True Then
                            Return cacheCheckLogic.Data1(baba)
                        End If
                    Next
                End If
            End If
            msaterp = CheckLogicString2(dat1, dat2, logicString, 0, tempRA)
            If useCacheCheckLogic = True Then
                If IsNothing(cacheCheckLogic) Then cacheCheckLogic = New SimpleStringList
                cacheCheckLogic.Add(logicString, 1, msaterp, 0, 0, 0, 0, False, False)
            End If
        End If
        Return msaterp
    End Function


    Function GetInversePercentage(currentScore As Integer, percent As Integer, Optional maxScoreToBeUsed As Integer = 100) As Integer
        ' A score above the maximum gives 0. A score equal to it also gives 0, since x is then 0.
        If currentScore > maxScoreToBeUsed Then Return 0

        Dim x, y As Integer
        'if current score = 40, maxScore = 100, then 60 
        x = maxScoreToBeUsed - currentScore
        ' "/" is floating division, so the result rounds up. With score 40, maximum 100 and
        ' percent 33, 60*33/100 = 19.8, which is returned as 20.
        y = Math.Ceiling(x * percent / 100)
        Return y
    End Function

    ''' <summary>
    ''' Full integers are taken through TryParse. Anything else falls back to Val, which reads the
    ''' leading numeric part, so "12abc" gives 12.
    ''' </summary>
    Function BACKUP_CintVal(ByVal s As String) As Int32
        If s = "" Then Return 0
        Dim y As Integer
        If Integer.TryParse(s, y) = True Then
            Return y
        Else
            y = Val(s)
            Return y
        End If
    End Function
    ''' <summary>
    ''' Reads only leading decimal digits and stops at the first other character. So "12abc" gives
    ''' 12, "3.7" gives 3, and both " 5" and "" give 0.
    ''' </summary>
    Function CintVal(ByVal s As String) As Int32
        Dim msat As Integer = 0
        Dim x, c, neg As Integer
        neg = False
        For x = 0 To s.Length - 1
            c = AscW(s(x))
            If c > 47 And c < 58 Then
                msat = (msat * 10) + (c - 48)
            ElseIf c = 45 And msat = 0 Then ' minus
                neg = True
            Else
                Exit For
            End If
        Next
        If neg = True Then
            msat = 0 - msat
        End If
        Return msat
    End Function



End Class
