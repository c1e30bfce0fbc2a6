''' <summary>
''' Shows a popup for one report of the current turn's regime. It draws the message text, a list of
''' decision options parsed from that message, a "report bundle" list of the other reports in the
''' same group, and the regime's points total. ViewMessage rebuilds the whole screen from four
''' fields: FromMessage, coreMessage, detailnr and detailnr2. The key and mouse handlers change
''' those fields and then call ViewMessage again. Deciding subtracts the option's cost, records the
''' choice, fires the option's event, and then either follows a newly added message or closes.
''' </summary>
Public Class BigMessageWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' okid and ok2id hold the subpart ids of the two close buttons. Zero means the button is not
    ''' currently added, which ViewMessage checks before removing it.
    ''' </summary>
    Dim okid, ok2id, tbacknr, oktextid As Integer
    Dim noteid As Integer
    Dim note2id As Integer
    Dim cloudid As Integer
    ''' <summary>
    ''' orderid is the enabled decide button and orderidb the disabled one. Each ViewMessage call
    ''' that gets past the FromMessage check adds exactly one of the two, and only orderid is
    ''' handled on click.
    ''' </summary>
    Dim orderid, orderidb As Integer
    Dim Pic1Id, TAid As Integer
    ''' <summary>
    ''' detailnr is the dyn element index of the selected option, with -1 meaning the first listed
    ''' option is taken on the next rebuild. detailnr2 is the message index selected in the bundle
    ''' list.
    ''' </summary>
    Dim detailnr, detailnr2 As Integer
    Dim OptionsList5id As Integer
    ''' <summary>
    ''' Rows are option texts whose item value is the dyn element index; the click handler copies
    ''' the clicked value into detailnr.
    ''' </summary>
    Dim OptionsList5Obj As ListClass
    Dim OptionsList6id As Integer
    Dim OptionsList6Obj As ListClass

    Dim FromMessage As Integer
    Dim coreMessage As Integer
    ''' <summary>
    ''' Parsed form of the message shown by the last ViewMessage. The decide click reads the cost,
    ''' event and temp values from it, so it must match FromMessage at that moment.
    ''' </summary>
    Dim dyn As DynamicData


    ''' <summary>
    ''' Takes the report to show from EditObj.FromMessage and builds the screen at once.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 960, 750, 8)
        FromMessage = tGame.EditObj.FromMessage

        ' coreMessage stays fixed while FromMessage follows the browsed report. The bundle is taken
        ' from coreMessage and the decided state from FromMessage.
        coreMessage = FromMessage
        ' Both start at -1 so the first ViewMessage selects the first option and defaults the
        ' bundle selection to coreMessage.
        detailnr2 = -1
        detailnr = -1

        ViewMessage()

    End Sub

    ''' <summary>
    ''' Child subparts are checked before the window's own mouse regions, and the first hit wins. A
    ''' child may set TipButton itself, otherwise its Descript text is used when not empty.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        MyBase.HandleToolTip(x, y)
        Dim i, ii As Integer

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        game.EditObj.TipButton = False
                        SubPartList(i).HandleToolTip(x - SubPartX(i), y - SubPartY(i))
                        If game.EditObj.TipButton = True Then Exit Sub
                        SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Exit Sub
                        End If

                    End If
                End If
            Next i
        End If

        For ii = 0 To MouseCounter
            If x > MouseRect(ii).X And x < MouseRect(ii).X + MouseRect(ii).Width Then
                If y > MouseRect(ii).Y And y < MouseRect(ii).Y + MouseRect(ii).Height Then
                    ' TipButton is raised only for regions with positive data, but the title and
                    ' text are set for every hit region.
                    If MouseData(ii) > 0 Then
                        game.EditObj.TipButton = True

                    End If
                    game.EditObj.TipTitle = MouseTitle(ii)
                    game.EditObj.TipText = MouseText(ii)
                    Exit Sub
                End If
            End If
        Next ii
    End Sub


    ''' <summary>
    ''' Rebuilds the background, buttons, text area, option list, bundle list and points box for
    ''' FromMessage. It is called again after every selection change.
    ''' </summary>
    Public Sub ViewMessage()
        Dim x, y, y1 As Integer
        Dim tempstring As String

        Dim aa, ab As Integer

        ' Buttons and the text area are removed and recreated on every call so repeated calls do
        ' not stack duplicates. The two lists are instead refreshed in place when their ids are
        ' still non-zero.
        If okid > 0 Then
            RemoveSubPart(okid)
            okid = 0
        End If
        If ok2id > 0 Then
            RemoveSubPart(ok2id)
            ok2id = 0
        End If
        If orderid > 0 Then
            RemoveSubPart(orderid)
            orderid = 0
        End If
        If orderidb > 0 Then
            RemoveSubPart(orderidb)
            orderidb = 0
        End If
        If TAid > 0 Then
            RemoveSubPart(TAid)
            TAid = 0
        End If

        Me.ClearMouse()
        Me.NewBackGroundAndClearAll(960, 750, 8)

        Dim gr As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, gr, 0, 0, 960, 750, -1)
        ' BackBitmap is a snapshot of the bare frame before any content is drawn; DrawFrame later
        ' uses it as the backdrop for the points box.
        If Not IsNothing(BackBitmap) Then BackBitmap.Dispose()
        BackBitmap = OwnBitmap.Clone
        ' FromMessage -1 means there is no report, so only the empty frame is shown.
        If FromMessage = -1 Then
            gr.Dispose()
            Return
        End If

        DrawBlockGradient(gr, 660, 40, 150, 420, Color.FromArgb(96, 0, 0, 0), Color.FromArgb(0, 0, 0, 0))
        drawLineDot(gr, 660, 40, 660, 460, Color.White)
        drawLineDot(gr, 660, 460, 860, 460, Color.White)
        If Len(game.Data.RegimeObj(game.Data.Turn).MessWav(FromMessage)) > 0 Then
            STopEventWave()
            PlayEventWave(game.AppPath & "sound/" & game.Data.RegimeObj(game.Data.Turn).MessWav(FromMessage), game.EditObj)
        End If
        dyn = New DynamicData(game.Data.RegimeObj(game.Data.Turn).MessString(FromMessage))
        OptionsList5Obj = New ListClass

        Dim u As Integer = -1
        Dim p As Integer = -1
        ' MesChosen stores the chosen element index, and 0 reads as undecided. When decided, only
        ' that option is listed, prefixed with "DECIDED: ". Otherwise every OptionField is listed,
        ' u counts rows and p becomes the row of detailnr. Example: options at elements 3 and 7
        ' with detailnr -1 give detailnr 3 and p 0; after picking the second row, detailnr is 7
        ' and p is 1.
        If game.Data.RegimeObj(game.Data.Turn).MesChosen(FromMessage) > 0 Then

            For aa = 0 To dyn.elementCounter
                If dyn.element(aa).type = DynamicType.OptionField And aa = game.Data.RegimeObj(game.Data.Turn).MesChosen(FromMessage) Then
                    u += 1
                    If detailnr = -1 Then detailnr = aa
                    If detailnr = aa Then
                        p = u
                    End If
                    If dyn.element(aa).optionpp > 0 Then
                        tempstring = "DECIDED: " & dyn.element(aa).optiontitle & "#" & dyn.element(aa).optiontext & "#" & dyn.element(aa).optionpp.ToString & "PP"
                    Else
                        tempstring = "DECIDED: " & dyn.element(aa).optiontitle & "#" & dyn.element(aa).optiontext & "#" & dyn.element(aa).optionpp.ToString & "PP"
                    End If
                    OptionsList5Obj.add(tempstring, aa, "", "", "", "", -1)
                End If
            Next aa
        Else
            For aa = 0 To dyn.elementCounter
                If dyn.element(aa).type = DynamicType.OptionField Then
                    u += 1
                    If detailnr = -1 Then detailnr = aa
                    If detailnr = aa Then
                        p = u
                    End If
                    If dyn.element(aa).optionpp > 0 Then
                        tempstring = dyn.element(aa).optiontitle & "#" & dyn.element(aa).optiontext & "#" & dyn.element(aa).optionpp.ToString & "PP"
                    Else
                        tempstring = dyn.element(aa).optiontitle & "#" & dyn.element(aa).optiontext & "#" & dyn.element(aa).optionpp.ToString & "PP"
                    End If
                    OptionsList5Obj.add(tempstring, aa, "", "", "", "", -1)
                End If
            Next aa
        End If
        ' ListCount of -1 means the list is empty; in that case no option list is added.
        If OptionsList5Obj.ListCount > -1 Then
            If OptionsList5id > 0 Then
                SubPartList(SubpartNr(OptionsList5id)).Refresh(OptionsList5Obj, p, "")
                SubPartFlag(SubpartNr(OptionsList5id)) = True
            Else
                OptionsList5id = AddSubPart(New BigListSubPartClass(OptionsList5Obj, 4, 565, p, game, False, "", False, True, 0, False, 50, False, OwnBitmap, 50, 550, True), 50, 550, 565, 160)
            End If
        End If


        OkId = AddSubPart(New TextButtonPartClass("CLOSE", 150, "Click to close this message popup.", OwnBitmap, 680, 400, , , 30, 13, game.BradatroFont4), 680, 400, 150, 30, 1)
        Ok2Id = AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "Exit this message popup [ESC]", OwnBitmap, 894, 24, 0, 35), 894, 24, 32, 32, 1)

        x = Int((270 - y1) / 16)

        Dim verschuif As Integer = 0
        ' Without options, the text area grows 120 pixels into the space the option list would
        ' use. For TextAreaClass2 the row count is Int((510 + verschuif - 17) / 17): 29 rows (493
        ' px) with options and 36 rows (612 px) without.
        If OptionsList5Obj.ListCount = -1 Then verschuif = 120
        ' Style 3 hands the raw message string to DynamicArea. Other styles wrap it in
        ' [tab]Message,...[/tab] for TextAreaClass2.
        If game.Data.RegimeObj(game.Data.Turn).MesStyle(FromMessage) = 3 Then
            TAid = AddSubPart(New DynamicArea(game, 565, 510 + verschuif, game.Data.RegimeObj(game.Data.Turn).MessString(FromMessage), OwnBitmap, 50, 20), 50, 20, 565, 510 + verschuif)
        Else
            TAid = AddSubPart(New TextAreaClass2(game, 565, Int((510 + verschuif - 17) / 17), game.BradatroFont8, "[tab]Message," & game.Data.RegimeObj(game.Data.Turn).MessString(FromMessage) & "[/tab]", 17, OwnBitmap, 50, 20), 50, 20, 565, Int((510 + verschuif - 17) / 17) * 17)
        End If
        ' The decide button is disabled when the report is already decided, when the selected
        ' option costs more than ResPts, or when the report has no options.
        If OptionsList5Obj.ListCount > -1 Then
            If game.Data.RegimeObj(game.Data.Turn).MesChosen(FromMessage) > 0 Then
                orderidb = AddSubPart(New TextButtonPartClass("DECIDE (" & dyn.element(detailnr).optionpp.ToString & "PP)", 250, "You have already made a decision.", OwnBitmap, 640, 605, True, , 60, 13, game.BradatroFont3), 640, 605, 250, 60)
            Else
                If dyn.element(detailnr).optionpp <= game.Data.RegimeObj(game.Data.Turn).ResPts Then
                    orderid = AddSubPart(New TextButtonPartClass("DECIDE (" & dyn.element(detailnr).optionpp.ToString & "PP)", 250, "Click to make the selected decision.", OwnBitmap, 640, 605, , , 60, 13, game.BradatroFont3), 640, 605, 250, 60, 1)
                Else
                    orderidb = AddSubPart(New TextButtonPartClass("DECIDE (" & dyn.element(detailnr).optionpp.ToString & "PP)", 250, "You do not have the PP needed to take this decision.", OwnBitmap, 640, 605, True, , 60, 13, game.BradatroFont3), 640, 605, 250, 60)
                End If
            End If

        Else
            orderidb = AddSubPart(New TextButtonPartClass("DECIDE", 250, "No decision available with report you are viewing right now.", OwnBitmap, 640, 605, True, , 60, 13, game.BradatroFont3), 640, 605, 250, 60)
        End If


        ' The bundle lists every message whose MesGroup matches the non-negative group of
        ' coreMessage. The name comes from MesName when it is longer than one character, otherwise
        ' from the message string.
        OptionsList6Obj = New ListClass
        u = -1
        p = -1
        ' detailnr2 falls back to coreMessage only on the first build; afterwards it keeps the
        ' report picked in the bundle, and p marks its row.
        If detailnr2 = -1 Then
            detailnr2 = coreMessage
        End If
        For aa = 0 To game.Data.RegimeObj(game.Data.Turn).MessCounter
            If game.Data.RegimeObj(game.Data.Turn).MesGroup(aa) > -1 Then
                If game.Data.RegimeObj(game.Data.Turn).MesGroup(aa) = game.Data.RegimeObj(game.Data.Turn).MesGroup(coreMessage) Then
                    u += 1
                    If detailnr2 = -1 Then detailnr2 = 0
                    If detailnr2 = aa Then
                        p = u
                    End If
                    If game.Data.RegimeObj(game.Data.Turn).MesName(aa).Length > 1 Then
                        tempstring = game.Data.RegimeObj(game.Data.Turn).MesName(aa)
                    Else
                        tempstring = game.Data.RegimeObj(game.Data.Turn).MessString(aa)
                    End If
                    Dim messhas As Boolean = False
                    ' Each bundle entry is parsed only to see whether it has any OptionField.
                    ' Entries with options get SMALLCHAR1 when undecided and SMALLCHAR2 when
                    ' decided; entries without options get no icon.
                    Dim dynele As New DynamicData(game.Data.RegimeObj(game.Data.Turn).MessString(aa))
                    For ab = 0 To dynele.elementCounter
                        If dynele.element(ab).type = DynamicType.OptionField Then
                            messhas = True
                        End If

                    Next

                    If messhas = True Then
                        If game.Data.RegimeObj(game.Data.Turn).MesChosen(aa) = 0 Then
                            OptionsList6Obj.add(tempstring, aa, "", "", "", "", -1, BitmapStore.GetBitmap(game.SMALLCHAR1))
                        Else
                            OptionsList6Obj.add(tempstring, aa, "", "", "", "", -1, BitmapStore.GetBitmap(game.SMALLCHAR2))

                        End If

                    Else
                        OptionsList6Obj.add(tempstring, aa, "", "", "", "", -1)

                    End If

                End If
            End If
        Next aa

        ' Under the -1-for-empty convention, a count above 0 means at least two reports, so a lone
        ' report shows no bundle heading or list.
        If OptionsList6Obj.ListCount > 0 Then
            DrawTextColouredBradatro(gr, "REPORT BUNDLE", game.BradatroFont4, 680, 175, Color.White)
            If OptionsList6id > 0 Then
                SubPartList(SubpartNr(OptionsList6id)).Refresh(OptionsList6Obj, p, "")
                SubPartFlag(SubpartNr(OptionsList6id)) = True
            Else
                OptionsList6id = AddSubPart(New ListSubPartClass(OptionsList6Obj, 9, 180, p, game, False, "", False, True, 0, False, 50, False, OwnBitmap, 680, 200), 680, 200, 180, 160)
            End If
        End If


        DrawTextColouredBradatro(gr, "POLITICAL POINTS", game.BradatroFont4, 680, 102, Color.White)
        x = 680
        y = 125
        DrawBlockGradient2(gr, x + 5, y - 1, 79, 20, game.BradatroCol1, game.BradatroCol2)
        DrawFrame(OwnBitmap, BackBitmap, gr, x + 5, y, 80, 19, -1, -1)
        ' ResPts is rounded to a whole number for display.
        tempstring = Trim(Str(Math.Round(game.Data.RegimeObj(game.Data.Turn).ResPts)))
        DrawTextColouredBradatro(gr, tempstring & "PP", game.BradatroFont5, x + 10, y + 4, System.Drawing.Color.White)
        AddMouse(New System.Drawing.Rectangle(x + 10, y, 80, 20), "Available political points")
        gr.Dispose()


    End Sub

    ''' <summary>
    ''' Key 40 (Down arrow) and 38 (Up arrow) move the bundle selection and switch to that report;
    ''' 27 (Escape) stops the sound and sends the same close command as the close buttons. Other
    ''' keys return an unflagged result.
    ''' </summary>
    Public Overloads Overrides Function HandleKeyPress(ByVal nr As Integer, Optional fromTimer As Boolean = False) As WindowReturnClass
        HandleKeyPress = New WindowReturnClass
        Dim i As Integer
        If nr = 40 Then
            SubPartList(SubpartNr(OptionsList6id)).ShiftDown()
            detailnr2 = SubPartList(SubpartNr(OptionsList6id)).GetSelect
            ' The text area and option list are removed and their ids zeroed so ViewMessage
            ' creates new ones for the new report instead of refreshing the old list. detailnr -1
            ' then selects the new report's first option.
            RemoveSubPart(TAid)
            TAid = 0
            RemoveSubPart(OptionsList5id)
            OptionsList5id = 0
            FromMessage = detailnr2
            detailnr = -1
            SubPartFlag(SubpartNr(OptionsList6id)) = True
            SubPartFlag(i) = True
            ViewMessage()
            HandleKeyPress.SetFlag(True)
            Exit Function
        ElseIf nr = 38 Then
            SubPartList(SubpartNr(OptionsList6id)).ShiftUp()
            detailnr2 = SubPartList(SubpartNr(OptionsList6id)).GetSelect
            RemoveSubPart(TAid)
            TAid = 0
            RemoveSubPart(OptionsList5id)
            OptionsList5id = 0
            FromMessage = detailnr2
            detailnr = -1
            SubPartFlag(SubpartNr(OptionsList6id)) = True
            SubPartFlag(i) = True
            ViewMessage()
            HandleKeyPress.SetFlag(True)
            Exit Function
        ElseIf nr = 27 Then
            STopEventWave()
            HandleKeyPress.AddCommand(6, 0)
            HandleKeyPress.SetFlag(True)
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Hit-tests the subparts in order and dispatches on the id of the one under the cursor. A hit
    ''' subpart whose id matches no case lets the loop continue.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i, a As Integer
        HandleMouseClick = New WindowReturnClass
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        Select Case SubPartID(i)
                            Case TAid
                                SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                                SubPartFlag(i) = True
                                HandleMouseClick.SetFlag(True)
                                Exit Function

                            Case orderid
                                STopEventWave()
                                ' The message count before the event lets the code detect whether
                                ' the fired event added new messages.
                                a = game.Data.RegimeObj(game.Data.Turn).MessCounter


                                With game.Data.RegimeObj(game.Data.Turn)
                                    ' The cost is paid and the choice stored against detailnr2,
                                    ' which is the shown report: it starts equal to coreMessage
                                    ' and FromMessage, and each bundle change sets FromMessage to
                                    ' it.
                                    .ResPts -= dyn.element(detailnr).optionpp
                                    .MesChosen(detailnr2) = detailnr
                                End With

                                game.EditObj.AreaX = -1
                                game.EditObj.AreaY = -1
                                ' Fires the option's event, passing optiontempvar slots 0, 1, 4,
                                ' 5, 9, 7, 8 and 10 in that order.
                                game.EventRelatedObj.DoCheckSpecificEvent(dyn.element(detailnr).optionevent, dyn.element(detailnr).optiontempvar(0), dyn.element(detailnr).optiontempvar(1), dyn.element(detailnr).optiontempvar(4), dyn.element(detailnr).optiontempvar(5), dyn.element(detailnr).optiontempvar(9), dyn.element(detailnr).optiontempvar(7), dyn.element(detailnr).optiontempvar(8), dyn.element(detailnr).optiontempvar(10), False)


                                ' When the event added messages, EditObj.FromMessage is pointed at
                                ' the last one and command (5, 14) is returned with PopupValue 0.
                                ' Otherwise the popup closes with (6, 0).
                                If game.Data.RegimeObj(game.Data.Turn).MessCounter > a Then
                                    game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                    game.EditObj.PopupValue = 0

                                    HandleMouseClick.AddCommand(5, 14)
                                Else
                                    HandleMouseClick.AddCommand(6, 0)
                                    HandleMouseClick.SetFlag(True)
                                    Exit Function
                                End If

                                HandleMouseClick.SetFlag(True)
                                Exit Function

                            Case OptionsList5id
                                ' Only the selected option changes; ViewMessage then refreshes the
                                ' list in place and rebuilds the decide button with the new cost
                                ' and affordability.
                                a = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                                SubPartFlag(i) = True
                                If a > -1 Then
                                    detailnr = a
                                    ViewMessage()
                                End If
                                HandleMouseClick.SetFlag(True)
                                Exit Function

                            Case OptionsList6id
                                ' Switching reports follows the same reset as the arrow keys, so
                                ' the option list and text area are rebuilt for the newly chosen
                                ' message.
                                a = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                                SubPartFlag(i) = True
                                If a > -1 Then
                                    detailnr2 = a
                                    RemoveSubPart(TAid)
                                    TAid = 0
                                    RemoveSubPart(OptionsList5id)
                                    OptionsList5id = 0
                                    FromMessage = detailnr2
                                    detailnr = -1

                                    ViewMessage()
                                End If


                                HandleMouseClick.SetFlag(True)
                                Exit Function
                            ' Both close buttons stop the event sound before returning close
                            ' command (6, 0).
                            Case okid, ok2id
                                STopEventWave()
                                HandleMouseClick.AddCommand(6, 0)
                                HandleMouseClick.SetFlag(True)


                                Exit Function

                        End Select

                    End If
                End If
            Next i
            ' No handled subpart was under the cursor, so the click is reported as not consumed.
            HandleMouseClick.SetFlag(False)
            Exit Function
        End If
        HandleMouseClick.SetFlag(False)


    End Function

End Class
