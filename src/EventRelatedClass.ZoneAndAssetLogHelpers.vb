' Records zone and asset log entries into game string lists, which it locates by their "SE_Data"
' ids, and memoises skill rolls. Helper_ZoneLog_RawData turns value-change rows into readable
' messages. It hands known stat kinds to Helper_ZoneLog, which writes one or two rows to the zone
' log table and files a detailed report. Unknown kinds go straight into the same table with a
' different column layout. The asset helpers append rows to a separate asset log table, the
' multi-line variant relying on the de-duplicating Integer overload, and skill roll results are
' cached per character and skill in Cache_SkillRoll.
Partial Public Class EventRelatedClass
    Inherits Object
    'EVENT RELATED GENERIC CLASS START

    Public Sub Helper_ZoneLog_RawData(LL As SimpleStringList, message As String, eventName As String)
        ' id is the zone log table that both zone methods write to. idTwo identifies the
        ' stat-definition list, and only rows of LL whose Id equals it are processed.
        Dim id As Integer = CheckStringlistID("SE_Data", 167)
        Dim idTwo As Integer = CheckStringlistID("SE_Data", 160)
        Dim testName As String
        Dim r, z, sX As Integer
        Dim mType As LogType
        Dim zoneID As Integer
        Dim tempInt As Integer
        Dim working As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        Dim workingTwo As Integer = game.HandyFunctionsObj.GetStringListByID(idTwo)
        Dim statsWork As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123))

        Dim testString As String
        testString = message

        mType = LogType.None
        ' message is reassigned below, so the caller's text is kept in testString and restored for
        ' each matching row; without this, a message built for one stat would be reused for the
        ' next.
        For r = 0 To LL.Counter
            If Val(LL.Id(r)) = idTwo Then
                message = testString
                mType = LogType.None
                testName = LCase(game.Data.StringListObj(workingTwo).Data(LL.Data1(r), 1))
                zoneID = Val(game.Data.StringListObj(workingTwo).Data(LL.Data1(r), 0))
                ' sX is the change from Data3 to Data4, and a zero change writes nothing. For
                ' "pop" and "worker" it is scaled by 100, so Data3 5 and Data4 8 for pop give "pop
                ' increased with +300".
                sX = LL.Data4(r) - LL.Data3(r)
                If sX = 0 Then GoTo skipper
                If testName = "danger" Then mType = LogType.DangerChange
                If testName = "fear" Then mType = LogType.FearChange
                If testName = "militancy" Then mType = LogType.MilitancyChange
                If testName = "pophapiness" Then mType = LogType.PopHapinessChange
                If testName = "pop" Then
                    mType = LogType.PopChange
                    sX = sX * 100
                End If
                If testName = "poployalty" Then mType = LogType.PopLoyaltyChange
                If testName = "worker" Then
                    mType = LogType.WorkerChange
                    sX = sX * 100
                End If
                If testName = "workerhapiness" Then mType = LogType.WorkerHapinessChange
                If testName = "unrest" Then mType = LogType.Unrestchange

                ' A message of fewer than 2 characters counts as no caller text, so one is built
                ' from the name and the signed change; otherwise the caller's message is used
                ' unchanged.
                If Not mType = LogType.None Then
                    If message.Length < 2 Then
                        If sX < 0 Then
                            message = testName & " decreased with " & sX.ToString
                        End If
                        If sX > 0 Then
                            message = testName & " increased with +" & sX.ToString
                        End If
                    End If
                    If eventName.Length > 0 Then message = message & " during '" & eventName & "' event."
                    ' The second log type is given as -1, and Helper_ZoneLog adds a second row
                    ' only when that differs from LogType.None.
                    Helper_ZoneLog(zoneID, message, mType, -1)
                Else
                    ' Names without a log type bypass Helper_ZoneLog. Their row goes directly into
                    ' the zone log table with the stats-list value GetData returns for this zone
                    ' in the first column, no event name appended and no detailed report.
                    tempInt = sX
                    z = Val(game.Data.StringListObj(statsWork).GetData(0, zoneID, 8))
                    If message.Length < 2 Then
                        If sX < 0 Then message = testName & " decreased with " & tempInt.ToString
                        If sX > 0 Then message = testName & " increased with +" & tempInt.ToString
                    End If
                    game.Data.StringListObj(working).AddRowWithData(z.ToString, zoneID.ToString, message, "1", "0", testName)
                End If
            End If
skipper:
        Next


    End Sub
    ''' <summary>
    ''' Zone log rows hold regime id, zone id, message, importance and the numeric log type in
    ''' columns 0 to 4. The regime is the one whose turn it is unless alternateRegimeSlot names
    ''' another slot, and a slot above RegimeCounter writes nothing.
    ''' </summary>
    Public Sub Helper_ZoneLog(zoneId As Integer, message As String, log As LogType, log2 As LogType, Optional alternateRegimeSlot As Integer = -1, Optional importance As Integer = 0)
        'EXPERIMENTAL FUNCTION


        If alternateRegimeSlot > game.Data.RegimeCounter Then Exit Sub
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        If alternateRegimeSlot > -1 Then regimeId = game.Data.RegimeObj(alternateRegimeSlot).id

        Dim id As Integer = CheckStringlistID("SE_Data", 167)
        Dim working As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        ' After AddRow the new row is addressed at index Length, so every field write depends on
        ' reading Length only after the row was added.
        game.Data.StringListObj(working).AddRow(game.Data.StringListObj(working).Length)
        game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 0) = regimeId.ToString
        game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 1) = zoneId.ToString
        game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 4) = CInt(Val(log)).ToString
        game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 3) = importance.ToString
        game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 2) = message
        ' Only the first log type picks the detailed report kind: territory loss and gain get
        ' their own kinds, and everything else is filed as regular zone economy. The log2 row gets
        ' no report.
        If log = LogType.TerritoryLoss Then
            Helper_AddDetailedReport(DetailType.TerritoryLoss, zoneId, message, regimeId)
        ElseIf log = LogType.TerritoryGain Then
            Helper_AddDetailedReport(DetailType.TerritoryGain, zoneId, message, regimeId)
        Else
            Helper_AddDetailedReport(DetailType.RegularZoneEconomy, zoneId, message, regimeId)
        End If
        If Not log2 = LogType.None Then
            game.Data.StringListObj(working).AddRow(game.Data.StringListObj(working).Length)
            game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 0) = regimeId.ToString
            game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 1) = zoneId.ToString
            game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 4) = CInt(Val(log2)).ToString
            game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 3) = importance.ToString
            game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 2) = message
        End If

    End Sub
    ''' <summary>
    ''' Appends without checking for an existing identical row, unlike the Integer overload. The
    ''' problem flag is written as "1" in column 1; when it is false, that column is left as AddRow
    ''' created it.
    ''' </summary>
    Public Sub Helper_AssetLog(assetId As Integer, message As String, problem As Boolean)
        Dim id As Integer = CheckStringlistID("SE_Data", 241)
        Dim working As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        Dim idTwo As Integer = CheckStringlistID("SE_Data", 148)
        Dim workingAsset As Integer = game.HandyFunctionsObj.GetStringListByID(idTwo)
        game.Data.StringListObj(working).AddRow(game.Data.StringListObj(working).Length)
        game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 0) = assetId.ToString
        If problem = True Then
            game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 1) = 1.ToString
        End If
        game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 2) = message

    End Sub
    ''' <summary>
    ''' CRLF line breaks become "#" before splitting, so a literal "#" in the text also splits it.
    ''' Pieces of 2 characters or fewer are dropped and the rest are wrapped in parentheses, so "Low
    ''' fuel" CRLF "ok" logs only "(Low fuel)".
    ''' </summary>
    Public Sub Helper_AssetLogMultiLine(assetId As Integer, message As String, code As Integer)
        message = message.Replace(vbCrLf, "#")
        If message.Length < 2 Then Exit Sub
        Dim tempArray() As String
        Dim i As Integer
        tempArray = message.Split("#"c)
        ' code is an Integer, so each piece goes through the de-duplicating overload and repeated
        ' lines are written once.
        For i = 0 To tempArray.GetUpperBound(0)
            If tempArray(i).Length > 2 Then
                Helper_AssetLog(assetId, "(" & tempArray(i) & ")", code)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Scans every row from 0 to Length and exits if one already has the same asset id, message and
    ''' code, so repeated calls add at most one row per combination.
    ''' </summary>
    Public Sub Helper_AssetLog(assetId As Integer, message As String, code As Integer)
        Dim id As Integer = CheckStringlistID("SE_Data", 241)
        Dim working As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        Dim i As Integer
        For i = 0 To game.Data.StringListObj(working).Length
            If Val(game.Data.StringListObj(working).Data(i, 0)) = assetId AndAlso game.Data.StringListObj(working).Data(i, 2) = message AndAlso Val(game.Data.StringListObj(working).Data(i, 1)) = code Then Exit Sub
        Next

        game.Data.StringListObj(working).AddRow(game.Data.StringListObj(working).Length)
        game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 0) = assetId.ToString
        game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 1) = code.ToString
        game.Data.StringListObj(working).Data(game.Data.StringListObj(working).Length, 2) = message

    End Sub
    ''' <summary>
    ''' Memoises CheckHardcoded_SkillRoll per character and skill pair: a miss computes and stores
    ''' the result, and later calls return the stored Data2 value. The flags only reach the real
    ''' roll on a miss, so later calls with different flags still get the first result while this
    ''' cache object lives.
    ''' </summary>
    Public Function Helper_Cache_CheckHardcoded_SkillRoll(charId As Integer, skillId As Integer, unused_logAttempt As Boolean, unused_logChance As Integer, xpAwardGiven As Boolean) As Integer
        Dim returnV, tempInt As Integer
        ' The cache is created on first use, so callers need no setup.
        If IsNothing(Cache_SkillRoll) = True Then Cache_SkillRoll = New SimpleList
        tempInt = Cache_SkillRoll.FindNr(charId, skillId)
        If tempInt = -1 Then
            returnV = CheckHardcoded_SkillRoll(charId, skillId, unused_logAttempt, unused_logChance, xpAwardGiven)
            Cache_SkillRoll.Add(charId, 1, skillId, returnV)
        Else
            returnV = Cache_SkillRoll.Data2(tempInt)
        End If

        Return returnV
    End Function
    'EVENT RELATED GENERIC CLASS END
End Class
