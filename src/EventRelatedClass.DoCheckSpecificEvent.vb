' Interprets one stored event script. DoCheckSpecificEvent steps through the event's command list
' and handles check and end check blocks (types 1 and 2), execute lines (3), assignments (4) and
' looper and end looper pairs (5 and 6). Operand values come from GetItemValue, which times
' GetItemValue2; that method either reads a variable through GetVarValue or calls DoCheck with up
' to four resolved arguments. GetComparativeValue turns operand text, including a three-part slash
' form, into one integer so that checks compare numbers. Every run shares game.Data.TempVar,
' RealTempString, the functioncall and fromPhase flags, the log buffer and the profiling lists
' with its caller, and it clears most of that state before the first command runs.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' The optional arguments do not all map to the same-numbered temp var: tv2 goes to TempVar(4)
    ''' and tv3 to TempVar(5), while tv0, tv1, tv7, tv8, tv9 and tv10 keep their own numbers. The
    ''' run ends after the last command or as soon as game.Data.EventCounter becomes -1.
    ''' </summary>
    Sub DoCheckSpecificEvent(ByVal enr As Integer, Optional ByVal tv0 As Integer = 0, Optional ByVal tv1 As Integer = 0, Optional ByVal tv2 As Integer = 0, Optional ByVal tv3 As Integer = 0, Optional ByVal tv9 As Integer = 0, Optional ByVal tv7 As Integer = 0, Optional ByVal tv8 As Integer = 0, Optional ByVal tv10 As Integer = 0, Optional ByVal skipSettingTempVars As Boolean = False)
        If enr = -1 Then Exit Sub
        If game.Data.EventObj(enr).CommandCounter = -1 Then Exit Sub
        Dim value1 As Integer
        Dim value2 As Integer
        Dim value3 As Integer
        Dim k As Integer
        Dim l As Integer
        Dim linenr As Integer
        Dim ifcounter As Integer
        Dim m As Long
        Dim evaluate As Boolean
        Dim s As String
        ' Holds, for each line, how many times that line has run in this call. A looper uses a
        ' zero count to tell a fresh entry from a repeat pass.
        Dim loopguard() As Integer = New Integer(game.Data.EventObj(enr).CommandCounter) {}
        Dim profileThis As Boolean = False
        ' Profiling data is cleared only for a top-level call. Phase runs and function calls add
        ' their time to totals that are already open.
        If fromPhase = False And functioncall = False And profileFunctionCall = False Then
            Profiling_Clear()
        End If
        If game.Data.RuleVar(eInt.EnableProfiling) = 1 Then
            Dim d As DateTime = DateTime.Now
            m = d.Ticks
            profileThis = True
        End If

        ' Outside a phase, the function-call owner and the log counter are reset unless this is a
        ' function call. A RuleVar(966) of 1 or more forces the reset anyway, but then
        ' functioncall itself stays set.
        If fromPhase = False And (functioncall = False Or game.Data.RuleVar(966) >= 1) Then
            If game.Data.RuleVar(966) < 1 Then functioncall = False
            fuctioncallsetbyenr = -1
            logCounter = -1
        End If

        game.EditObj.TempHisUnit = -1
        game.EditObj.EventMap = 0
        game.EditObj.MessageStyle = 0
        game.EditObj.MessageNote = ""
        game.EditObj.MessageNote2 = ""
        game.EditObj.MessageName = ""
        game.EditObj.MessageGroup = 0
        game.EditObj.MessageHideFromStart = False
        game.EditObj.MessageHideFromTab = False
        If game.Data.RuleVar(401) = 1 Then
            game.EditObj.MessageHideFromStart = True
        End If
        ' Unless the caller keeps them, all 1000 temp vars and temp strings start at 0 and empty
        ' text, so the seeding below starts from a known state.
        If skipSettingTempVars = False Then
            For k = 0 To 999
                game.Data.TempVar(k) = 0
                game.Data.RealTempString(k) = ""
            Next
        End If
        For k = 0 To 99
            game.EditObj.RemoveReinforce(k) = 0
        Next
        ' Only nonzero arguments are written, so passing 0 has the same effect as leaving the
        ' argument out.
        If skipSettingTempVars = False Then
            If tv0 <> 0 Then game.Data.TempVar(0) = tv0
            If tv1 <> 0 Then game.Data.TempVar(1) = tv1
            If tv2 <> 0 Then game.Data.TempVar(4) = tv2
            If tv3 <> 0 Then game.Data.TempVar(5) = tv3
            If tv9 <> 0 Then game.Data.TempVar(9) = tv9
            If tv7 <> 0 Then game.Data.TempVar(7) = tv7
            If tv8 <> 0 Then game.Data.TempVar(8) = tv8
            If tv10 <> 0 Then game.Data.TempVar(10) = tv10
        End If

        AddLog("")
        AddLog("*************")
        AddLog("EventNr: " + enr.ToString + ", name: " + game.Data.EventObj(enr).Name)
        If skipSettingTempVars = False Then
            ' The area coordinates go into TempVar(2) and TempVar(3), and the area map into
            ' TempVar(6), only when both coordinates are set. The optional arguments have no way
            ' to reach these slots.
            If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
                game.Data.TempVar(2) = game.EditObj.AreaX
                game.Data.TempVar(3) = game.EditObj.AreaY
                If game.EditObj.AreaMap > -1 Then game.Data.TempVar(6) = game.EditObj.AreaMap
            End If
        End If

        AddLog("Initial vars: temp0=" + tv0.ToString + ",temp1=" + tv1.ToString + ",temp2=" + game.Data.TempVar(2).ToString + ",temp3=" + game.Data.TempVar(3).ToString + ",temp4=" + tv2.ToString + ",temp5=" + tv3.ToString + ",temp7=" + tv7.ToString + ",temp8=" + tv8.ToString + ",temp9=" + tv9.ToString + ",temp10=" + tv10.ToString)
        ' For a function call, slots 900 to 999 are restored from functiontemp and functiontemps.
        ' This happens after the reset, so those values override any argument seeding in that
        ' range.
        If functioncall = True Then
            For k = 900 To 999
                game.Data.TempVar(k) = functiontemp(k)
                game.Data.RealTempString(k) = functiontemps(k)
            Next
        End If

        ifcounter = 0
        linenr = 0

        Do

            AddLog("line=" + linenr.ToString)

            ' A check compares item 0 with item 2, both read through GetComparativeValue.
            ' Data(1,1) holds the operator: 1 is >, 2 is <, 3 is =, 4 is >=, 5 is <= and 6 is <>.
            ' Any other code leaves evaluate False, so the block is skipped.
            If game.Data.EventObj(enr).CommandList(linenr).type = 1 Then

                evaluate = False
                value1 = GetComparativeValue(GetItemValue(enr, linenr, 0))
                value2 = CInt(Val(game.Data.EventObj(enr).CommandList(linenr).Data(1, 1)))
                value3 = GetComparativeValue(GetItemValue(enr, linenr, 2))
                If value2 = 1 Then
                    AddLog("CHECK " + value1.ToString + ">" + value3.ToString)
                    If value1 > value3 Then evaluate = True
                ElseIf value2 = 2 Then
                    AddLog("CHECK " + value1.ToString + "<" + value3.ToString)
                    If value1 < value3 Then evaluate = True
                ElseIf value2 = 3 Then
                    AddLog("CHECK " + value1.ToString + "=" + value3.ToString)
                    If value1 = value3 Then evaluate = True
                ElseIf value2 = 4 Then
                    AddLog("CHECK " + value1.ToString + ">=" + value3.ToString)
                    If value1 >= value3 Then evaluate = True
                ElseIf value2 = 5 Then
                    AddLog("CHECK " + value1.ToString + "<=" + value3.ToString)
                    If value1 <= value3 Then evaluate = True
                ElseIf value2 = 6 Then
                    AddLog("CHECK " + value1.ToString + "!=" + value3.ToString)
                    If value1 <> value3 Then evaluate = True
                End If
                ' A false check scans forward and counts nested checks until one end check brings
                ' the count to -1. Example: CHECK on 3, CHECK on 4, ENDCHECK on 5 and ENDCHECK on
                ' 6 give counts 1, 0 and -1, so linenr becomes 6 and execution resumes at 7. If no
                ' match is found, a message is shown and the block body runs.
                If evaluate = False Then
                    If linenr < game.Data.EventObj(enr).CommandCounter Then
                        ifcounter = 0
                        For l = linenr + 1 To game.Data.EventObj(enr).CommandCounter
                            If game.Data.EventObj(enr).CommandList(l).type = 1 Then ifcounter += 1
                            If game.Data.EventObj(enr).CommandList(l).type = 2 Then ifcounter -= 1
                            If ifcounter = -1 Then
                                AddLog("SKIP TO ENDCHECK LINE " + linenr.ToString)
                                linenr = l
                                Exit For
                            End If
                        Next
                        If ifcounter <> -1 Then MsgBox("Faulty Event. No EndCheck found. Event Number = " + Str(enr), MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                    Else
                        MsgBox("Wrong placed Check, no EndCheck. Event Number = " + Str(enr), MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                    End If
                End If

            ElseIf game.Data.EventObj(enr).CommandList(linenr).type = 2 Then

                ' A true check simply falls into its block, so reaching the matching end check
                ' needs no action.
                AddLog("ENDCHECK")

            ElseIf game.Data.EventObj(enr).CommandList(linenr).type = 3 Then

                ExecuteExec(enr, linenr)
                AddLog("EXECUTE")

            ElseIf game.Data.EventObj(enr).CommandList(linenr).type = 4 Then

                ' Data(0,1) picks the target: 1 is TempVar(Data(0,2)), 2 is RegimeSlot(Data(0,3))
                ' of regime Data(0,2), 3 is GameSlot(Data(0,2)) and 7 is
                ' RealTempString(Data(0,2)). Data(1,1) picks the operation: 1 sets, 2 adds, 3
                ' subtracts, 4 divides and 5 multiplies.
                With game.Data.EventObj(enr).CommandList(linenr)

                    If CInt(Val(.Data(0, 1))) = 1 Then

                        value2 = CInt(Val(.Data(1, 1)))
                        ' Val reads only the leading number, so a non-numeric result becomes 0 and
                        ' "12/3/4" becomes 12.
                        value3 = CInt(Val(GetItemValue(enr, linenr, 2)))
                        If value2 = 1 Then
                            game.Data.TempVar(CInt(Val(.Data(0, 2)))) = value3
                            AddLog("SET TEMPVAR" + CInt(Val(.Data(0, 2))).ToString + " = " + value3.ToString)
                        ElseIf value2 = 2 Then
                            game.Data.TempVar(CInt(Val(.Data(0, 2)))) += value3
                            AddLog("SET TEMPVAR" + CInt(Val(.Data(0, 2))).ToString + " += " + value3.ToString)
                        ElseIf value2 = 3 Then
                            game.Data.TempVar(CInt(Val(.Data(0, 2)))) -= value3
                            AddLog("SET TEMPVAR" + CInt(Val(.Data(0, 2))).ToString + " -= " + value3.ToString)
                        ElseIf value2 = 4 Then
                            ' A divisor of zero is treated as one. Int rounds down toward negative
                            ' infinity, so -7 divided by 2 stores -4, not -3.
                            If value3 = 0 Then value3 = 1
                            game.Data.TempVar(CInt(Val(.Data(0, 2)))) = Int(game.Data.TempVar(CInt(Val(.Data(0, 2)))) / value3)
                            AddLog("SET TEMPVAR" + CInt(Val(.Data(0, 2))).ToString + " /= " + value3.ToString)
                        ElseIf value2 = 5 Then
                            ' An Integer product outside the Integer range raises an overflow
                            ' error.
                            game.Data.TempVar(CInt(Val(.Data(0, 2)))) = Int(game.Data.TempVar(CInt(Val(.Data(0, 2)))) * value3)
                            AddLog("SET TEMPVAR" + CInt(Val(.Data(0, 2))).ToString + " *= " + value3.ToString)
                        End If

                    ElseIf CInt(Val(.Data(0, 1))) = 2 Then

                        value2 = CInt(Val(.Data(1, 1)))
                        value3 = CInt(Val(GetItemValue(enr, linenr, 2)))
                        If value2 = 1 Then
                            game.Data.RegimeObj(CInt(Val(.Data(0, 2)))).RegimeSlot(CInt(Val(.Data(0, 3)))) = value3
                        ElseIf value2 = 2 Then
                            game.Data.RegimeObj(CInt(Val(.Data(0, 2)))).RegimeSlot(CInt(Val(.Data(0, 3)))) += value3
                        ElseIf value2 = 3 Then
                            game.Data.RegimeObj(CInt(Val(.Data(0, 2)))).RegimeSlot(CInt(Val(.Data(0, 3)))) -= value3
                        ElseIf value2 = 4 Then
                            ' Same divide-by-zero rule as for temp vars.
                            If value3 = 0 Then value3 = 1
                            game.Data.RegimeObj(CInt(Val(.Data(0, 2)))).RegimeSlot(CInt(Val(.Data(0, 3)))) = Int(game.Data.RegimeObj(CInt(Val(.Data(0, 2)))).RegimeSlot(CInt(Val(.Data(0, 3)))) / value3)
                        ElseIf value2 = 5 Then
                            game.Data.RegimeObj(CInt(Val(.Data(0, 2)))).RegimeSlot(CInt(Val(.Data(0, 3)))) = Int(game.Data.RegimeObj(CInt(Val(.Data(0, 2)))).RegimeSlot(CInt(Val(.Data(0, 3)))) * value3)
                        End If

                    ElseIf CInt(Val(.Data(0, 1))) = 3 Then

                        value2 = CInt(Val(.Data(1, 1)))
                        value3 = CInt(Val(GetItemValue(enr, linenr, 2)))
                        If value2 = 1 Then
                            game.Data.GameSlot(CInt(Val(.Data(0, 2)))) = value3
                        ElseIf value2 = 2 Then
                            game.Data.GameSlot(CInt(Val(.Data(0, 2)))) += value3
                        ElseIf value2 = 3 Then
                            game.Data.GameSlot(CInt(Val(.Data(0, 2)))) -= value3
                        ElseIf value2 = 4 Then
                            ' Same divide-by-zero rule as for temp vars.
                            If value3 = 0 Then value3 = 1
                            game.Data.GameSlot(CInt(Val(.Data(0, 2)))) = Int(game.Data.GameSlot(CInt(Val(.Data(0, 2)))) / value3)
                        ElseIf value2 = 5 Then
                            game.Data.GameSlot(CInt(Val(.Data(0, 2)))) = Int(game.Data.GameSlot(CInt(Val(.Data(0, 2)))) * value3)
                        End If

                    ElseIf CInt(Val(.Data(0, 1))) = 7 Then

                        value2 = CInt(Val(.Data(1, 1)))
                        ' String targets support only set (1) and append (2). Any other operation
                        ' code changes nothing.
                        s = GetItemValue(enr, linenr, 2)
                        If value2 = 1 Then
                            game.Data.RealTempString(CInt(Val(.Data(0, 2)))) = s
                            AddLog("SET REALTEMPSTRING" + CInt(Val(.Data(0, 2))).ToString + " = " + s)
                        ElseIf value2 = 2 Then
                            game.Data.RealTempString(CInt(Val(.Data(0, 2)))) += s
                            AddLog("SET REALTEMPSTRING" + CInt(Val(.Data(0, 2))).ToString + " += " + s)
                        End If

                    End If

                End With

            ElseIf game.Data.EventObj(enr).CommandList(linenr).type = 5 Then

                ' Data(0,0) is the temp var used as the counter, item 1 is the start and item 2 is
                ' the end. On a fresh entry with a non-negative end, the counter is set to the
                ' start with no exit test. Each later pass steps toward the end and leaves once
                ' the counter has passed it. Example: start 1, end 3 runs the body with 1, 2 and
                ' 3; the fourth visit gives 4, which is above 3, so it jumps out. Start 5, end 3
                ' counts down through 5, 4 and 3.
                value1 = CInt(Val(game.Data.EventObj(enr).CommandList(linenr).Data(0, 0)))
                value2 = CInt(Val(GetItemValue(enr, linenr, 1)))
                value3 = CInt(Val(GetItemValue(enr, linenr, 2)))
                ' A negative end sends even the first visit to the else branch, which exits right
                ' away, so the body never runs.
                If loopguard(linenr) = 0 And value3 >= 0 Then
                    game.Data.TempVar(value1) = value2
                Else
                    If value3 >= value2 Then
                        game.Data.TempVar(value1) += 1
                    End If
                    If value3 < value2 Then
                        game.Data.TempVar(value1) -= 1
                    End If
                    If (value3 >= value2 And game.Data.TempVar(value1) > value3) Or (value3 < value2 And game.Data.TempVar(value1) < value3) Or value3 < 0 Then
                        ' The exit scan matches nested loopers the same way a false check matches
                        ' end checks. linenr lands on the matching end looper, and the increment
                        ' below steps past it.
                        If linenr < game.Data.EventObj(enr).CommandCounter Then
                            ifcounter = 0
                            For l = linenr + 1 To game.Data.EventObj(enr).CommandCounter
                                If game.Data.EventObj(enr).CommandList(l).type = 5 Then ifcounter += 1
                                If game.Data.EventObj(enr).CommandList(l).type = 6 Then ifcounter -= 1
                                If ifcounter = -1 Then
                                    linenr = l
                                    Exit For
                                End If
                            Next
                            If ifcounter <> -1 Then MsgBox("Fawlty Event. No EndCheck found.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                        Else
                            MsgBox("Wrong placed LOOPER", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                        End If
                    End If
                End If
                AddLog("LOOPER " + value2.ToString + " to " + value3.ToString + " ... current value = " + game.Data.TempVar(value1).ToString)
            ElseIf game.Data.EventObj(enr).CommandList(linenr).type = 6 Then

                ' End looper scans backward for its looper and zeroes the run counts of the lines
                ' it passes. That way nested loopers inside the body start fresh on the next outer
                ' pass. linenr is set one line before the looper, so the increment lands exactly
                ' on it.
                AddLog("END LOOPER")
                If linenr > 0 Then
                    ifcounter = 0
                    For l = linenr - 1 To 0 Step -1
                        If game.Data.EventObj(enr).CommandList(l).type = 6 Then ifcounter += 1
                        If game.Data.EventObj(enr).CommandList(l).type = 5 Then ifcounter -= 1
                        If ifcounter = -1 Then
                            linenr = l - 1
                            Exit For
                        End If
                        loopguard(l) = 0
                    Next
                    ' If no looper is found, a message is shown and linenr stays on this line, so
                    ' execution carries on after it.
                    If ifcounter <> -1 Then MsgBox("Fawlty Event. No EndCheck found.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                Else
                    MsgBox("END LOOP at wrong place", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                End If

            End If

            If linenr > -1 Then loopguard(linenr) += 1

            ' Every branch leaves linenr on the last line it handled. This increment moves to the
            ' next line, and the loop condition then also stops the run once EventCounter is -1.
            linenr += 1
        Loop Until game.Data.EventCounter = -1 OrElse linenr > game.Data.EventObj(enr).CommandCounter
        ' The reinforcement removal list is cleared on exit as well as on entry, so nothing set
        ' during the run remains afterwards.
        For k = 0 To 99
            game.EditObj.RemoveReinforce(k) = 0
        Next
        ' After a run in a started game, and only when RuleVar(403) is positive, the production
        ' prognosis is recomputed.
        If game.Data.Round > 0 And game.Data.RuleVar(403) > 0 Then game.ProcessingObj.LocationProductionPrognosis()
        AddLog("*****end enr #" + enr.ToString + " ********")
        ' Only a top-level run outside a phase and function call writes its log and empties the
        ' buffer. Nested runs leave their lines for the caller to write.
        If logCounter > -1 And fromPhase = False And functioncall = False Then
            WriteLog("nonPhase_evNr" + enr.ToString)
            ReDim logTxt(0)
            logCounter = -1
        End If

        ' The elapsed ticks, in 100-nanosecond units, are added to this event's profileEvent
        ' entry, and Data1 counts the calls. CInt fails once a run exceeds about 214 seconds,
        ' which is 2^31 ticks.
        If game.Data.RuleVar(eInt.EnableProfiling) = 1 And profileThis = True Then
            profileThis = False

            Dim d As DateTime = DateTime.Now
            m = d.Ticks - m
            k = profileEvent.FindNr(enr, -1, -1, -1, -1, -1)
            If k > -1 Then
                profileEvent.Weight(k) += CInt(m)
                profileEvent.Data1(k) += 1
            Else
                profileEvent.Add(enr, CInt(m), 1, 0, 0, 0, 0, True, False)
            End If
            If fromPhase = False And functioncall = False And profileFunctionCall = False Then
                Profiling_Write("SingleEventCall" + enr.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A value with slashes is read as three parts, and the result is the third part × 1000 plus
    ''' the second × 40 plus the first. Only the text before the first space of the third part
    ''' counts. Example: "5/3/12 x" gives 12 × 1000 + 3 × 40 + 5 = 12125.
    ''' </summary>
    Function GetComparativeValue(ByVal s As String) As Integer
        Dim value1 As Integer
        Dim location As String
        Dim value2 As String
        Dim s2 As String
        If InStr(s, "/") > 0 Then
            location = Mid(s, 1, InStr(s, "/") - 1)
            s = Mid(s, InStr(s, "/") + 1)
            value2 = Mid(s, 1, InStr(s, "/") - 1)
            s = Mid(s, InStr(s, "/") + 1)
            s2 = s
            If InStr(s2, " ") > 0 Then
                s2 = Mid(s2, 1, InStr(s2, " ") - 1)
            End If
            value1 = CInt(s2) * 1000
            value1 += CInt(value2) * 40
            value1 += CInt(location)
            GetComparativeValue = value1
            Exit Function
        End If
        ' Other text goes through Val, so non-numeric text gives 0. CInt rounds fractions to the
        ' nearest even value, so "2.5" gives 2 and "3.5" gives 4.
        If Val(s) = 0 Then GetComparativeValue = 0 Else GetComparativeValue = CInt(Val(s))
    End Function

    ''' <summary>
    ''' Returns GetItemValue2's result unchanged. Timing is recorded only when the item is a check
    ''' function, and the time includes the nested DoCheck call.
    ''' </summary>
    Function GetItemValue(ByVal enr As Integer, ByVal linenr As Integer, ByVal itemnr As Integer) As String
        Dim profileThis As Boolean = False
        Dim d3 As DateTime
        Dim m3 As Long
        If game.Data.RuleVar(eInt.EnableProfiling) = 1 Then
            d3 = DateTime.Now
            m3 = d3.Ticks
            profileThis = True
        End If
        GetItemValue = GetItemValue2(enr, linenr, itemnr)
        If game.Data.RuleVar(eInt.EnableProfiling) = 1 And profileThis = True Then
            profileThis = False
            If CInt(Val(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 0))) = 2 Then
                ' The profile key combines the check number with the event number, so check 37 in
                ' event 12 is stored under 120037.
                Dim c As Integer = CInt(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 1))
                c += 10000 * enr
                d3 = DateTime.Now
                m3 = d3.Ticks - m3
                Dim i As Integer = profileCheck.FindNr(c, -1, -1, -1, -1, -1)
                If i > -1 Then
                    profileCheck.Weight(i) += CInt(m3)
                    profileCheck.Data1(i) += 1
                Else
                    profileCheck.Add(c, CInt(m3), 1, 0, 0, 0, 0, True, False)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Data(itemnr,0) gives the item kind: 1 is a variable read at offset 0, 2 is a check function
    ''' whose number is in Data(itemnr,1), and any other kind returns "-1".
    ''' </summary>
    Function GetItemValue2(ByVal enr As Integer, ByVal linenr As Integer, ByVal itemnr As Integer) As String

        Dim itemInfo1 As String
        Dim itemInfo2 As String
        Dim itemInfo3 As String
        Dim itemInfo4 As String
        Dim checkRef As Integer

        With game.Data.EventObj(enr).CommandList(linenr)
            If CInt(Val(.Data(itemnr, 0))) = 1 Then
                GetItemValue2 = GetVarValue(enr, linenr, itemnr, 0)
            ElseIf CInt(Val(.Data(itemnr, 0))) = 2 Then
                ' Check number 0 means no function is chosen and returns "-1" without calling
                ' DoCheck.
                If CInt(Val(.Data(itemnr, 1))) = 0 Then
                    GetItemValue2 = "-1"
                    Exit Function
                End If
                ' Arguments are read from offsets 3, 6, 9 and 12, but only as many as
                ' CheckTypeVarCount gives for this check. The rest stay Nothing, show as empty
                ' text in the log and are passed to DoCheck as Nothing.
                If game.Data.CheckTypeVarCount(CInt(Val(.Data(itemnr, 1)))) > 0 Then itemInfo1 = GetVarValue(enr, linenr, itemnr, 3)
                If game.Data.CheckTypeVarCount(CInt(Val(.Data(itemnr, 1)))) > 1 Then itemInfo2 = GetVarValue(enr, linenr, itemnr, 6)
                If game.Data.CheckTypeVarCount(CInt(Val(.Data(itemnr, 1)))) > 2 Then itemInfo3 = GetVarValue(enr, linenr, itemnr, 9)
                If game.Data.CheckTypeVarCount(CInt(Val(.Data(itemnr, 1)))) > 3 Then itemInfo4 = GetVarValue(enr, linenr, itemnr, 12)
                AddLog("CHECKFUNCTION: " + game.Data.CheckTypeNames(CInt(Val(.Data(itemnr, 1)))) + " ( " + itemInfo1 + "," + itemInfo2 + "," + itemInfo3 + "," + itemInfo4 + ")")
                checkRef = CInt(.Data(itemnr, 1))
                GetItemValue2 = DoCheck(checkRef, itemInfo1, itemInfo2, itemInfo3, itemInfo4, enr)
            Else
                GetItemValue2 = "-1"
            End If
        End With
    End Function

End Class
