' Builds two secretary report screens for the regime whose turn it is: a table of formation types
' it can field or has found, and a card layout of the models it can build, filtered by model type.
' Both methods first resolve their data libraries from fixed library entries through
' CheckStringlistID and GetStringListByID. They then scan library rows, keep those tied to the
' current regime, and emit text, buttons, pictures or table rows through the IO_ helpers between a
' Helper_TextIntro heading and a Helper_TextExtro footer. The formation screen fills a shared
' table string list that it clears first, so each call rebuilds the table from scratch. The model
' screen reads and writes the chosen model type as a key on a story event, so a filter picked by a
' button survives a redraw of the screen.
Partial Public Class EventRelatedClass


#Region "Story"
    ''' <summary>
    ''' Lists the current regime's formation types in one table, first those counted as operational
    ''' and then those only discovered, and makes each row clickable toward the event found at
    ''' SE_Present entry 562, with the type id attached.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_RegimeOobOverview(storyId As Integer, instance1id As Integer, instance2id As Integer)
        Dim ordernr As Integer
        Dim dbstring As String = "SE_Data"
        Dim eventid As Integer
        Dim oobid As Integer
        Dim agentid As Integer
        Dim sfmodeltypeid As Integer
        Dim regimeid As Integer
        Dim i As Integer
        Dim sfneststatestringlist As Integer
        Dim sfnestlibstringlist As Integer
        Dim tstringlist As Integer
        Dim sfcatlibstringlist As Integer
        Dim text As String
        Dim showscrapped As Integer
        showscrapped = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim sfmodellibid As Integer
        Dim sftypelist As Integer
        Dim sfweaponlib As Integer
        Dim sfhulllib As Integer
        Dim sfenginelib As Integer
        Dim sfoptionlib As Integer
        Dim sfprojectlibstringlist As Integer
        Dim sfoobtypelib As Integer
        Dim sfoobstatelib As Integer
        Dim sfoobcatlib As Integer
        Dim shipheight As Integer
        Dim shipheight2 As Integer
        Dim numberof As Integer
        Dim numberofmax As Integer
        Dim sfoobtypelistid As Integer
        Dim slist As StringListClass
        Dim oobtypeid, tint, counter, tint2, tint3 As Integer
        Dim tstring As String
        ' Game.Data.Turn indexes the regime whose turn it is, and the lookups below are matched
        ' against this regime's id.
        regimeid = game.Data.RegimeObj(game.Data.Turn).id

        sfoobtypelistid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 190, 0, 0))
        sfcatlibstringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 187, 0, 0))
        sfhulllib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 204, 0, 0))
        sfenginelib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 210, 0, 0))
        sftypelist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 255, 0, 0))
        sfneststatestringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 184, 0, 0))
        sfnestlibstringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 185, 0, 0))
        sfoptionlib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 189, 0, 0))
        sfweaponlib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 188, 0, 0))
        sfprojectlibstringlist = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dbstring, 257, 0, 0))
        sfmodellibid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dbstring, 291, 0, 0))
        sfoobtypelib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 236, 0, 0))
        sfoobstatelib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 238, 0, 0))
        sfoobcatlib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 237, 0, 0))
        eventid = CheckGetEventByLib("SE_Present", 562, 0, 0)

        Dim pos As Integer
        ' Helper_TextIntro returns the vertical position where body content starts; i then tracks
        ' the running y coordinate for everything added below.
        i = Helper_TextIntro("Formation Type overview", 0, -1, 0)

        text = "Sir," + vbCrLf + vbCrLf
        text += "Here is an overview of all the OOBs that we can currently field:"
        IO_AddText(text, 0, i, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        i += 115


        ' The table rows live in a shared string list from the SE_IO library, so clearing it
        ' before redefining the columns keeps rows from an earlier display from carrying over.
        tstringlist = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        slist = game.Data.StringListObj(tstringlist)
        slist.Clear()
        slist.AddCol(0, "counters".ToUpper)
        slist.AddCol(1, "name".ToUpper)
        slist.AddCol(2, "state".ToUpper)
        ' The first column holds the encoded counter string built for each row below, and the
        ' other two hold plain text.
        slist.ColValueType(0) = NewEnums.LibVarValueType.YesNo
        slist.ColValueType(1) = NewEnums.LibVarValueType.Text
        slist.ColValueType(2) = NewEnums.LibVarValueType.Text
        slist.ColWidth(0) = 200
        slist.ColWidth(1) = 400
        slist.ColWidth(2) = 200


        ' Table height follows the screen: a screen height of 1080 gives 380 pixels, or 600 when
        ' GuiDown is set, while 800 would give 100, which is raised to the 200 minimum.
        pos = game.ScreenHeight - 700
        If game.EditObj.GuiDown = True Then
            pos += 220
        End If
        If pos < 200 Then
            pos = 200
        End If

        counter = 0
        ' First pass: rows whose column 2 equals 3 are candidates, and they count as Operational
        ' only when the state lookup keyed on the type id, the regime id and the value 1 returns
        ' the current regime id.
        For ordernr = 0 To game.Data.StringListObj(sfoobtypelib).Length
            oobtypeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 0))
            tint3 = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 2))
            If tint3 = 3 Then
                tint = Val(game.Data.StringListObj(sfoobstatelib).GetData3(0, oobtypeid, 1, regimeid, 4, 1, 1))
                If tint = regimeid Then

                    oobid = oobtypeid
                    tstring = game.Data.StringListObj(sfoobtypelib).GetData(0, oobid, 1)
                    ' The counter string starts with "2" and gets one "#picture#overlay" pair for
                    ' each filled slot, for example "2#17#0#17#52" for two slots; if no slot is
                    ' filled it stays one character long and is emptied below, so the cell shows
                    ' no counters.
                    text = "2"
                    shipheight2 = Val(game.Data.StringListObj(sfoobtypelib).GetData(0, oobid, 2))
                    shipheight = Val(game.Data.StringListObj(sfoobtypelib).GetData(0, oobid, 4))

                    ' Columns 12 to 21 of the type row hold up to ten entry ids; an id of 0 or
                    ' less marks an empty slot and is skipped.
                    For numberof = 12 To 21
                        agentid = Val(game.Data.StringListObj(sfoobtypelib).GetData(0, oobid, numberof))
                        If agentid > 0 Then
                            tint = Val(game.Data.StringListObj(sfoobcatlib).GetData(0, agentid, 2))
                            tint3 = Val(game.Data.StringListObj(sfoobcatlib).GetData(0, agentid, 3))
                            tint2 = Val(game.Data.StringListObj(sfoobcatlib).GetData(0, agentid, 4))
                            sfmodeltypeid = 0
                            ' A positive column 2 in the entry's row swaps in the regime's own HQ
                            ' sprite and second sprite. Otherwise column 3 is mapped through
                            ' SmallPicNr, and column 4 values 2, 3 or 4 pick overlay picture 41,
                            ' 42 or 43, mapped the same way, with 0 meaning no overlay.
                            If tint > 0 Then
                                tint3 = game.Data.RegimeObj(game.Data.Turn).HQSpriteNr
                                sfmodeltypeid = game.Data.RegimeObj(game.Data.Turn).HQSpriteNr2
                            Else
                                tint3 = game.Data.SmallPicNr(tint3)
                                If tint2 = 2 Then
                                    sfmodeltypeid = 41
                                End If
                                If tint2 = 3 Then
                                    sfmodeltypeid = 42
                                End If
                                If tint2 = 4 Then
                                    sfmodeltypeid = 43
                                End If
                                If sfmodeltypeid > 0 Then
                                    sfmodeltypeid = game.Data.SmallPicNr(sfmodeltypeid)
                                End If
                            End If
                            text += "#" + tint3.ToString + "#" + sfmodeltypeid.ToString
                        End If
                    Next
                    If text.Length <= 1 Then
                        text = ""
                    End If

                    slist.AddRowWithData(text, tstring, "Operational")
                    ' After AddRowWithData, slist.Length is the index of the new row, so the
                    ' counter and name cells of that row get the same tooltip; the part after the
                    ' first "#" joins the event id, the key OOBTYPEID and the type id, so a click
                    ' can open the detail event for this type.
                    slist.TempDesc(slist.Length, 0) = "Click for detailed information on this Formation Type" + "#" + eventid.ToString + "#" + "OOBTYPEID" + "#" + oobtypeid.ToString
                    slist.TempDesc(slist.Length, 1) = "Click for detailed information on this Formation Type" + "#" + eventid.ToString + "#" + "OOBTYPEID" + "#" + oobtypeid.ToString
                    ' The counter only decides between the table and the "None yet" note at the
                    ' end.
                    counter += 1

                End If
            End If

        Next
        ' Second pass: rows whose column 3 equals their own column 0 are candidates for the
        ' "discovered" state.
        For ordernr = 0 To game.Data.StringListObj(sfoobtypelib).Length
            oobtypeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 0))
            tint3 = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 2))
            numberofmax = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 3))
            If numberofmax = oobtypeid Then

                ' The second lookup repeats the first pass's operational test, and requiring it to
                ' be below 1 keeps types that returned a positive id there out of this pass; the
                ' first lookup, keyed on the type id, the regime id and a 0 value, must return the
                ' regime id.
                tint = Val(game.Data.StringListObj(sfoobstatelib).GetData4(0, oobtypeid, 1, regimeid, 4, 0, 2, 1, 1))
                sfmodeltypeid = Val(game.Data.StringListObj(sfoobstatelib).GetData3(0, oobtypeid, 1, regimeid, 4, 1, 1))

                If tint = regimeid And sfmodeltypeid < 1 Then

                    oobid = oobtypeid
                    tstring = game.Data.StringListObj(sfoobtypelib).GetData(0, oobid, 1)
                    text = "2"
                    shipheight = Val(game.Data.StringListObj(sfoobtypelib).GetData(0, oobid, 2))
                    shipheight2 = Val(game.Data.StringListObj(sfoobtypelib).GetData(0, oobid, 4))

                    ' Builds the counter string exactly as the first pass does.
                    For numberof = 12 To 21
                        agentid = Val(game.Data.StringListObj(sfoobtypelib).GetData(0, oobid, numberof))
                        If agentid > 0 Then
                            tint = Val(game.Data.StringListObj(sfoobcatlib).GetData(0, agentid, 2))
                            tint3 = Val(game.Data.StringListObj(sfoobcatlib).GetData(0, agentid, 3))
                            tint2 = Val(game.Data.StringListObj(sfoobcatlib).GetData(0, agentid, 4))
                            sfmodeltypeid = 0
                            If tint > 0 Then
                                tint3 = game.Data.RegimeObj(game.Data.Turn).HQSpriteNr
                                sfmodeltypeid = game.Data.RegimeObj(game.Data.Turn).HQSpriteNr2
                            Else
                                tint3 = game.Data.SmallPicNr(tint3)
                                If tint2 = 2 Then
                                    sfmodeltypeid = 41
                                End If
                                If tint2 = 3 Then
                                    sfmodeltypeid = 42
                                End If
                                If tint2 = 4 Then
                                    sfmodeltypeid = 43
                                End If
                                If sfmodeltypeid > 0 Then
                                    sfmodeltypeid = game.Data.SmallPicNr(sfmodeltypeid)
                                End If
                            End If
                            text += "#" + tint3.ToString + "#" + sfmodeltypeid.ToString
                        End If
                    Next
                    If text.Length <= 1 Then
                        text = ""
                    End If


                    ' Discovered rows always follow all Operational rows, because the two passes
                    ' run in sequence over the same list.
                    slist.AddRowWithData(text, tstring, "discovered")
                    slist.TempDesc(slist.Length, 0) = "Click for detailed information on this Formation Type" + "#" + eventid.ToString + "#" + "OOBTYPEID" + "#" + oobtypeid.ToString
                    slist.TempDesc(slist.Length, 1) = "Click for detailed information on this Formation Type" + "#" + eventid.ToString + "#" + "OOBTYPEID" + "#" + oobtypeid.ToString
                    counter += 1
                End If
            End If
        Next
        ' With no rows the table is skipped and a short note is shown instead; otherwise i moves
        ' past the table's full height plus a margin.
        If counter = 0 Then
            IO_AddText("None yet", 0, i, 600, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            i += 15
        Else
            IO_AddTable(tstringlist, 0, i, 800, pos, 25)
            i += pos + 30
        End If
        i += 30

        i += 10

        ' The footer goes 40 pixels below the table or the note.
        text = Helper_TextExtro(0, -1)
        tint = IO_AddTextAndReturnHeight(text, 0, i, 800, IO_ColNr.Black, IO_FontNr.Regular)


    End Sub
    ''' <summary>
    ''' Shows the current regime's models as cards, two per row, with a row of buttons to filter by
    ''' model type, placeholders for types that can be designed but have no model yet, and extra
    ''' sprite grids when debugging.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_RegimeModelOverview(storyId As Integer, instance1id As Integer, instance2id As Integer)
        Dim ordernr As Integer
        Dim dbstring As String = "SE_Data"
        Dim eventid As Integer
        Dim stageid As Integer
        Dim detailstageid As Integer
        Dim agentid As Integer
        Dim sfmodeltypeid As Integer
        Dim regimeid As Integer
        Dim i As Integer
        Dim sfneststatestringlist As Integer
        Dim sfnestlibstringlist As Integer
        Dim sfcatlibstringlist As Integer
        Dim text As String
        Dim state As String
        Dim oobtlib As Integer
        oobtlib = CheckStringlistID("SE_IO", 158, 0, 0)
        ' The story event from SE_Present entry 165 holds the SELECTEDMODELTYPEID key, which
        ' remembers the chosen filter between redraws.
        Dim storyeventid As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim sfmodellibid As Integer
        Dim sftypelist As Integer
        Dim sfcatlibid As Integer
        Dim sfweaponlib As Integer
        Dim sfhulllib As Integer
        Dim sfenginelib As Integer
        Dim sfoptionlib As Integer
        Dim sfprojectlibstringlist As Integer
        Dim sfoobtypelib As Integer
        Dim sfoobtypelistid As Integer
        Dim tint, tint2, tint3, tint4 As Integer
        Dim db_oobtypeid As Integer
        Dim modeltypeid As Integer
        Dim modelregimeid As Integer
        Dim cattypeid As Integer
        Dim sftypenr As Integer
        Dim sfweaponid As Integer
        Dim tstring As String
        Dim sametile As Boolean
        Dim spr, spr2 As Bitmap
        Dim pos2 As Integer
        Dim sfweaponlibEXTRA As Integer
        regimeid = game.Data.RegimeObj(game.Data.Turn).id

        sfoobtypelistid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 190, 0, 0))
        sfcatlibstringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 187, 0, 0))
        sfhulllib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 204, 0, 0))
        sfenginelib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 210, 0, 0))
        sftypelist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 255, 0, 0))
        sfneststatestringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 184, 0, 0))
        sfnestlibstringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 185, 0, 0))
        sfoptionlib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 189, 0, 0))
        sfweaponlib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 188, 0, 0))
        sfprojectlibstringlist = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dbstring, 257, 0, 0))
        sfmodellibid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dbstring, 291, 0, 0))
        ' This screen reads the model library from entry 228 and its type catalog from entry 225,
        ' and takes quality levels from the extra list at entry 299.
        sfoobtypelib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 228, 0, 0))
        sfcatlibid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 225, 0, 0))
        sfweaponlibEXTRA = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dbstring, 299, 0, 0))
        ' Each card's More Info button opens this detail event.
        eventid = CheckGetEventByLib("SE_Present", 564, 0, 0)


        agentid = 1
        stageid = CheckGetEventByLib("SE_Present", 559, 0, 0)


        ' Switches the screen into inside-tab mode with an id list holding 1; the same value 1,
        ' kept in agentid, is passed as the target of the filter buttons below.
        game.EditObj.UdsInsideTabOpenMode = True
        game.EditObj.udsInsideTabOpenModeList = New SimpleList
        game.EditObj.udsInsideTabOpenModeList.Add(agentid, 1, 0, 0, 0, 0, 0, True, False)

        'Get the chosen model
        sfmodeltypeid = Val(CheckUDSKey("MODELTYPEID", "", 0, 0))
        Dim sfmodeltypeidSt As Integer = 0
        'Check only within this story!
        If CheckKeyExists(storyeventid, "SELECTEDMODELTYPEID", 0, 0) > 0 Then sfmodeltypeidSt = Val(CheckKey(storyeventid, "SELECTEDMODELTYPEID", 0, 0))

        ' The UDS key set by a filter button wins, and only when it is 0 does the stored story key
        ' fill in. Example: after type 4 was chosen, a redraw with no UDS key restores 4. The All
        ' button sets -1, which is not 0, so it overrides and is stored, and -1 is then never
        ' reused, since only stored values above 0 are.
        If sfmodeltypeidSt > 0 And sfmodeltypeid = 0 Then
            sfmodeltypeid = sfmodeltypeidSt
        End If
        ' The selection is stored before the 32-row check below, so the fallback of 1 set there is
        ' never written back.
        ExecKey(storyeventid, "SELECTEDMODELTYPEID", sfmodeltypeid.ToString, "", "")




        Dim pos As Integer
        ' From here pos is the running y coordinate and pos2 the running x coordinate for the
        ' button row and the cards.
        pos = Helper_TextIntro("Model overview", 0, -1, 0) + 30

        text = "Sir," + vbCrLf + vbCrLf
        text += "Here is an overview of all the models that we can construct or raise."
        IO_AddText(text, 0, pos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        pos2 = 0
        pos += 80
        i = pos

        Dim activemodels As New SimpleList
        Dim activemodelsWithOperational As New SimpleList
        Dim allModels As Integer = 0
        Dim showdebugger As Boolean = False
        If game.EventRelatedObj.Helper_IsDebug() = True Then showdebugger = True

        'Determine active models
        For ordernr = 0 To game.Data.StringListObj(sfoobtypelib).Length
            ' Collects model types that have a row for this regime, or for any regime in debug,
            ' where column 5 is positive or column 4 is 0. activemodelsWithOperational keeps only
            ' those with a positive column 5, and it later hides placeholders for types that
            ' already have models.
            modelregimeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 2))
            tint2 = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 4))
            tint3 = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 5))
            If (modelregimeid = regimeid Or showdebugger = True) And (tint3 > 0 Or tint2 = 0) Then

                modeltypeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 1))
                activemodels.AddWeight(modeltypeid, 1, 0, 0, 0, 0, 0, True, False, False)
                If tint3 > 0 Then
                    activemodelsWithOperational.AddWeight(modeltypeid, 1, 0, 0, 0, 0, 0, True, False, False)
                End If
                ' allModels counts matching rows, not distinct types, so the limit below applies
                ' to how many cards the All view could need.
                allModels += 1
            End If
        Next

        ' Up to 32 rows fit the All view. Above that no All button is offered, and an empty
        ' selection falls back to type 1.
        If allModels <= 32 Then
            If sfmodeltypeid < 1 Then
                ' While no type is selected, the All button is drawn inactive with no key;
                ' otherwise it sends MODELTYPEID -1.
                IO_AddButton("All", pos2, pos, 80, "", -1, 1, "Currently showing all Models.", -1, 3)
            Else
                IO_AddButton("All", pos2, pos, 80, "MODELTYPEID", -1, 0, "Show all Models.", agentid, 3)
            End If

            pos2 += 90
        Else
            'Too many for showing on a single screen, force them to choose one.
            If sfmodeltypeid < 1 Then sfmodeltypeid = 1

        End If

        For ordernr = 0 To activemodels.Counter
            text = game.Data.StringListObj(sfcatlibid).GetData(0, activemodels.Id(ordernr), 1)
            ' Button width grows with the label: 40 pixels plus 10 per character, so a
            ' seven-letter name gets 110 pixels.
            tint = 40 + text.Length * 10
            If activemodels.Id(ordernr) = sfmodeltypeid Then
                IO_AddButton(text, pos2, pos, tint, "", -1, 1, "The currently selected Model Type category", -1, 3)
            Else
                IO_AddButton(text, pos2, pos, tint, "MODELTYPEID", activemodels.Id(ordernr), 0, "Only show Models from Model Type: " + text + ".", agentid, 3)
            End If

            pos2 += tint + 10
            ' Wraps to a new row 30 pixels down once x passes 700, but not after the last button,
            ' so the last row is cleared only by the fixed 40 below.
            If pos2 > 700 And ordernr < activemodels.Counter Then
                pos2 = 0
                pos += 30
            End If
        Next
        pos += 40
        pos2 = 0

        Dim maxmodels As Integer
        ' A single selected type may show up to 99 cards, while the unfiltered view stops at 32,
        ' matching the All button limit.
        maxmodels = 99
        If sfmodeltypeid < 1 Then maxmodels = 32

        ' tint4 counts everything placed, model cards and placeholders alike, against maxmodels.
        tint4 = 0
        detailstageid = CheckGetEventByLib("SE_Present", 563, 0, 0)
        For ordernr = 0 To game.Data.StringListObj(sfoobtypelib).Length
            db_oobtypeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 0))
            modelregimeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 2))
            tint2 = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 4))
            tint3 = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 5))
            ' Card test: the row belongs to the regime, or debug is on, column 5 is positive and
            ' the cap is not reached. Column 5 then serves as the id for the picture, the sprite
            ' type and the quality lookup.
            If (modelregimeid = regimeid Or showdebugger = True) And tint3 > 0 And tint4 < maxmodels Then
                modeltypeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 1))
                If modeltypeid = sfmodeltypeid Or sfmodeltypeid < 1 Then
                    tint4 += 1
                    cattypeid = Val(game.Data.StringListObj(sfcatlibid).GetData(0, modeltypeid, 16))
                    text = game.Data.StringListObj(sfoobtypelib).Data(ordernr, 3)


                    ' The quality level comes from column 2 of the extra list row keyed on column
                    ' 5.
                    sfweaponid = Val(game.Data.StringListObj(sfweaponlibEXTRA).GetData(0, tint3, 2))

                    sftypenr = game.HandyFunctionsObj.GetSFTypeByID(tint3)
                    ' The bitmap is drawn only to measure its height and is disposed right away;
                    ' the card itself shows the picture by the reference 1000000 plus the id.
                    spr = game.CustomBitmapObj.DrawSFTypeGraphic(sftypenr, False, 1, game.Data.Turn, -1, 0)
                    ' Card background of 400 by 100 pixels, with a darker strip at its lower left.
                    IO_AddTemporaryPic(pos2, pos, 400, 100, "shadow/random/whiteblock4.png", Color.FromArgb(150, 255, 255, 255), 0)
                    IO_AddTemporaryPic(pos2 + 10, pos + 50, 110, 30, "shadow/random/whiteblock.png", Color.FromArgb(50, 0, 0, 0), 0)
                    If IsNothing(spr) = False Then
                        ' Centers the picture vertically in the 100-pixel card: a 60-pixel sprite
                        ' gives (100 - 60) / 2 = 20.
                        tint = CInt((100 - spr.Height) / 2)
                        IO_AddEventPicOX(pos2, pos + tint, 140, 90, 1000000 + tint3, 0, 1, game.Data.Turn)
                        spr.Dispose()
                        spr = Nothing
                    End If

                    text = game.Data.StringListObj(sfoobtypelib).Data(ordernr, 3)
                    sfweaponid = Val(game.Data.StringListObj(sfweaponlibEXTRA).GetData(0, tint3, 2))

                    ' More Info passes this row's column 0 as MODELID to the detail event from
                    ' entry 564.
                    IO_AddButton("More Info", pos2 + 120, pos + 55, 120, "MODELID", db_oobtypeid, 0, "Get detailed info on this specific model", eventid, 3)

                    IO_AddText(text, pos2 + 120, pos + 10, 340, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)

                    ' Levels 1 to 5 map to named labels, and 0 or below maps to None; a level
                    ' above 5 leaves state empty, and then the type and quality line is left out.
                    state = ""
                    If sfweaponid <= 0 Then state = "None"
                    If sfweaponid = 1 Then state = "Obsolete"
                    If sfweaponid = 2 Then state = "Low"
                    If sfweaponid = 3 Then state = "Regular"
                    If sfweaponid = 4 Then state = "High"
                    If sfweaponid = 5 Then state = "Elite"

                    Dim modelTypeName As String = game.Data.StringListObj(sfcatlibid).GetData(0, modeltypeid, 1)
                    If state.Length > 0 Then
                        IO_AddText("Type: " + modelTypeName + ", Quality: " + state, pos2 + 120, pos + 35, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    End If
                    ' Cards are 420 pixels apart, so x goes from 0 to 420, and the next value of
                    ' 840 passes 700 and wraps to a new row 110 pixels down: two cards per row.
                    pos2 += 420
                    If pos2 > 700 Then
                        pos2 = 0
                        pos += 110
                    End If
                End If
            Else
                'Not available yet
                If modelregimeid = regimeid And tint2 = 0 And tint4 < maxmodels Then
                    ' This placeholder branch runs only when the card test failed. Unlike that
                    ' test it needs an exact regime match even in debug, and column 4 must be 0.
                    modeltypeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 1))
                    sametile = True
                    If activemodelsWithOperational.FindWeight(modeltypeid, -1, -1, -1, -1, -1) > 0 Then sametile = False 'We already have the actual models added, don't show them here again

                    'Only show these, the others have been covered
                    If sametile = True AndAlso (modeltypeid = sfmodeltypeid Or sfmodeltypeid < 1) Then
                        ' Each placeholder counts toward the cap just like a model card.
                        tint4 += 1
                        cattypeid = Val(game.Data.StringListObj(sfcatlibid).GetData(0, modeltypeid, 16))
                        text = game.Data.StringListObj(sfcatlibid).GetData(0, modeltypeid, 1)
                        ' The tooltip joins column 17 of the type's catalog row with a fixed note
                        ' about designing a model.
                        tstring = game.Data.StringListObj(sfcatlibid).GetData(0, modeltypeid, 17) + vbCrLf + vbCrLf + "You have the prerequisites to design a Model, but have not yet done so."
                        IO_AddTemporaryPic(pos2, pos, 400, 100, "shadow/random/whiteblock4.png", Color.FromArgb(150, 255, 255, 255), 0, tstring, -1, "", 0)

                        IO_AddTextCenter("No Models designed yet", pos2 + 75, pos + 45, 200, IO_ColNr.Black, IO_FontNr.Regular)
                        IO_AddTextCenter(text, pos2 + 75, pos + 28, 200, IO_ColNr.Black, IO_FontNr.RegularBold)
                        pos2 += 420
                        If pos2 > 700 Then
                            pos2 = 0
                            pos += 110
                        End If
                    End If
                End If
            End If

        Next

        ' If the last row holds one card, x sits at 420 and y has not advanced, so y moves down
        ' 100 to clear it; after a wrap x is already 0 and y has already moved.
        If pos2 > 400 Then
            pos2 = 0
            pos += 100
        End If

        text = Helper_TextExtro(0, -1)
        tint = IO_AddTextAndReturnHeight(text, 0, pos, 800, IO_ColNr.Black, IO_FontNr.Regular)

        ' Debug only: two grids of the regime's model sprites placed after the footer, starting a
        ' fixed 100 pixels below its top and using exact regime matches regardless of
        ' showdebugger.
        If Helper_IsDebug() = True Then
            pos2 = 40
            pos += 100
            For ordernr = 0 To game.Data.StringListObj(sfoobtypelib).Length
                db_oobtypeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 0))
                modelregimeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 2))
                tint3 = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 5))
                If modelregimeid = regimeid And tint3 > 0 Then
                    modeltypeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 1))
                    cattypeid = Val(game.Data.StringListObj(sfcatlibid).GetData(0, modeltypeid, 16))
                    text = game.Data.StringListObj(sfoobtypelib).Data(ordernr, 3)


                    sfweaponid = Val(game.Data.StringListObj(sfweaponlibEXTRA).GetData(0, tint3, 2))

                    sftypenr = game.HandyFunctionsObj.GetSFTypeByID(tint3)
                    spr = game.CustomBitmapObj.DrawSFTypeGraphic(sftypenr, False, 1, game.Data.Turn, -1, 0)
                    IO_AddTemporaryPic(pos2, pos, 140, 100, "shadow/random/whiteblock3.png", Color.FromArgb(100, 255, 255, 255), 0)
                    IO_AddTemporaryPic(pos2, pos + 37, 140, 63, "shadow/random/whiteblock3.png", Color.FromArgb(100, 0, 0, 0), 0)
                    IO_AddTemporaryPic(pos2, pos + 37, 140, 29, "shadow/random/whiteblock3.png", Color.FromArgb(100, 255, 255, 255), 0)
                    If IsNothing(spr) = False Then
                        tint = CInt((100 - spr.Height) / 2)
                        IO_AddEventPicOX(pos2, pos + tint, 140, 100, 1000000 + tint3, 0, 1, game.Data.Turn)
                        spr.Dispose()
                        spr = Nothing
                    End If

                    ' First-grid tiles are 140 wide at a 150 step from x 40, so a tile at 640
                    ' moves x to 790 and wraps: five tiles per row.
                    pos2 += 150
                    If pos2 > 700 Then
                        pos2 = 40
                        pos += 110
                    End If
                End If
            Next

            pos2 = 40
            pos += 120
            For ordernr = 0 To game.Data.StringListObj(sfoobtypelib).Length
                db_oobtypeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 0))
                modelregimeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 2))
                tint3 = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 5))
                If modelregimeid = regimeid And tint3 > 0 Then
                    modeltypeid = Val(game.Data.StringListObj(sfoobtypelib).Data(ordernr, 1))
                    cattypeid = Val(game.Data.StringListObj(sfcatlibid).GetData(0, modeltypeid, 16))
                    text = game.Data.StringListObj(sfoobtypelib).Data(ordernr, 3)


                    sfweaponid = Val(game.Data.StringListObj(sfweaponlibEXTRA).GetData(0, tint3, 2))

                    sftypenr = game.HandyFunctionsObj.GetSFTypeByID(tint3)
                    spr2 = game.CustomBitmapObj.DrawSFTypeGraphic(sftypenr, False, 1, game.Data.Turn, -1, 0)
                    IO_AddTemporaryPic(pos2, pos, 76, 76, "shadow/random/whiteblock3.png", Color.FromArgb(100, 255, 255, 255), 0)
                    IO_AddTemporaryPic(pos2, pos + 56, 76, 20, "shadow/random/whiteblock3.png", Color.FromArgb(100, 0, 0, 0), 0)


                    ' Second-grid tiles are 76 pixels at an 80 step from x 40, so the tile at 680
                    ' is the ninth and last in a row; this grid does not use the drawn bitmap's
                    ' height and only disposes of it.
                    IO_AddEventPicOX(pos2, pos, 76, 76, 1000000 + tint3, 0, 1, game.Data.Turn)
                    If IsNothing(spr2) = False Then
                        spr2.Dispose()
                        spr2 = Nothing
                    End If

                    pos2 += 80
                    If pos2 > 700 Then
                        pos2 = 40
                        pos += 80
                    End If
                End If
            Next

        End If

    End Sub


#End Region

End Class
