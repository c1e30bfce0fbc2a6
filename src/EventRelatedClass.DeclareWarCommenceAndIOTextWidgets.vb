' Builds the content of scripted event popups and carries out the declare-war choice. The
' declare-war handler reads the player's choice and three temporary values from UDS keys. It
' declares war and adjusts stored relation values of the involved characters. It then shows the
' result through the vidcom helpers and queues a hidden CLOSEPOPUP element. Every IO_ helper
' resolves the same SE_IO string-list entry: the hidden, line and text helpers build
' bracket-tagged element markup into its FINALTEXT key, while the flag, slider, picture, sound and
' table helpers write parameter keys on that entry and then call the matching SE_IO library
' function, so those keys must be written before each call and are shared between calls.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs when the declare-war popup is processed; the feedback parameter is not read here. The
    ''' UDS key CHOICE decides whether anything happens: a value of zero or less (including a
    ''' missing or non-numeric key, which Val turns into 0) skips straight to closing the popup.
    ''' </summary>
    Public Sub Hardcoded_Gui_DeclareWar_Commence(ByVal feedback As Integer)

        Dim varName As String
        Dim triggerId As Integer

        varName = "SE_Data"


        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim presId As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        ' The target regime comes from the REGIME key of the SE_Present entry, read through Val,
        ' so a non-numeric entry gives regime 0.
        Dim targetId As Integer = CInt(Val(CheckKey(presId, "REGIME", 1, 0)))
        triggerId = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))
        Dim ownerId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        ' TEMP1 to TEMP3 are the weights fed into the relation impact below; each one only counts
        ' when it is above zero.
        Dim con As Integer = CInt(Val(CheckUDSKey("TEMP1", "", 0, 0)))
        Dim heart As Integer = CInt(Val(CheckUDSKey("TEMP2", "", 0, 0)))
        Dim mind As Integer = CInt(Val(CheckUDSKey("TEMP3", "", 0, 0)))
        ' The slot resolved here is the string list holding character rows, read below by
        ' character slot: column 2 is the name, 3 and 4 form the raw name, and 20 holds the
        ' relation value.
        Dim VariableSlot_PlacementSeasonTime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varName, 196, 0, 0))
        Dim VariableSlot_PlacementWeatherToday As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varName, 204, 0, 0))
        Dim VariableSlot_ElementDescriptionsText As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varName, 210, 0, 0))

        ' The popup markup is cleared before building, so nothing from an earlier screen stays in
        ' FINALTEXT.
        IO_AddClear()

        SetUDSKey("BACKUPSKIP", 1)
        game.EditObj.se1_map_data3cache_set = False

        ' Only a positive choice applies the war; the hidden CLOSEPOPUP element and the
        ' input-counter reset at the end run in both cases.
        If triggerId > 0 Then

            localTempText = ""
            '------------------------------------------------------------------------------
            '         CHOICE - FINAL
            '------------------------------------------------------------------------------
            game.EventRelatedObj.Helper_DeclareWar(game.Data.Turn, targetId, True, False)
            ' An AI-controlled target has its Sleep flag cleared right after the declaration.
            If game.Data.RegimeObj(targetId).AI = True Then
                game.Data.RegimeObj(targetId).Sleep = False

            End If
            Dim j As Integer


            Dim feedbackText As String
            ' The markup is cleared a second time so the vidcom output below starts from an empty
            ' FINALTEXT.
            IO_AddClear()
            ' Looks up a character of the current regime; the returned value is used as the row
            ' (slot) into the character string list for the speaking character.
            Dim nn As Integer = Helper_GetCharacterId(ownerId, 8, 0, 0, -1)
            Dim targetSlot As Integer

            targetSlot = nn
            Dim targetName As String = game.Data.StringListObj(VariableSlot_PlacementSeasonTime).GetData(0, targetSlot, 2)
            Dim targetFunction = game.Data.StringListObj(VariableSlot_PlacementSeasonTime).GetData(0, targetSlot, 3)
            Dim targetTitle = game.Data.StringListObj(VariableSlot_PlacementSeasonTime).GetData(0, targetSlot, 4)
            Dim targetFunctionTitle As String = Helper_GetCharacterJobTitle(targetSlot, False, False)
            Dim targetRawName As String = targetFunction & " " & targetTitle
            ' Collects the characters involved in a national decision; their relation values are
            ' the ones adjusted below.
            Dim targets As SimpleList = Helper_GetInvolvedChars(DecisionType.National, -1, False)
            Dim impactList As New SimpleStringList

            ' Builds the impact list from the temp values; for example con=3, heart=2 and mind=1
            ' give fist +6, heart -20 and mind -10.
            If con > 0 Then impactList.Add("fist", con * 2, 0, 0, 0, 0, 0, True, False)
            If heart > 0 Then impactList.Add("heart", -heart * 10, 0, 0, 0, 0, 0, True, False)
            If mind > 0 Then impactList.Add("mind", -mind * 10, 0, 0, 0, 0, 0, True, False)
            ' Turns the involved characters and the impact list into one entry per character: Id
            ' is the character slot and Weight is the percentage change to apply.
            Dim impact As SimpleList = Helper_GetRawRelationalChangeOfDecision(targets, impactList, "")
            Dim relationTogetherFeedbackText As Boolean = False
            Dim relationFeedback As String = ""
            For j = 0 To impact.Counter
                ' Characters with a zero weight are left untouched and produce no feedback.
                If impact.Weight(j) <> 0 Then
                    Dim subTargetSlot As Integer = impact.Id(j)
                    Dim subTargetName As String = game.Data.StringListObj(VariableSlot_PlacementSeasonTime).GetData(0, subTargetSlot, 2)
                    Dim subTargetFunction As String = game.Data.StringListObj(VariableSlot_PlacementSeasonTime).GetData(0, subTargetSlot, 3)
                    Dim subTargetTitle = game.Data.StringListObj(VariableSlot_PlacementSeasonTime).GetData(0, subTargetSlot, 4)
                    Dim subTargetListId = targets.FindNr(subTargetSlot, -1, -1, -1, -1, -1)
                    Dim subTargetFunctionTitle As String = Helper_GetCharacterJobTitle(subTargetSlot, False, False)
                    ' Reads the current relation value from column 20; a non-numeric cell counts
                    ' as 0.
                    Dim realImpact As Integer = CInt(Val(game.Data.StringListObj(VariableSlot_PlacementSeasonTime).GetData(0, subTargetSlot, 20)))
                    Dim oldImpact As Integer = realImpact
                    ' Positive weights raise the value through Helper_GetInversePercentage, capped
                    ' at 100. Negative weights scale it down by that percentage instead.
                    If impact.Weight(j) > 0 Then
                        realImpact += Helper_GetInversePercentage(realImpact, impact.Weight(j), 100)
                        If realImpact > 100 Then realImpact = 100
                    Else
                        ' For example, a relation of 60 with weight -20 becomes Floor(60 * 80 /
                        ' 100) = 48; a weight below -100 would go negative and is clamped to 0.
                        realImpact = CInt(Math.Floor(realImpact * (100 + impact.Weight(j)) / 100))
                        If realImpact < 0 Then realImpact = 0
                    End If
                    If realImpact > 100 Then realImpact = 100
                    ' The difference between the new and old value decides both the write-back and
                    ' the feedback line, so unchanged characters cause no store write.
                    Dim realDiff As Integer = realImpact - oldImpact
                    If realDiff <> 0 Then
                        ' The new value is written back into column 20 of the character row, so
                        ' later reads see the adjusted relation.
                        game.Data.StringListObj(VariableSlot_PlacementSeasonTime).SetData(0, subTargetSlot, 20, realImpact, False)
                        ' Feedback lines are only collected when relationTogetherFeedbackText is
                        ' True, for example "+5." for a rise of 5.
                        If realDiff <> 0 And relationTogetherFeedbackText = True Then
                            relationFeedback += subTargetFunction & " " & subTargetTitle & " (" & subTargetFunctionTitle & ") relation will change with "
                            If realDiff > 0 Then relationFeedback += "+"
                            relationFeedback += realDiff.ToString & "." & vbCrLf
                        End If
                    End If
                End If
            Next


            ' The base message names the target regime; any text in localTempText and any
            ' collected relation lines are appended after it on new lines.
            feedbackText = "You are now at a state of war with " & game.Data.RegimeObj(targetId).Name & "."

            ' The vidcom calls run in order: sound and setup for the speaking character, then the
            ' text, then the buttons, so the text and buttons go into a prepared vidcom frame.
            Helper_PlayWav_Acknowledged(targetSlot, False)

            Helper_Vidcom_Setup(targetSlot, False)
            If localTempText.Length > 0 Then feedbackText &= vbCrLf & localTempText
            If relationFeedback.Length > 0 Then feedbackText += vbCrLf & relationFeedback
            Helper_Vidcom_Text(feedbackText, False)


            helper_vidcom_buttons(Nothing, False)
        End If

        ' The hidden CLOSEPOPUP element is added whether or not war was declared, and setting
        ' UDSinputCounter to -1 clears the input counter state.
        IO_AddHidden("CLOSEPOPUP", 1)
        game.EditObj.UDSinputCounter = -1
    End Sub
    ''' <summary>
    ''' Adds an invisible key/value element to FINALTEXT using the integer value's string form.
    ''' </summary>
    Public Sub IO_AddHidden(ByVal key As String, ByVal tvalue As Integer)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim addToIt As String = CheckKey(triggerStringId, "FINALTEXT", 0, 0)
        ' The new element is put in front of the existing FINALTEXT contents, so hidden elements
        ' come before anything added earlier. This differs from the line and text helpers, which
        ' use ExecKeyAdd.
        addToIt = "[element][type]hidden[/type][key]" & key & "[/key][value]" & tvalue.ToString & "[/value][/element]" & addToIt
        ExecKey(triggerStringId, "FINALTEXT", addToIt, "", "")
    End Sub
    ''' <summary>
    ''' String overload of IO_AddHidden; the value is inserted as given, so brackets inside it
    ''' become part of the markup.
    ''' </summary>
    Public Sub IO_AddHidden(ByVal key As String, ByVal tvalue As String)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim addToIt As String = CheckKey(triggerStringId, "FINALTEXT", 0, 0)
        addToIt = "[element][type]hidden[/type][key]" & key & "[/key][value]" & tvalue & "[/value][/element]" & addToIt
        ExecKey(triggerStringId, "FINALTEXT", addToIt, "", "")
    End Sub

    ''' <summary>
    ''' Like IO_AddHidden, but the element also carries a text part, and it is likewise put in front
    ''' of the existing FINALTEXT.
    ''' </summary>
    Public Sub IO_AddButtonHidden(ByVal key As String, ByVal tvalue As Integer, ByVal texty As String)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim addToIt As String = CheckKey(triggerStringId, "FINALTEXT", 0, 0)
        addToIt = "[element][type]hidden[/type][key]" & key & "[/key][value]" & tvalue.ToString & "[/value][text]" & texty & "[/text][/element]" & addToIt
        ExecKey(triggerStringId, "FINALTEXT", addToIt, "", "")
    End Sub
    ''' <summary>
    ''' Adds a line element with an RGBA color, a box given by x, y, w and h, and a line height; the
    ''' markup goes to FINALTEXT through ExecKeyAdd.
    ''' </summary>
    Public Sub IO_AddLine(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal a As Integer, ByVal lineheight As Integer)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim addToIt As String = ""
        ' The color is written as "r,g,b,a"; for example 255,0,0,255 gives
        ' [color]255,0,0,255[/color].
        addToIt &= "[element][type]line[/type][color]" & r.ToString & "," & g.ToString & "," & b.ToString & "," & a.ToString & "[/color]"
        addToIt &= "[x]" & x.ToString & "[/x][y]" & y.ToString & "[/y][w]" & w.ToString & "[/w][h]" & h.ToString & "[/h][lineheight]" & lineheight.ToString & "[/lineheight][/element]"
        ExecKeyAdd(triggerStringId, "FINALTEXT", addToIt, "", "")
    End Sub
    ''' <summary>
    ''' Builds one text element and, unless dontAddText is set, adds it to FINALTEXT. The return
    ''' value is 0 unless a width or height is asked for. If both returnWidth and returnHeight are
    ''' set, the height is returned because it is assigned last.
    ''' </summary>
    Public Function IO_AddText(ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal colNr As IO_ColNr, ByVal fontNr As IO_FontNr, Optional ByVal center As Boolean = False, Optional ByVal returnHeight As Boolean = False, Optional ByVal returnWidth As Boolean = False, Optional ByVal dontAddText As Boolean = False) As Integer
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim addToIt As String = ""
        ' Each color value opens the element with its own fixed RGBA color. A value that matches
        ' none of these branches leaves out the opening element and type tags.
        If colNr = IO_ColNr.Black Then
            addToIt &= "[element][type]text[/type][color]0,0,0,255[/color]"
        ElseIf colNr = IO_ColNr.White Then
            addToIt &= "[element][type]text[/type][color]255,255,255,255[/color]"
        ElseIf colNr = IO_ColNr.Green Then
            addToIt &= "[element][type]text[/type][color]0,255,0,255[/color]"
        ElseIf colNr = IO_ColNr.Red Then
            addToIt &= "[element][type]text[/type][color]255,0,0,255[/color]"
        ElseIf colNr = IO_ColNr.GreenDarker Then
            addToIt &= "[element][type]text[/type][color]0,125,0,255[/color]"
        ElseIf colNr = IO_ColNr.GreenDark Then
            addToIt &= "[element][type]text[/type][color]0,75,0,255[/color]"
        ElseIf colNr = IO_ColNr.YellowDark Then
            addToIt &= "[element][type]text[/type][color]75,75,0,255[/color]"
        ElseIf colNr = IO_ColNr.BlueDark Then
            addToIt &= "[element][type]text[/type][color]0,0,75,255[/color]"
        ElseIf colNr = IO_ColNr.BlueCompu Then
            addToIt &= "[element][type]text[/type][color]0,255,255,255[/color]"
        ElseIf colNr = IO_ColNr.RedDark Then
            addToIt &= "[element][type]text[/type][color]75,0,0,255[/color]"
        ElseIf colNr = IO_ColNr.Yellow Then
            addToIt &= "[element][type]text[/type][color]255,255,0,255[/color]"
        ElseIf colNr = IO_ColNr.Gray Then
            addToIt &= "[element][type]text[/type][color]138,138,138,255[/color]"
        ElseIf colNr = IO_ColNr.GrayDark Then
            addToIt &= "[element][type]text[/type][color]76,76,76,255[/color]"
        End If

        ' Each font value adds a font file, size, style and line height. Several fonts also move y
        ' up a few pixels, for example Regular at y=100 is written as [y]99[/y] and SmallHeader at
        ' y=100 as [y]72[/y].
        If fontNr = IO_FontNr.Regular Then
            y -= 1
            addToIt &= "[fontname]LMmono-Regular.ttf[/fontname][fontsize]15[/fontsize][fontstyle]0[/fontstyle][lineheight]20[/lineheight]"
        ElseIf fontNr = IO_FontNr.Header Then
            addToIt &= "[fontname]LMmonoCaps-Regular.ttf[/fontname][fontsize]44[/fontsize][fontstyle]0[/fontstyle][lineheight]65[/lineheight]"
        ElseIf fontNr = IO_FontNr.SuperHeader Then
            addToIt &= "[fontname]LMmonoCaps-Regular.ttf[/fontname][fontsize]60[/fontsize][fontstyle]0[/fontstyle][lineheight]100[/lineheight]"
        ElseIf fontNr = IO_FontNr.RegularBigger Then
            y -= 1
            addToIt &= "[fontname]LMmono-Regular.ttf[/fontname][fontsize]18[/fontsize][fontstyle]0[/fontstyle][lineheight]24[/lineheight]"
        ElseIf fontNr = IO_FontNr.Small Then
            y -= 2
            addToIt &= "[fontname]LMmono-Regular.ttf[/fontname][fontsize]13[/fontsize][fontstyle]0[/fontstyle][lineheight]17[/lineheight]"

        ElseIf fontNr = IO_FontNr.VerySmall Then
            addToIt &= "[fontname]bnt.ttf[/fontname][fontsize]15[/fontsize][fontstyle]0[/fontstyle][lineheight]18[/lineheight]"
        ElseIf fontNr = IO_FontNr.Digital Then
            addToIt &= "[fontname]arialnb.ttf[/fontname][fontsize]15[/fontsize][fontstyle]1[/fontstyle][lineheight]18[/lineheight]"
        ElseIf fontNr = IO_FontNr.RegularBold Then
            y -= 1
            addToIt &= "[fontname]LMmonoLight-Bold.ttf[/fontname][fontsize]15[/fontsize][fontstyle]1[/fontstyle][lineheight]20[/lineheight]"


        ElseIf fontNr = IO_FontNr.RegularBiggerBold Then
            y -= 1
            addToIt &= "[fontname]LMmonoLight-Bold.ttf[/fontname][fontsize]18[/fontsize][fontstyle]1[/fontstyle][lineheight]24[/lineheight]"

        ElseIf fontNr = IO_FontNr.SmallHeader Then
            y -= 28
            addToIt &= "[fontname]LMmonoCaps-Regular.ttf[/fontname][fontsize]28[/fontsize][fontstyle]0[/fontstyle][lineheight]40[/lineheight]"
        ElseIf fontNr = IO_FontNr.SmallerHeader Then
            y -= 2
            addToIt &= "[fontname]LMmonoCaps-Regular.ttf[/fontname][fontsize]20[/fontsize][fontstyle]0[/fontstyle][lineheight]26[/lineheight]"
        End If

        ' Header and SuperHeader text is upper-cased before it goes into the markup and before it
        ' is measured.
        If fontNr = IO_FontNr.Header Or fontNr = IO_FontNr.SuperHeader Then text = UCase(text)

        ' The adjusted y, the center flag as 1 or 0, and the wrap width w follow the font tags,
        ' and the element is closed after the text.
        addToIt &= "[x]" & x.ToString & "[/x][y]" & y.ToString & "[/y]"
        If center = True Then
            addToIt &= "[center]1[/center]"
        Else
            addToIt &= "[center]0[/center]"
        End If
        addToIt &= "[w]" & w.ToString & "[/w][text]" & text & "[/text][/element]"

        Dim retWidth As Integer = 0
        ' The width branch picks the same font file, size and style as the markup above, so the
        ' measured width matches what is drawn.
        If returnWidth = True Then
            Dim font As String
            Dim fontSize As Integer
            Dim fontStyle As Integer

            If fontNr = IO_FontNr.Regular Then
                font = "LMmono-Regular.ttf"
                fontSize = 15
                fontStyle = 0

            ElseIf fontNr = IO_FontNr.Header Then
                font = "LMmonoCaps-Regular.ttf"
                fontSize = 44
                fontStyle = 0


            ElseIf fontNr = IO_FontNr.SuperHeader Then
                font = "LMmonoCaps-Regular.ttf"
                fontSize = 60
                fontStyle = 0

            ElseIf fontNr = IO_FontNr.RegularBigger Then
                font = "LMmono-Regular.ttf"
                fontSize = 18
                fontStyle = 0

            ElseIf fontNr = IO_FontNr.Small Then
                font = "LMmono-Regular.ttf"
                fontSize = 13
                fontStyle = 0

            ElseIf fontNr = IO_FontNr.VerySmall Then
                font = "bnt.ttf"
                fontSize = 15
                fontStyle = 0

            ElseIf fontNr = IO_FontNr.Digital Then
                font = "arialnb.ttf"
                fontSize = 15
                fontStyle = 1

            ElseIf fontNr = IO_FontNr.RegularBold Then
                font = "LMmonoLight-Bold.ttf"
                fontSize = 15
                fontStyle = 1


            ElseIf fontNr = IO_FontNr.RegularBiggerBold Then
                font = "LMmonoLight-Bold.ttf"
                fontSize = 18
                fontStyle = 1

            ElseIf fontNr = IO_FontNr.SmallHeader Then
                font = "LMmonoCaps-Regular.ttf"
                fontSize = 28
                fontStyle = 0
            ElseIf fontNr = IO_FontNr.SmallerHeader Then
                font = "LMmonoCaps-Regular.ttf"
                fontSize = 20
                fontStyle = 0
            End If

            ' Gets the id of a dynamic font for this file, size and style; a value below 0 means
            ' no font was available.
            Dim fontId As Integer = game.AddDynFont(font, fontSize, fontStyle, False)
            ' Direct measuring is only used when a font id exists and the markup contains no "{".
            ' Otherwise the width is worked out from the whole element markup by CheckTextWidth.
            If fontId > -1 And InStr(addToIt, "{") < 1 Then
                ' The Graphics object used for measuring is created once, from a bitmap, and kept
                ' in eventG for later calls.
                If IsNothing(eventG) = True Then
                    eventG = Drawing.Graphics.FromImage(BitmapStore.GetBitmap(game.WHITEHEX, 0))
                End If

                Dim size As SizeF = eventG.MeasureString(text, game.DynFont(fontId))
                Dim str As Integer = CInt(size.Width)
                ' The measured width is capped at w; for example text measuring 250 pixels in a w
                ' of 200 returns 200.
                If str > w Then str = w
                retWidth = str
            Else
                retWidth = CheckTextWidth(addToIt, "", 0, 0)

            End If
        End If
        ' The height is always worked out from the full element markup through CheckTextHeight and
        ' overwrites any width result.
        If returnHeight = True Then
            retWidth = CheckTextHeight(addToIt, "", 0, 0)

        End If
        ' With dontAddText set, the method only measures and FINALTEXT is left unchanged.
        If dontAddText = False Then ExecKeyAdd(triggerStringId, "FINALTEXT", addToIt, "", "")
        Return retWidth
    End Function
    ''' <summary>
    ''' Adds centered text without measuring it.
    ''' </summary>
    Public Sub IO_AddTextCenter(ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal colNr As IO_ColNr, ByVal fontNr As IO_FontNr)
        IO_AddText(text, x, y, w, colNr, fontNr, True)
    End Sub
    ''' <summary>
    ''' Adds the text, left-aligned, and returns its height from the element markup.
    ''' </summary>
    Public Function IO_AddTextAndReturnHeight(ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal colNr As IO_ColNr, ByVal fontNr As IO_FontNr) As Integer
        Return IO_AddText(text, x, y, w, colNr, fontNr, False, True)
    End Function
    ''' <summary>
    ''' Adds the text, left-aligned, and returns its width, capped at w.
    ''' </summary>
    Public Function IO_AddTextAndReturnWidth(ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal colNr As IO_ColNr, ByVal fontNr As IO_FontNr) As Integer
        Return IO_AddText(text, x, y, w, colNr, fontNr, False, False, True)
    End Function

    ''' <summary>
    ''' Flags, sliders, pictures, sounds and tables are not built as markup here. Their parameters
    ''' are written as keys on the shared SE_IO entry, and the named library function then runs.
    ''' </summary>
    Public Sub IO_AddFlag(ByVal x As Integer, ByVal y As Integer, ByVal mouseOver As String, ByVal key As String, ByVal value As Integer, ByVal grayed As Integer, ByVal flagged As Integer, ByVal groupy As Integer, Optional ByVal eventy As Integer = 0)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(triggerStringId, "GRAYED", grayed.ToString, "", "")
        ExecKey(triggerStringId, "X", x.ToString, "", "")
        ExecKey(triggerStringId, "Y", y.ToString, "", "")
        ExecKey(triggerStringId, "FLAGGED", flagged.ToString, "", "")
        ExecKey(triggerStringId, "KEY", key, "", "")
        ExecKey(triggerStringId, "VALUE", value.ToString, "", "")
        ExecKey(triggerStringId, "MOUSEOVER", mouseOver, "", "")
        ExecKey(triggerStringId, "GROUP", groupy.ToString, "", "")
        ExecKey(triggerStringId, "EVENT", eventy.ToString, "", "")
        ' This call comes after all key writes, so AddFlag runs with the values written just
        ' above.
        ExecCallFunctionByLibrary("SE_IO", "AddFlag", 0, 0, "")

    End Sub

    ''' <summary>
    ''' The overload without group values writes GROUP and SUBTYPE as 0, so values left by an
    ''' earlier grouped slider are replaced. Color and font go in as the numbers of their enum
    ''' values.
    ''' </summary>
    Public Sub IO_AddSlider(ByVal text As String, ByVal key As String, ByVal value As Integer, ByVal minValue As Integer, ByVal maxValue As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal colNr As IO_ColNr, ByVal fontNr As IO_FontNr, Optional ByVal eventy As Integer = 0)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(triggerStringId, "TEXT", text, "", "")
        ExecKey(triggerStringId, "X", x.ToString, "", "")
        ExecKey(triggerStringId, "Y", y.ToString, "", "")
        ExecKey(triggerStringId, "W", w.ToString, "", "")
        ExecKey(triggerStringId, "KEY", key, "", "")
        ExecKey(triggerStringId, "VALUE", value.ToString, "", "")
        ExecKey(triggerStringId, "MINVALUE", minValue.ToString, "", "")
        ExecKey(triggerStringId, "MAXVALUE", maxValue.ToString, "", "")
        ExecKey(triggerStringId, "COLOR", CInt(colNr).ToString, "", "")
        ExecKey(triggerStringId, "FONT", CInt(fontNr).ToString, "", "")
        ExecKey(triggerStringId, "EVENT", eventy.ToString, "", "")
        ExecKey(triggerStringId, "GROUP", CStr(0), "", "")
        ExecKey(triggerStringId, "SUBTYPE", CStr(0), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddSlider", 0, 0, "")
    End Sub
    ''' <summary>
    ''' Grouped slider: groupNr is written to GROUP and groupMax to SUBTYPE; all other keys are the
    ''' same as in the plain overload.
    ''' </summary>
    Public Sub IO_AddSlider(ByVal text As String, ByVal key As String, ByVal value As Integer, ByVal minValue As Integer, ByVal maxValue As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal colNr As IO_ColNr, ByVal fontNr As IO_FontNr, ByVal groupNr As Integer, ByVal groupMax As Integer, Optional ByVal eventy As Integer = 0)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(triggerStringId, "TEXT", text, "", "")
        ExecKey(triggerStringId, "X", x.ToString, "", "")
        ExecKey(triggerStringId, "Y", y.ToString, "", "")
        ExecKey(triggerStringId, "W", w.ToString, "", "")
        ExecKey(triggerStringId, "KEY", key, "", "")
        ExecKey(triggerStringId, "VALUE", value.ToString, "", "")
        ExecKey(triggerStringId, "MINVALUE", minValue.ToString, "", "")
        ExecKey(triggerStringId, "MAXVALUE", maxValue.ToString, "", "")
        ExecKey(triggerStringId, "COLOR", CInt(colNr).ToString, "", "")
        ExecKey(triggerStringId, "FONT", CInt(fontNr).ToString, "", "")
        ExecKey(triggerStringId, "EVENT", eventy.ToString, "", "")
        ExecKey(triggerStringId, "GROUP", groupNr.ToString, "", "")
        ExecKey(triggerStringId, "SUBTYPE", groupMax.ToString, "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddSlider", 0, 0, "")
    End Sub

    ''' <summary>
    ''' H is given the same value as W, so the small graphic is placed in a w-by-w box.
    ''' </summary>
    Public Sub IO_AddSmallGfx(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal smallGfx As Integer)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(triggerStringId, "X", x.ToString, "", "")
        ExecKey(triggerStringId, "Y", y.ToString, "", "")
        ExecKey(triggerStringId, "W", w.ToString, "", "")
        ExecKey(triggerStringId, "H", w.ToString, "", "")
        ExecKey(triggerStringId, "SMALLGFX", smallGfx.ToString, "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddSmallGfx", 0, 0, "")

    End Sub
    ''' <summary>
    ''' Only the TEXT key is written before AddWav runs.
    ''' </summary>
    Public Sub IO_AddWav(ByVal texty As String)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(triggerStringId, "TEXT", texty.ToString, "", "")

        ExecCallFunctionByLibrary("SE_IO", "AddWav", 0, 0, "")

    End Sub

    ''' <summary>
    ''' Places a whole event picture at x, y with width w. H and the source offsets OX, OY, OW and
    ''' OH are all written as 0, EVENT and VALUE as -1, and the color as opaque white.
    ''' </summary>
    Public Sub IO_AddEventPic(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal eventpic As Integer)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(triggerStringId, "X", x.ToString, "", "")
        ExecKey(triggerStringId, "Y", y.ToString, "", "")
        ExecKey(triggerStringId, "W", w.ToString, "", "")
        ExecKey(triggerStringId, "H", CStr(0), "", "")
        ExecKey(triggerStringId, "OX", CStr(0), "", "")
        ExecKey(triggerStringId, "OY", CStr(0), "", "")
        ExecKey(triggerStringId, "OW", CStr(0), "", "")
        ExecKey(triggerStringId, "OH", CStr(0), "", "")
        ExecKey(triggerStringId, "EVENTPIC", eventpic.ToString, "", "")
        ExecKey(triggerStringId, "EVENT", CStr(-1), "", "")
        ExecKey(triggerStringId, "MOUSEOVER", "", "", "")
        ExecKey(triggerStringId, "TEMPPIC", "", "", "")
        ExecKey(triggerStringId, "VALUE", CStr(-1), "", "")
        ExecKey(triggerStringId, "SUBTYPE", CStr(0), "", "")
        ExecKey(triggerStringId, "COLOR", 255.ToString & "," & 255.ToString & "," & 255.ToString & "," & 255.ToString, "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")

    End Sub
    ''' <summary>
    ''' Draws a part of an event picture: ox, oy, ow and oh give the source rectangle and x, y, w
    ''' and h the target box. The tint is fixed to opaque white.
    ''' </summary>
    Public Sub IO_AddEventPicFromSheet(ByVal ox As Integer, ByVal oy As Integer, ByVal ow As Integer, ByVal oh As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal eventpic As Integer)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(triggerStringId, "X", x.ToString, "", "")
        ExecKey(triggerStringId, "Y", y.ToString, "", "")
        ExecKey(triggerStringId, "W", w.ToString, "", "")
        ExecKey(triggerStringId, "H", h.ToString, "", "")
        ExecKey(triggerStringId, "OX", ox.ToString, "", "")
        ExecKey(triggerStringId, "OY", oy.ToString, "", "")
        ExecKey(triggerStringId, "OW", ow.ToString, "", "")
        ExecKey(triggerStringId, "OH", oh.ToString, "", "")
        ExecKey(triggerStringId, "EVENTPIC", eventpic.ToString, "", "")
        ExecKey(triggerStringId, "EVENT", CStr(-1), "", "")
        ExecKey(triggerStringId, "MOUSEOVER", "", "", "")
        ExecKey(triggerStringId, "TEMPPIC", "", "", "")
        ExecKey(triggerStringId, "SUBTYPE", CStr(0), "", "")
        ExecKey(triggerStringId, "VALUE", CStr(-1), "", "")
        ExecKey(triggerStringId, "COLOR", 255.ToString & "," & 255.ToString & "," & 255.ToString & "," & 255.ToString, "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Same as IO_AddEventPicFromSheet, but the color key carries the given RGBA values instead of
    ''' opaque white.
    ''' </summary>
    Public Sub IO_AddEventPicFromSheetColorized(ByVal ox As Integer, ByVal oy As Integer, ByVal ow As Integer, ByVal oh As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal eventpic As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(triggerStringId, "X", x.ToString, "", "")
        ExecKey(triggerStringId, "Y", y.ToString, "", "")
        ExecKey(triggerStringId, "W", w.ToString, "", "")
        ExecKey(triggerStringId, "H", h.ToString, "", "")
        ExecKey(triggerStringId, "OX", ox.ToString, "", "")
        ExecKey(triggerStringId, "OY", oy.ToString, "", "")
        ExecKey(triggerStringId, "OW", ow.ToString, "", "")
        ExecKey(triggerStringId, "OH", oh.ToString, "", "")
        ExecKey(triggerStringId, "EVENTPIC", eventpic.ToString, "", "")
        ExecKey(triggerStringId, "EVENT", CStr(-1), "", "")
        ExecKey(triggerStringId, "MOUSEOVER", "", "", "")
        ExecKey(triggerStringId, "TEMPPIC", "", "", "")
        ExecKey(triggerStringId, "SUBTYPE", CStr(0), "", "")
        ExecKey(triggerStringId, "VALUE", CStr(-1), "", "")
        ' For example red=255, green=128, blue=0, alpha=200 writes the color as "255,128,0,200".
        ExecKey(triggerStringId, "COLOR", red.ToString & "," & green.ToString & "," & blue.ToString & "," & alpha.ToString, "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")
    End Sub
    ''' <summary>
    ''' The table's data comes from a string-list slot. Its number goes into the TEXT key, and the
    ''' line height defaults to 40.
    ''' </summary>
    Public Sub IO_AddTable(ByVal stringListSlot As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal tLineHeight As Integer = 40)

        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(triggerStringId, "X", x.ToString, "", "")
        ExecKey(triggerStringId, "Y", y.ToString, "", "")
        ExecKey(triggerStringId, "W", w.ToString, "", "")
        ExecKey(triggerStringId, "H", h.ToString, "", "")
        ExecKey(triggerStringId, "TEXT", stringListSlot.ToString, "", "")
        ExecKey(triggerStringId, "LINEHEIGHT", tLineHeight.ToString, "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddTable", 0, 0, "")

    End Sub
    ''' <summary>
    ''' Overload of IO_AddEventPic that writes the given RGBA values to the color key instead of
    ''' opaque white. Note the color comes before eventpic in the parameter list.
    ''' </summary>
    Public Sub IO_AddEventPic(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer, ByVal eventpic As Integer)
        Dim triggerStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(triggerStringId, "X", x.ToString, "", "")
        ExecKey(triggerStringId, "Y", y.ToString, "", "")
        ExecKey(triggerStringId, "W", w.ToString, "", "")
        ExecKey(triggerStringId, "H", CStr(0), "", "")
        ExecKey(triggerStringId, "OX", CStr(0), "", "")
        ExecKey(triggerStringId, "OY", CStr(0), "", "")
        ExecKey(triggerStringId, "OW", CStr(0), "", "")
        ExecKey(triggerStringId, "OH", CStr(0), "", "")
        ExecKey(triggerStringId, "SUBTYPE", CStr(0), "", "")
        ExecKey(triggerStringId, "COLOR", red.ToString & "," & green.ToString & "," & blue.ToString & "," & alpha.ToString, "", "")
        ExecKey(triggerStringId, "EVENTPIC", eventpic.ToString, "", "")
        ExecKey(triggerStringId, "EVENT", CStr(-1), "", "")
        ExecKey(triggerStringId, "MOUSEOVER", "", "", "")
        ExecKey(triggerStringId, "TEMPPIC", "", "", "")
        ExecKey(triggerStringId, "VALUE", CStr(-1), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")

    End Sub

End Class
