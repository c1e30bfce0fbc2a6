' Prepares early cinematics and drives per-turn story scripting for the regime whose turn it is.
' ExecMakeEarlyCinematics empties the string list named by rule variable 971 and then calls
' RunHardcodedEarlyCinematics, so that list holds no earlier rows when those cinematics are built.
' Helper_DoStoryLogic walks the story rows of one SE_Data list, filters them by call mode and by
' two gating lists, and applies each row to the own regime, to other regimes, to owned zones or to
' owned characters. For each target it writes context keys into one shared parameter list, tests
' the row's condition script, runs its action script and turns its text template into a report or
' a delayed story log entry.
Imports SharpDX.Direct2D1

Partial Public Class EventRelatedClass
    Inherits Object
    Public Sub ExecMakeEarlyCinematics(ByVal mode As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        ' Resolves the list ID held in rule variable 971 into an index into StringListObj, which
        ' the removal loop then uses.
        Dim ce As Integer = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))
        ' Rows are deleted from the highest index down to 0, so each removal leaves the indices
        ' still to be visited unchanged; Length acts as the last row index here, matching the 0 To
        ' Length loops used elsewhere.
        For i As Integer = game.Data.StringListObj(ce).Length To 0 Step -1
            game.Data.StringListObj(ce).RemoveRow(i)
        Next

        ' Runs only after every row of that list has been removed.
        RunHardcodedEarlyCinematics()

    End Sub
    ''' <summary>
    ''' mode selects which story rows run: a row runs when its column 5 equals mode, and mode 2 also
    ''' takes rows whose column 5 is 0 or negative. Column 1 picks the targets: 0 the current
    ''' regime, 2 each regime in the regime list, 3 each zone owned by the current regime, 4 each
    ''' owned character not in status 12; any other value runs nothing for that row.
    ''' </summary>
    Public Sub Helper_DoStoryLogic(ByVal mode As Integer)
        'this procedure figures out when and where to execute certain logic scripts, and then executes it on the right regimes/zones/characters

        Dim skipreports As Integer = 0
        Dim tempint2 As Integer = 0
        Dim tarregime As Integer
        Dim zoneid As Integer
        Dim sourcemode As Integer
        Dim repeatset As Integer
        Dim lineid As Integer
        Dim searesacount As Integer
        Dim sename As String = "SE_Data"
        Dim rowi As Integer
        Dim tempint0 As Integer
        Dim targetrow As Integer
        Dim searestop As Integer
        Dim charlistend As Integer
        Dim charliststart As Integer
        Dim doit As Boolean
        Dim searesalast As Integer
        Dim searesaslotlast As Integer
        Dim searesarow As Integer
        Dim searesamode As Integer
        Dim sourceid As Integer
        Dim delaystring As String
        Dim logstring As String
        Dim tempstring As String
        Dim combinedstring As String
        Dim headerstring As String
        Dim headertext As String
        Dim searesaactive As Boolean
        Dim targetid As Integer
        Dim tempint As Integer
        Dim charstatus As Integer
        Dim ky As Integer
        Dim tempkey As String
        Dim tempvalue As String
        Dim regimestring As String
        Dim regslot As Integer
        Dim regrel As Integer
        Dim regmajor As Integer
        Dim zonestring As String
        Dim zonename As String
        Dim zonereturnlist As SimpleStringList
        Dim charstring As String
        Dim charname As String

        ' Each CheckStringlistID call resolves a numbered SE_Data list to an ID, and
        ' GetStringListByID turns that ID into a StringListObj index used for every later access.
        Dim diplist As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(sename, 275, 0, 0))
        Dim discos As Integer
        Dim zlist As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID("SE_Data", 341, 0, 0))
        discos = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID("SE_Data", 333, 0, 0))
        Dim zonelist As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(sename, 123, 0, 0))
        Dim inserts As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(sename, 210, 0, 0))
        ' pu holds key/value rows, key in column 0 and value in column 1, shared by every row and
        ' target in this pass; keys written for one target, such as TARGETREGIMEID or ZONEID, stay
        ' in pu for later rows until overwritten.
        Dim pu As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(sename, 169, 0, 0))
        Dim logiclist As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(sename, 168, 0, 0))
        Dim charlist2 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim storylog As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID("SE_Data", 167, 0, 0))
        Dim regimelist As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(sename, 143, 0, 0))
        Dim searespo As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(sename, 342, 0, 0))

        ' These variables drive group repetition: a run of consecutive rows with equal column 0,
        ' equal column 1 and the same positive column 6 is replayed once per target index, each
        ' pass handling only target row searesacount. searesarow is the group's first row, and
        ' searestop is the target list's last index, -1 until a target branch sets it.
        searesalast = -1
        searesaslotlast = -1
        searesamode = -1
        searesarow = -1
        searesacount = 0
        searesaactive = False
        searestop = -1

        ' The current turn's regime ID is the source for every report, ownership test and gating
        ' lookup below.
        sourceid = game.Data.RegimeObj(game.Data.Turn).id
        game.Data.StringListObj(pu).SetData(0, "REGIMEID", 1, sourceid, False)
        game.Data.StringListObj(pu).SetData(0, "SOURCEREGIMEID", 1, sourceid, False)
        game.Data.StringListObj(pu).SetData(0, "REGID", 1, sourceid, False) 'backwards compatibility

        ' VB evaluates the To bound once, and an assignment to tempint0 inside the body carries
        ' into the next step; the group logic uses this to jump back to an earlier row.
        For tempint0 = 0 To game.Data.StringListObj(zlist).Length

            ' The self-assignments here and further down change no state.
            If tempint0 = 150 Then
                tempint0 = tempint0
            End If

            Dim runit As Boolean = True

            If runit = True Then
                ' Row columns: 0 gating key, 1 target kind, 2 condition script, 3 action script, 4
                ' text template, 5 source mode, 6 repeat set, 7 line ID, 8 header, 9 header text,
                ' 10 zone ID, 11 delay.
                ky = CInt(Val(game.Data.StringListObj(zlist).Data(tempint0, 0)))
                sourcemode = CInt(Val(game.Data.StringListObj(zlist).Data(tempint0, 5)))

                ' Example: with mode 2, rows whose column 5 is 2, 0 or -1 pass; with mode 3 only
                ' rows whose column 5 is 3 pass.
                If (mode = 2 And (sourcemode = 2 Or sourcemode <= 0)) Or (mode = 1 And sourcemode = 1) Or (mode = 4 And sourcemode = 4) Or (mode = 3 And sourcemode = 3) Then
                    ' A positive key runs only while discos has no value of 1 or more in column 3
                    ' for that key and searespo has a positive column 2 for the pair of this
                    ' regime's ID and the key; a key of 0 or less skips both lookups and always
                    ' passes.
                    If ky > 0 Then
                        tempint = CInt(Val(game.Data.StringListObj(discos).GetData(0, ky, 3)))
                        tempint2 = CInt(Val(game.Data.StringListObj(searespo).GetData2(0, sourceid, 1, ky, 2)))
                    Else
                        tempint = 0
                        tempint2 = 1
                    End If

                    If tempint2 > 0 And tempint < 1 Then
                        tarregime = CInt(Val(game.Data.StringListObj(zlist).Data(tempint0, 1)))
                        logstring = game.Data.StringListObj(zlist).Data(tempint0, 2)
                        tempstring = game.Data.StringListObj(zlist).Data(tempint0, 3)
                        combinedstring = game.Data.StringListObj(zlist).Data(tempint0, 4)
                        repeatset = CInt(Val(game.Data.StringListObj(zlist).Data(tempint0, 6)))
                        lineid = CInt(Val(game.Data.StringListObj(zlist).Data(tempint0, 7)))
                        headerstring = game.Data.StringListObj(zlist).Data(tempint0, 8)
                        headertext = game.Data.StringListObj(zlist).Data(tempint0, 9)
                        zoneid = CInt(Val(game.Data.StringListObj(zlist).Data(tempint0, 10)))
                        delaystring = game.Data.StringListObj(zlist).Data(tempint0, 11)

                        ' The first eligible row with a positive repeat set opens a group starting
                        ' at target index 0.
                        If Not searesaactive And repeatset > 0 Then
                            searesalast = ky
                            searesaslotlast = repeatset
                            searesamode = tarregime
                            searesacount = 0
                            searesarow = tempint0
                            searesaactive = True
                        ElseIf searesaactive Then
                            ' A row outside the current group ends one pass: if target indices
                            ' remain and the group's target kind is not 0, the counter advances
                            ' and the loop resumes at the group's first row, whose fields replace
                            ' this row's. Example: group rows 5 to 7 over a zone list with Length
                            ' 2 run for zone row 0, then row 8 sends the loop back to row 5 for
                            ' zone row 1, again for zone row 2, and only the fourth arrival at row
                            ' 8 moves on.
                            If Not (searesalast = ky And searesaslotlast = repeatset And searesamode = tarregime) Then
                                If searesacount < searestop And Not searesamode = 0 Then
                                    searesacount += 1
                                    tempint0 = searesarow
                                    tarregime = CInt(Val(game.Data.StringListObj(zlist).Data(tempint0, 1)))
                                    logstring = game.Data.StringListObj(zlist).Data(tempint0, 2)
                                    tempstring = game.Data.StringListObj(zlist).Data(tempint0, 3)
                                    combinedstring = game.Data.StringListObj(zlist).Data(tempint0, 4)
                                    repeatset = CInt(Val(game.Data.StringListObj(zlist).Data(tempint0, 6)))
                                    lineid = CInt(Val(game.Data.StringListObj(zlist).Data(tempint0, 7)))
                                    headerstring = game.Data.StringListObj(zlist).Data(tempint0, 8)
                                    headertext = game.Data.StringListObj(zlist).Data(tempint0, 9)
                                    zoneid = CInt(Val(game.Data.StringListObj(zlist).Data(tempint0, 10)))
                                    delaystring = game.Data.StringListObj(zlist).Data(tempint0, 11)
                                ElseIf repeatset > 0 Then
                                    searesalast = ky
                                    searesaslotlast = repeatset
                                    searesamode = tarregime
                                    searesacount = 0
                                    searesarow = tempint0
                                    searesaactive = True
                                Else
                                    searesaactive = False
                                End If
                            End If
                        ElseIf Not searesaactive Then
                            ' Outside a group the target loops start from index 0.
                            searesacount = 0
                        End If

                        If tempint0 = 150 Then
                            tempint0 = tempint0
                        End If

                        'own regime
                        If tarregime = 0 Then
                            doit = True
                            ' Conditions shorter than two characters count as met; longer ones
                            ' must make CheckLogicStringStart return 1 or more, evaluated against
                            ' pu.
                            If logstring.Length > 1 Then
                                tempint2 = Me.CheckLogicStringStart(game.Data.StringListObj(logiclist).ID, game.Data.StringListObj(pu).ID, logstring, 0, Nothing)
                                If tempint2 < 1 Then
                                    doit = False
                                End If
                            End If
                            If doit Then
                                If tempstring.Length > 0 Then
                                    ' The action script runs before template substitution, so the
                                    ' text is filled from pu as it stands after the script.
                                    ExecSetLogic(game.Data.StringListObj(logiclist).ID, game.Data.StringListObj(pu).ID, tempstring, 0, "")
                                End If
                                ' Templates shorter than two characters or containing // produce
                                ' no report.
                                If combinedstring.Length > 1 And InStr(combinedstring, "//") < 1 Then
                                    ' Each pu key K replaces every <K> in the template, and in the
                                    ' header and header text when a header is set. Example: with
                                    ' REGIMEID 5 in pu, "<REGIMEID> gains" becomes "5 gains".
                                    For rowi = 0 To game.Data.StringListObj(pu).Length
                                        tempkey = game.Data.StringListObj(pu).Data(rowi, 0)
                                        tempvalue = game.Data.StringListObj(pu).Data(rowi, 1)
                                        If InStr(combinedstring, "<" & tempkey & ">") > 0 Then
                                            combinedstring = combinedstring.Replace("<" & tempkey & ">", tempvalue)
                                        End If
                                        If headerstring.Length > 1 Then
                                            If InStr(headerstring, "<" & tempkey & ">") > 0 Then
                                                headerstring = headerstring.Replace("<" & tempkey & ">", tempvalue)
                                            End If
                                            If InStr(headertext, "<" & tempkey & ">") > 0 Then
                                                headertext = headertext.Replace("<" & tempkey & ">", tempvalue)
                                            End If
                                        End If
                                    Next
                                    ' Helper_Lookup runs only after all key substitution, on the
                                    ' filled text.
                                    combinedstring = Helper_Lookup(combinedstring)
                                    ' A header of two or more characters makes a custom report
                                    ' carrying the row's zone ID; otherwise a plain RegimeNews
                                    ' report goes to the source regime.
                                    If headerstring.Length > 1 Then
                                        headerstring = Helper_Lookup(headerstring)
                                        headertext = Helper_Lookup(headertext)
                                        Helper_AddDetailedCustomReport(headerstring, headertext, zoneid, sourceid, combinedstring)
                                    Else
                                        Helper_AddDetailedReport(DetailType.RegimeNews, sourceid, combinedstring, -1)
                                    End If
                                End If
                            End If
                        End If

                        'other regimes
                        If tarregime = 2 Then
                            ' With grouping active only regime row searesacount is handled in this
                            ' pass; otherwise every row from searesacount to the list's last
                            ' index. searestop records that last index so the group logic knows
                            ' when every target has had a pass.
                            charliststart = searesacount
                            charlistend = game.Data.StringListObj(regimelist).Length
                            searestop = charlistend
                            If searesaactive Then
                                charlistend = searesacount
                            End If
                            For targetrow = charliststart To charlistend
                                doit = False
                                regimestring = combinedstring
                                ' Header and header text are reloaded from the story row for each
                                ' target, because substitution rewrote them for the previous
                                ' target.
                                headerstring = game.Data.StringListObj(zlist).Data(tempint0, 8)
                                headertext = game.Data.StringListObj(zlist).Data(tempint0, 9)
                                targetid = CInt(Val(game.Data.StringListObj(regimelist).Data(targetrow, 0)))
                                ' Rows with ID 0 or less are skipped; a positive ID whose regime
                                ' slot is not found sets the slot and ID keys but runs no logic
                                ' and files no report.
                                If targetid > 0 Then
                                    doit = True
                                    game.Data.StringListObj(pu).SetData(0, "TARGETREGIMESLOT", 1, game.HandyFunctionsObj.GetRegimeByID(targetid), False)
                                    game.Data.StringListObj(pu).SetData(0, "SOURCEREGIMESLOT", 1, game.Data.Turn, False)
                                    game.Data.StringListObj(pu).SetData(0, "TARGETREGIMEID", 1, targetid, False)
                                    regslot = game.HandyFunctionsObj.GetRegimeByID(targetid)
                                    If regslot >= 0 Then
                                        regrel = game.Data.RegimeObj(game.Data.Turn).RegimeRel(regslot)
                                        regmajor = CInt(Val(game.Data.StringListObj(regimelist).GetData(0, game.Data.RegimeObj(regslot).id, 1)))
                                        ' TARGETWAR: relation 0 with a major regime (regime list
                                        ' column 1 equal to 2) gives 0 unless diplist holds a
                                        ' dipClear value of 1 or more for this source and target,
                                        ' in which case 1; relation 0 with any other regime gives
                                        ' 1; any non-zero relation gives 0.
                                        If regrel = 0 And regmajor = 2 And CInt(Val(game.Data.StringListObj(diplist).GetData3(0, sourceid, 1, game.Data.RegimeObj(regslot).id, 2, "dipClear", 3))) < 1 Then
                                            game.Data.StringListObj(pu).SetData(0, "TARGETWAR", 1, 0, True)
                                        ElseIf regrel = 0 Then
                                            game.Data.StringListObj(pu).SetData(0, "TARGETWAR", 1, 1, True)
                                        Else
                                            game.Data.StringListObj(pu).SetData(0, "TARGETWAR", 1, 0, True)
                                        End If
                                        ' regrel is reused for the regime list's column 1 value,
                                        ' published as TARGETMAJOR.
                                        regrel = CInt(Val(game.Data.StringListObj(regimelist).GetData(0, game.Data.RegimeObj(regslot).id, 1)))
                                        game.Data.StringListObj(pu).SetData(0, "TARGETMAJOR", 1, regrel, True)
                                        ' TARGETREGIMEAIID is set only when the regime list
                                        ' reaches column 13; otherwise any earlier value stays in
                                        ' pu.
                                        If game.Data.StringListObj(regimelist).Width >= 13 Then
                                            tempint2 = CInt(Val(game.Data.StringListObj(regimelist).GetData(0, targetid, 13)))
                                            game.Data.StringListObj(pu).SetData(0, "TARGETREGIMEAIID", 1, tempint2, True)
                                        End If
                                        game.Data.StringListObj(pu).SetData(0, "TARGETREGIMENAME", 1, game.Data.RegimeObj(regslot).Name, False)
                                        If logstring.Length > 1 Then
                                            tempint2 = Me.CheckLogicStringStart(game.Data.StringListObj(logiclist).ID, game.Data.StringListObj(pu).ID, logstring, 0, Nothing)
                                            If tempint2 < 1 Then
                                                doit = False
                                            End If
                                        End If
                                        If doit Then
                                            If tempstring.Length > 0 Then
                                                ExecSetLogic(game.Data.StringListObj(logiclist).ID, game.Data.StringListObj(pu).ID, tempstring, 0, "")
                                            End If
                                            If regimestring.Length > 1 And InStr(regimestring, "//") < 1 Then
                                                For rowi = 0 To game.Data.StringListObj(pu).Length
                                                    tempkey = game.Data.StringListObj(pu).Data(rowi, 0)
                                                    tempvalue = game.Data.StringListObj(pu).Data(rowi, 1)
                                                    If InStr(regimestring, "<" & tempkey & ">") > 0 Then
                                                        regimestring = regimestring.Replace("<" & tempkey & ">", tempvalue)
                                                    End If
                                                    If headerstring.Length > 1 Then
                                                        If InStr(headerstring, "<" & tempkey & ">") > 0 Then
                                                            headerstring = headerstring.Replace("<" & tempkey & ">", tempvalue)
                                                        End If
                                                        If InStr(headertext, "<" & tempkey & ">") > 0 Then
                                                            headertext = headertext.Replace("<" & tempkey & ">", tempvalue)
                                                        End If
                                                    End If
                                                Next
                                                regimestring = Helper_Lookup(regimestring)
                                                If headerstring.Length > 1 Then
                                                    headerstring = Helper_Lookup(headerstring)
                                                    headertext = Helper_Lookup(headertext)
                                                    Helper_AddDetailedCustomReport(headerstring, headertext, zoneid, targetid, regimestring)
                                                Else
                                                    ' Without a header the text is filed as
                                                    ' ForeignAffairs on the target regime, not the
                                                    ' source.
                                                    Helper_AddDetailedReportPlusData(DetailType.ForeignAffairs, targetid, regimestring, -1, targetid)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        'zones
                        If tarregime = 3 Then
                            ' Same one-index-per-pass rule as for regimes, applied to the zone
                            ' list.
                            charliststart = searesacount
                            charlistend = game.Data.StringListObj(zonelist).Length
                            searestop = charlistend
                            If searesaactive Then
                                charlistend = searesacount
                            End If
                            For targetrow = charliststart To charlistend
                                zonestring = combinedstring
                                headerstring = game.Data.StringListObj(zlist).Data(tempint0, 8)
                                headertext = game.Data.StringListObj(zlist).Data(tempint0, 9)
                                doit = False
                                ' Rows past the zone list's last index get ID -1 and are skipped
                                ' before column 8 is compared.
                                If targetrow <= game.Data.StringListObj(zonelist).Length Then
                                    targetid = CInt(Val(game.Data.StringListObj(zonelist).Data(targetrow, 0)))
                                    tempint = CInt(Val(game.Data.StringListObj(zonelist).Data(targetrow, 8)))
                                Else
                                    targetid = -1
                                End If
                                ' Only zones whose column 8 equals the source regime's ID are
                                ' handled; column 7 supplies ZONENAME.
                                If targetid > 0 AndAlso sourceid = tempint Then
                                    doit = True
                                    game.Data.StringListObj(pu).SetData(0, "ZONEID", 1, targetid, False)
                                    zonename = game.Data.StringListObj(zonelist).GetData(0, targetid, 7)
                                    game.Data.StringListObj(pu).SetData(0, "ZONENAME", 1, zonename, True)
                                    If logstring.Length > 1 Then
                                        tempint2 = Me.CheckLogicStringStart(game.Data.StringListObj(logiclist).ID, game.Data.StringListObj(pu).ID, logstring, 0, Nothing)
                                        If tempint2 < 1 Then
                                            doit = False
                                        End If
                                    End If
                                    If doit Then
                                        ' A fresh list per zone collects what the action script
                                        ' returns, later passed to Helper_ZoneLog_RawData.
                                        zonereturnlist = New SimpleStringList()
                                        If tempstring.Length > 0 Then
                                            ' With skipreports at 0 the returned list is kept; the
                                            ' other branch runs the script and drops its result.
                                            If skipreports < 1 Then
                                                zonereturnlist.AddList(Me.ExecSetLogicWithReturnList(game.Data.StringListObj(logiclist).ID, game.Data.StringListObj(pu).ID, tempstring, Nothing), False)
                                            Else
                                                Me.ExecSetLogicWithReturnList(game.Data.StringListObj(logiclist).ID, game.Data.StringListObj(pu).ID, tempstring, Nothing)
                                            End If
                                        End If
                                        If zonestring.Length > 1 And InStr(zonestring, "//") < 1 Then
                                            If zonestring = "<TEMP1> Syndicate Crews" Then
                                                tempint0 = tempint0
                                            End If
                                            For rowi = 0 To game.Data.StringListObj(pu).Length
                                                tempkey = game.Data.StringListObj(pu).Data(rowi, 0)
                                                tempvalue = game.Data.StringListObj(pu).Data(rowi, 1)
                                                If InStr(zonestring, "<" & tempkey & ">") > 0 Then
                                                    zonestring = zonestring.Replace("<" & tempkey & ">", tempvalue)
                                                End If
                                                If headerstring.Length > 1 Then
                                                    If InStr(headerstring, "<" & tempkey & ">") > 0 Then
                                                        headerstring = headerstring.Replace("<" & tempkey & ">", tempvalue)
                                                    End If
                                                    If InStr(headertext, "<" & tempkey & ">") > 0 Then
                                                        headertext = headertext.Replace("<" & tempkey & ">", tempvalue)
                                                    End If
                                                End If
                                            Next
                                            zonestring = Helper_Lookup(zonestring)
                                            ' A delay of two or more characters defers the text: a
                                            ' story log row holding source ID, zone ID, text, 99,
                                            ' 0 and the delay string is added, and no report or
                                            ' zone log is written now.
                                            If delaystring.Length > 1 Then
                                                game.Data.StringListObj(storylog).AddRowWithData(sourceid.ToString(), targetid.ToString(), zonestring, "99", "0", delaystring, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            ElseIf skipreports < 1 Then
                                                If headerstring.Length > 1 Then
                                                    headerstring = Helper_Lookup(headerstring)
                                                    headertext = Helper_Lookup(headertext)
                                                    Helper_AddDetailedCustomReport(headerstring, headertext, zoneid, targetid, zonestring)
                                                Else
                                                    Helper_AddDetailedReportPlusData(DetailType.RegularZoneEconomy, targetid, zonestring, -1, targetid)
                                                End If
                                                ' The zone log gets the script's returned list
                                                ' alongside the finished text.
                                                Helper_ZoneLog_RawData(zonereturnlist, zonestring, "")
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        'characters
                        If tarregime = 4 Then
                            ' Same one-index-per-pass rule, applied to the character list.
                            charliststart = searesacount
                            charlistend = game.Data.StringListObj(charlist2).Length
                            searestop = charlistend
                            If searesaactive Then
                                charlistend = searesacount
                            End If
                            For targetrow = charliststart To charlistend
                                doit = False
                                charstring = combinedstring
                                targetid = CInt(Val(game.Data.StringListObj(charlist2).Data(targetrow, 0)))
                                tempint = CInt(Val(game.Data.StringListObj(charlist2).Data(targetrow, 5)))
                                charstatus = CInt(Val(game.Data.StringListObj(charlist2).Data(targetrow, 6)))
                                ' Characters must belong to the source regime (column 5) and must
                                ' not have status 12 in column 6; CHARNAME joins columns 3 and 4
                                ' with a space.
                                If targetid > 0 AndAlso (sourceid = tempint And Not charstatus = 12) Then
                                    doit = True
                                    game.Data.StringListObj(pu).SetData(0, "CHARID", 1, targetid, False)
                                    charname = game.Data.StringListObj(charlist2).GetData(0, targetid, 3) & " " & game.Data.StringListObj(charlist2).GetData(0, targetid, 4)
                                    game.Data.StringListObj(pu).SetData(0, "CHARNAME", 1, charname, False)
                                    If logstring.Length > 1 Then
                                        tempint2 = Me.CheckLogicStringStart(game.Data.StringListObj(logiclist).ID, game.Data.StringListObj(pu).ID, logstring, 0, Nothing)
                                        If tempint2 < 1 Then
                                            doit = False
                                        End If
                                    End If
                                    If doit Then
                                        If tempstring.Length > 0 Then
                                            ExecSetLogic(game.Data.StringListObj(logiclist).ID, game.Data.StringListObj(pu).ID, tempstring, 0, "")
                                        End If
                                        If charstring.Length > 1 And InStr(charstring, "//") < 1 Then
                                            ' In this branch only the report text takes pu
                                            ' substitution.
                                            For rowi = 0 To game.Data.StringListObj(pu).Length
                                                tempkey = game.Data.StringListObj(pu).Data(rowi, 0)
                                                tempvalue = game.Data.StringListObj(pu).Data(rowi, 1)
                                                If InStr(charstring, "<" & tempkey & ">") > 0 Then
                                                    charstring = charstring.Replace("<" & tempkey & ">", tempvalue)
                                                End If
                                            Next
                                            charstring = Helper_Lookup(charstring)
                                            If headerstring.Length > 1 Then
                                                headerstring = Helper_Lookup(headerstring)
                                                headertext = Helper_Lookup(headertext)
                                                Helper_AddDetailedCustomReport(headerstring, headertext, zoneid, targetid, charstring)
                                            Else
                                                ' Without a header the text is filed as
                                                ' CharacterNews on the character's ID.
                                                Helper_AddDetailedReportPlusData(DetailType.CharacterNews, targetid, charstring, -1, targetid)
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If

                ' The lookup on inserts is evaluated for every row, but its branch leaves tempint2
                ' unchanged.
                If CInt(Val(game.Data.StringListObj(inserts).GetData2(0, 4, 1, "credits", 2))) < 0 Then
                    tempint2 = tempint2
                End If

            End If

            ' After the last row an unfinished group gets another pass: the counter advances and
            ' tempint0 is set one before the group's first row, so the loop's step lands on it.
            ' Without this, a group ending at the final row would run for target index 0 only.
            If tempint0 = game.Data.StringListObj(zlist).Length And searesaactive And searesacount < searestop And Not searesamode = 0 Then
                searesacount += 1
                tempint0 = searesarow - 1
            End If

        Next

    End Sub
End Class
