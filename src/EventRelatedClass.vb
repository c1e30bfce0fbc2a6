' Runs the game's scripted events for one phase and records what happened during that run.
' DoCheckEvents selects every unblocked event whose check mode matches the phase and passes the
' category filter, orders them by priority, and runs each through DoCheckSpecificEvent. Around the
' run it resets the log buffer and the profiling lists. Afterwards it flushes collected log lines
' through WriteLog and writes a timing report through Profiling_Write. AddLog fills the buffer
' shared through logCounter and logTxt, and both writers name their files by round and turn under
' the application's logs folder.
Imports System.Drawing.Graphics
Imports System.Drawing.Drawing2D
Imports System.Math
Imports System.Drawing.Bitmap
Imports System.Drawing.Color


Partial Public Class EventRelatedClass
    Dim game As GameClass
    Private profileFunctionCall As Boolean
    Private functioncall As Boolean
    ''' <summary>
    ''' Set back to -1 at the start of every DoCheckEvents run.
    ''' </summary>
    Private fuctioncallsetbyenr As Integer
    Private functiontemp(999) As Integer
    Private functiontemps(999) As String
    ''' <summary>
    ''' Index of the last stored log line, where -1 means the buffer is empty; AddLog increments
    ''' before writing, so the first line lands at index 0.
    ''' </summary>
    Private logCounter As Integer
    Private logTxt(0) As String
    ''' <summary>
    ''' True only while DoCheckEvents is running its events, and set back to False once they finish.
    ''' </summary>
    Private fromPhase As Boolean

    ''' <summary>
    ''' The exec and check lists store Id as group*10000 plus a type id, which Profiling_Write
    ''' splits apart; for example 30017 gives group 3 and type 17. Weight sums timings that the
    ''' report divides by 1000 to show milliseconds, and Data1 counts the calls.
    ''' </summary>
    Private profileExec As SimpleList
    Private profileCheck As SimpleList
    Private profileEvent As SimpleList

    Private localRA As New Random
    Public localTempText As String
    Public localTempVariableInt1 As Integer
    Public localTempVariableInt2 As Integer
    Public localTempVariableBoolean1 As Boolean

    Private tempStringListId(,) As Integer = New Integer(0, 0) {}
    Private tempStringListSet As Boolean = False

    Private dc4_cardTab_TempSup As MapMatrix2
    Private dc4_cardTab_TempSupCameFrom As MapMatrix2Coordinate

    Private cache_reinf2_x As Integer = -1
    Private cache_reinf2_y As Integer = -1
    Private cache_reinf2_gameId As Integer = -1
    
    Public cache_reinf_MakeMoveMatrix2number As Integer = -1

    Private cacheCheckLogic As SimpleStringList
    Private useCacheCheckLogic As Boolean = False

    Private Cache_SkillRoll As SimpleList

    Private VegCallCount As Integer

    Public tempDissolutionData As DataClass
    Public tempInitialData As DataClass
    Public cacheFarmTypeSet As Boolean
    Public cacheFarmTypeGameId As Integer
    Public cacheFarmType(1, 1) As Integer
    Public republicaObj As RepublicaClass
    Private eventG As Graphics
    Private temp_initialSymbolRegNr As Integer
    Private temp_initialSymbol As Integer
    Private temp_initialSymbolGameID As Integer
    Public fixedAvgRollOverule As Boolean = False
    Public cacheAssetPresUsage As Boolean = False
    Public cacheAssetPresList As SimpleStringList
    Private cacheFlaggy As StringListClass

    Public Sub AddLog(s As String)

        'logs

        If game.Data.RuleVar(eInt.LogWriteDuringGame) < 1 Then Return
        logCounter += 1
        ' After a million lines the counter wraps to 0, so new lines overwrite the start of the
        ' buffer while its size stays the same.
        If logCounter > 1000000 Then logCounter = 0
        ' Grows the buffer 1000 slots past the needed index, so a resize happens about once per
        ' thousand lines; Preserve keeps the lines already stored. The first line fits the initial
        ' single slot, and the second line triggers a resize to 1002 slots.
        If logTxt.GetUpperBound(0) < logCounter Then ReDim Preserve logTxt(logCounter + 1000)
        logTxt(logCounter) = s
    End Sub

    Public Sub WriteLog(extra As String)
        Dim i As Integer


        ' Passes the drive part of AppPath up to and including its first colon, for example "C:"
        ' from "C:\Game\". A result from 1 to 49 aborts with a message, while 0 or less, or 50 and
        ' up, goes on to write the file.
        Dim a As Integer = game.HandyFunctionsObj.CheckDiskSpace(Left(game.AppPath, InStr(game.AppPath, ":")))
        If a > 0 And a < 50 Then MsgBox("Not of space left to write to disk.") : Exit Sub

        Dim textFileStream As System.IO.StreamWriter
        ' Str puts a leading space before positive numbers, and Trim removes it. For round 3, turn
        ' 2 and extra "phase5" the file is logs/EventLog_round3_turn2_phase5.txt; CreateText
        ' overwrites any file of that name.
        textFileStream = System.IO.File.CreateText(game.AppPath & "logs/EventLog_round" & Trim(Str(game.Data.Round)) & "_turn" & Trim(Str(game.Data.Turn)) & "_" & extra & ".txt")
        For i = 0 To logCounter
            textFileStream.WriteLine(logTxt(i))

        Next
        textFileStream.Close()

    End Sub


    ''' <summary>
    ''' Creates the three profiling lists up front so Profiling_Write finds them non-null, and
    ''' builds the republica object on the same game.
    ''' </summary>
    Public Sub New(tgame As GameClass)

        game = tgame
        profileCheck = New SimpleList
        profileExec = New SimpleList
        profileEvent = New SimpleList
        republicaObj = New RepublicaClass(tgame)
    End Sub

    Public Sub Profiling_Clear()
        ' With profiling disabled the lists are left as they are.
        If game.Data.RuleVar(eInt.EnableProfiling) < 1 Then Exit Sub

        profileCheck = New SimpleList
        profileExec = New SimpleList
        profileEvent = New SimpleList

    End Sub

    ''' <summary>
    ''' Writes up to four sections: per-event totals, exec totals, check totals, and then the checks
    ''' and execs grouped under each event. Returns at once unless the EnableProfiling rule value is
    ''' at least 1.
    ''' </summary>
    Public Sub Profiling_Write(extraFileName As String)
        If game.Data.RuleVar(eInt.EnableProfiling) < 1 Then Exit Sub
        Dim temp As String
        Dim a As Integer
        Dim txtFileStream As System.IO.StreamWriter
        Dim exeProfile As New SimpleList
        Dim checkProfile As SimpleList
        Dim id, group, regnr As Integer
        Dim totalTime, entries As Integer

        ' Merges entries across events into one row per exec type by dropping the group part. For
        ' example, 30017 and 50017 both become type 17, and their Weight and Data1 are summed.
        If Not IsNothing(profileExec) Then
            For a = 0 To profileExec.Counter
                id = profileExec.Id(a)
                group = CInt(id / 10000)
                id = id - group * 10000
                ' A result of -1 means this type has no row yet, so a new row is added with the
                ' entry's time and call count.
                regnr = exeProfile.FindNr(id, -1, -1, -1, -1, -1)
                If regnr = -1 Then
                    exeProfile.Add(id, profileExec.Weight(a), profileExec.Data1(a), 0, 0, 0, 0, True, False)
                Else
                    exeProfile.Weight(regnr) += profileExec.Weight(a)
                    exeProfile.Data1(regnr) += profileExec.Data1(a)
                End If
            Next
        End If

        checkProfile = New SimpleList
        If Not IsNothing(profileCheck) Then
            For a = 0 To profileCheck.Counter
                id = profileCheck.Id(a)
                group = CInt(id / 10000)
                id = id - group * 10000
                regnr = checkProfile.FindNr(id, -1, -1, -1, -1, -1)
                If regnr = -1 Then
                    checkProfile.Add(id, profileCheck.Weight(a), profileCheck.Data1(a), 0, 0, 0, 0, True, False)
                Else
                    checkProfile.Weight(regnr) += profileCheck.Weight(a)
                    checkProfile.Data1(regnr) += profileCheck.Data1(a)
                End If
            Next
        End If

        ' Uses the same naming scheme as WriteLog with a Profiling_ prefix, but without the disk
        ' space check.
        txtFileStream = System.IO.File.CreateText(game.AppPath & "logs/Profiling_round" & Trim(Str(game.Data.Round)) & "_turn" & Trim(Str(game.Data.Turn)) & "_" & extraFileName & ".txt")

        ' In profileEvent the Id is an event index, so it is used directly to look up the event's
        ' name.
        If Not IsNothing(profileEvent) AndAlso profileEvent.Counter > -1 Then
            txtFileStream.WriteLine("EVENTS PROFILING")
            temp = "AVG_MS"
            ' Pads the columns so they start at character positions 10, 20 and 30.
            temp = temp & Space(10 - Len(temp)) & "TOTAL_MS"
            temp = temp & Space(20 - Len(temp)) & "CALLS"
            temp = temp & Space(30 - Len(temp)) & "EVENT SLOT+NAME"
            txtFileStream.WriteLine(temp)
            profileEvent.ReverseSort()

            totalTime = 0
            For a = 0 To profileEvent.Counter
                ' Average equals the summed Weight divided by the call count, then by 1000. For
                ' example, Weight 250000 over 5 calls shows 50 in AVG_MS and 250 in TOTAL_MS.
                entries = CInt((profileEvent.Weight(a) / profileEvent.Data1(a)) / 1000)
                temp = entries.ToString
                temp = temp & Space(10 - Len(temp))
                entries = CInt(profileEvent.Weight(a) / 1000)
                ' TOTAL sums the already rounded per-row values, so it can differ slightly from
                ' the raw sum divided by 1000.
                totalTime += entries
                temp = temp & entries.ToString
                temp = temp & Space(20 - Len(temp))
                entries = profileEvent.Data1(a)
                temp = temp & entries.ToString
                temp = temp & Space(30 - Len(temp))
                temp = temp & profileEvent.Id(a).ToString & ") " & game.Data.EventObj(profileEvent.Id(a)).Name
                txtFileStream.WriteLine(temp)
            Next

            If totalTime > 0 Then txtFileStream.WriteLine("TOTAL = " & totalTime.ToString)
        End If

        If Not IsNothing(exeProfile) AndAlso exeProfile.Counter > -1 Then
            txtFileStream.WriteLine("")
            txtFileStream.WriteLine("EXEC PROFILING")
            temp = "AVG_MS"
            temp = temp & Space(10 - Len(temp)) & "TOTAL_MS"
            temp = temp & Space(20 - Len(temp)) & "CALLS"
            temp = temp & Space(30 - Len(temp)) & "EXEC NAME"
            txtFileStream.WriteLine(temp)
            exeProfile.ReverseSort()

            totalTime = 0
            For a = 0 To exeProfile.Counter
                entries = CInt((exeProfile.Weight(a) / exeProfile.Data1(a)) / 1000)
                temp = entries.ToString
                temp = temp & Space(10 - Len(temp))
                entries = CInt((exeProfile.Weight(a)) / 1000)
                totalTime += entries
                temp = temp & entries.ToString
                temp = temp & Space(20 - Len(temp))
                entries = exeProfile.Data1(a)
                temp = temp & entries.ToString
                temp = temp & Space(30 - Len(temp))
                id = exeProfile.Id(a)
                ' Names are looked up by the type id left after the group part was removed.
                temp = temp & game.Data.ExecTypeNames(id)
                txtFileStream.WriteLine(temp)
            Next

            If totalTime > 0 Then txtFileStream.WriteLine("TOTAL = " & totalTime.ToString)
        End If


        If Not IsNothing(checkProfile) AndAlso checkProfile.Counter > -1 Then
            txtFileStream.WriteLine("")
            txtFileStream.WriteLine("CHECK PROFILING")
            temp = "AVG_MS"
            temp = temp & Space(10 - Len(temp)) & "TOTAL_MS"
            temp = temp & Space(20 - Len(temp)) & "CALLS"
            temp = temp & Space(30 - Len(temp)) & "CHECK NAME"
            txtFileStream.WriteLine(temp)
            checkProfile.ReverseSort()

            totalTime = 0
            For a = 0 To checkProfile.Counter
                entries = CInt((checkProfile.Weight(a) / checkProfile.Data1(a)) / 1000)
                temp = entries.ToString
                temp = temp & Space(10 - Len(temp))
                entries = CInt((checkProfile.Weight(a)) / 1000)
                totalTime += entries
                temp = temp & entries.ToString
                temp = temp & Space(20 - Len(temp))
                entries = checkProfile.Data1(a)
                temp = temp & entries.ToString
                temp = temp & Space(30 - Len(temp))
                id = checkProfile.Id(a)
                temp = temp & game.Data.CheckTypeNames(id)
                txtFileStream.WriteLine(temp)
            Next
            If totalTime > 0 Then txtFileStream.WriteLine("TOTAL = " & totalTime.ToString)
        End If

        ' For each event, repeats the check and exec tables using only rows whose group part
        ' equals that event's index. For example, event 3 lists entries such as 30017.
        If Not IsNothing(profileEvent) AndAlso profileEvent.Counter > -1 Then
            txtFileStream.WriteLine("")
            txtFileStream.WriteLine("EVENT SPECIFIC CHECK & EXECS ANALYSIS")

            For a = 0 To profileEvent.Counter
                txtFileStream.WriteLine("")
                txtFileStream.WriteLine("EVENT: " & profileEvent.Id(a).ToString & ") " & game.Data.EventObj(profileEvent.Id(a)).Name)

                If Not IsNothing(profileCheck) AndAlso profileCheck.Counter > -1 Then
                    txtFileStream.WriteLine("")
                    txtFileStream.WriteLine("CHECK PROFILING")
                    temp = "AVG_MS"
                    temp = temp & Space(10 - Len(temp)) & "TOTAL_MS"
                    temp = temp & Space(20 - Len(temp)) & "CALLS"
                    temp = temp & Space(30 - Len(temp)) & "CHECK NAME"
                    txtFileStream.WriteLine(temp)
                    profileCheck.ReverseSort()

                    totalTime = 0
                    For TI = 0 To profileCheck.Counter
                        entries = CInt((profileCheck.Weight(TI) / profileCheck.Data1(TI)) / 1000)
                        temp = entries.ToString
                        temp = temp & Space(10 - Len(temp))
                        ' Here regnr holds the row's total in milliseconds, and it is added to
                        ' totalTime only for printed rows, so each TOTAL covers just this event.
                        regnr = CInt((profileCheck.Weight(TI)) / 1000)
                        temp = temp & regnr.ToString
                        temp = temp & Space(20 - Len(temp))
                        entries = profileCheck.Data1(TI)
                        temp = temp & entries.ToString
                        temp = temp & Space(30 - Len(temp))
                        id = profileCheck.Id(TI)
                        group = CInt(id / 10000)
                        id = id - group * 10000
                        If group = profileEvent.Id(a) Then
                            totalTime += regnr
                            temp = temp & game.Data.CheckTypeNames(id)
                            txtFileStream.WriteLine(temp)
                        End If
                    Next
                    If totalTime > 0 Then txtFileStream.WriteLine("TOTAL = " & totalTime.ToString)
                End If


                If Not IsNothing(profileExec) AndAlso profileExec.Counter > -1 Then
                    txtFileStream.WriteLine("")
                    txtFileStream.WriteLine("EXEC PROFILING")
                    temp = "AVG_MS"
                    temp = temp & Space(10 - Len(temp)) & "TOTAL_MS"
                    temp = temp & Space(20 - Len(temp)) & "CALLS"
                    temp = temp & Space(30 - Len(temp)) & "EXEC NAME"
                    txtFileStream.WriteLine(temp)
                    profileExec.ReverseSort()

                    totalTime = 0
                    For TI = 0 To profileExec.Counter
                        entries = CInt((profileExec.Weight(TI) / profileExec.Data1(TI)) / 1000)
                        temp = entries.ToString
                        temp = temp & Space(10 - Len(temp))
                        regnr = CInt((profileExec.Weight(TI)) / 1000)
                        temp = temp & regnr.ToString
                        temp = temp & Space(20 - Len(temp))
                        entries = profileExec.Data1(TI)
                        temp = temp & entries.ToString
                        temp = temp & Space(30 - Len(temp))
                        id = profileExec.Id(TI)
                        group = CInt(id / 10000)
                        id = id - group * 10000
                        If group = profileEvent.Id(a) Then
                            totalTime += regnr
                            temp = temp & game.Data.ExecTypeNames(id)
                            txtFileStream.WriteLine(temp)
                        End If
                    Next

                    If totalTime > 0 Then txtFileStream.WriteLine("TOTAL = " & totalTime.ToString)
                End If

            Next
        End If
        txtFileStream.Close()

    End Sub


    ''' <summary>
    ''' Runs every matching event for the phase given by checkMode, then writes the log and
    ''' profiling output.
    ''' </summary>
    Public Sub DoCheckEvents(checkMode As Integer)
        Dim counter As Integer
        Dim a As Integer

        Dim tempList As SimpleList

        If checkMode = gSubPhase.NewTurn Then
            ' On a new turn, when the DynamicInterceptValues rule is on, the intercept fire cache
            ' is reset for the current turn before any event runs.
            If game.Data.RuleVar(eInt.DynamicInterceptValues) > 0 Then game.HandyFunctionsObj.ResetInterceptFireCache(game.Data.Turn)
        End If

        ' Runs before the empty check, so the profiling lists are reset even when no events exist.
        Profiling_Clear()

        counter = game.Data.EventCounter
        ' EventCounter is the last event index; -1 means there are no events, and the method
        ' returns without writing any files.
        If counter = -1 Then Exit Sub
        functioncall = False
        fuctioncallsetbyenr = -1

        ' Empties the log buffer without reallocating it, so AddLog starts again at index 0.
        logCounter = -1
        fromPhase = True

        tempList = New SimpleList
        For a = 0 To counter
            If game.Data.EventObj(a).CheckMode = checkMode Then
                If game.Data.EventObj(a).Blocked = False Then
                    ' A category rule value of 0 lets every category through; otherwise only the
                    ' matching category passes, except that MapScreenPush events always pass.
                    If game.Data.RuleVar(eInt.EventsFilterCategory) = 0 Or game.Data.RuleVar(eInt.EventsFilterCategory) = game.Data.EventObj(a).Category Or checkMode = gSubPhase.MapScreenPush Then
                        ' Id holds the event index and Weight holds its priority, which
                        ' ReverseSort below uses to order the run.
                        tempList.Add(a, game.Data.EventObj(a).Priority, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            End If
        Next

        If tempList.Counter > -1 Then
            tempList.ReverseSort()
            For a = 0 To tempList.Counter
                ' Events run one at a time in sorted order, each passed only its index with the
                ' remaining arguments zero or False.
                DoCheckSpecificEvent(tempList.Id(a), 0, 0, 0, 0, 0, 0, 0, 0, False)
            Next

        End If

        ' The log file suffix comes from the mode, for example "phase5". The grown buffer is then
        ' replaced by a single-slot array and the counter is marked empty again.
        If logCounter > -1 Then
            WriteLog("phase" & Trim(Str(checkMode)))
            logTxt = New String(0) {}
            logCounter = -1
        End If


        ' Called after every run; Profiling_Write itself does nothing unless profiling is enabled.
        ' The file suffix looks like "CheckMode5".
        Profiling_Write("CheckMode" & checkMode.ToString)

        fromPhase = False

    End Sub

End Class
