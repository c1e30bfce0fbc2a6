''' <summary>
''' Runs the screen shown between turns for the regime whose turn it is. EnterTurn draws a login
''' prompt, or after login a Start Turn button and, in the non-Bradatro style, production and loss
''' tables. HandleMouseClick checks the login (optional password, and for PBEM games a master log
''' kept beside the program), then redraws EnterTurn. Start Turn calls ViewMessage once per queued
''' regime message, with PhaseData as the cursor, and then returns a command that leaves the screen.
''' The window keeps the ids of the subparts it created in fields, where a value of zero or less
''' means the part is absent. HandleKeyPress relies on those ids, so they are zeroed when a part is
''' removed.
''' </summary>
Public Class GameLoopMainWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Subpart ids of the heading and scratch texts. Every remover tests for a value above 0 first,
    ''' so the default 0 means nothing is on screen.
    ''' </summary>
    Dim TempText, TempText2, HeadingText, Heading2Text As Integer
    ''' <summary>
    ''' Ids of the Start Turn, Login and Quit buttons. HandleKeyPress tests LoginId and EnterTurnId
    ''' in that order, so a stale positive value would make Space or Enter aim at a removed button.
    ''' </summary>
    Dim EnterTurnId, EnterTurnTextId, LoginId, QuitId As Integer
    ''' <summary>
    ''' Id of the Acknowledge or PRESS ANY KEY button. ViewMessage resets it to 0 before it builds
    ''' the next message, so it is positive only while such a button exists.
    ''' </summary>
    Dim okid, oktextid As Integer
    ''' <summary>
    ''' Phase starts as EditObj.Phase and becomes 2 when the turn is started. PhaseData is the index
    ''' of the message on screen: Setup sets it to -1, and each ViewMessage call adds 1 before
    ''' reading the message arrays.
    ''' </summary>
    Dim Phase, PhaseData As Integer
    ''' <summary>
    ''' Slots 0 to 20 for the lines of a message. TextId holds the text parts and ButId the choice
    ''' buttons. ButEvent holds the event number each button fires, and is set to -1 whenever the
    ''' slots are cleared.
    ''' </summary>
    Dim TextId(20), ButId(20), ButEvent(20) As Integer
    Dim Pic1Id, Pic2Id, SaveId As Integer
    ''' <summary>
    ''' saved becomes true after Save &amp; Quit writes a file, and it moves the Login button to the
    ''' centre. loggedin decides whether EnterTurn shows Login or Start Turn, and it is reset when a
    ''' password is wrong or a log check aborts.
    ''' </summary>
    Dim saved, loggedin As Boolean
    ''' <summary>
    ''' TAid is the id of the text area used by the styled message layouts. HandleMouseClick
    ''' forwards clicks on it to the area.
    ''' </summary>
    Dim TAid, refrcount As Integer
    Dim opt9 As Integer
    Dim opt3 As Integer
    ''' <summary>
    ''' ListObj feeds the production table and ListObj2 the losses table. Both are rebuilt on every
    ''' EnterTurn after login.
    ''' </summary>
    Dim ListObj As ATListClass
    Dim ListObj2 As ATListClass
    Dim Listid1, listid2 As Integer
    ''' <summary>
    ''' Ids of extra message decorations. ViewMessage removes them and zeroes them before drawing
    ''' the next message.
    ''' </summary>
    Dim cloudid, noteid, note2id As Integer
    Dim showtime As Date
    Dim DoingAI As Boolean

    ''' <summary>
    ''' Creates the full-screen 1024x768 window with BACKGROUND2BRADATRO as its starting background,
    ''' then applies Setup.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND2BRADATRO, False, 0, True, "", True, Nothing, -1, -1, False)

        Setup()
    End Sub

    ''' <summary>
    ''' Same as the other constructor, but passes BACKGROUND1BRADATRO to the base window as its
    ''' starting background.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal NewGfx As Boolean)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND1BRADATRO, False, 0, True, "", True, Nothing, -1, -1, False)

        Setup()
    End Sub


    ''' <summary>
    ''' Resets the per-turn editor state the window depends on: no test mode, no AI moving, no human
    ''' player set yet, and no message shown yet (PhaseData -1). It may also rescale combat
    ''' percentages before the first round.
    ''' </summary>
    Public Sub Setup()
        Dim tempSF As Integer
        game.EditObj.Test = -1
        Phase = game.EditObj.Phase
        PhaseData = -1

        saved = False

        showtime = Now

        game.EditObj.AIMoving = False

        game.EditObj.HumanPlayer = -1

        ' Only at round 0, and only when RuleVar(319) is below 1, each type's KillPercent is
        ' scaled by that factor and the removed share moves into RetreatPercent, so the sum of the
        ' two stays the same. Example: KillPercent 40 with factor 0.5 gives Int(20) = 20,
        ' RetreatPercent rises by 20 and KillPercent becomes 20. With factor 0 all 40 points move
        ' to retreat.
        If game.Data.Round = 0 And game.Data.RuleVar(319) < 1 Then
            For tempSF = 0 To game.Data.SFTypeCounter
                Dim tempNr As Integer
                tempNr = game.Data.SFTypeObj(tempSF).KillPercent
                ' Types with no kill chance are left untouched, so their RetreatPercent does not
                ' change.
                If tempNr > 0 Then
                    tempNr = Int(tempNr * game.Data.RuleVar(319))
                    game.Data.SFTypeObj(tempSF).RetreatPercent += (game.Data.SFTypeObj(tempSF).KillPercent - tempNr)
                    game.Data.SFTypeObj(tempSF).KillPercent = tempNr
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Removes every entry-screen and message-screen subpart whose id is positive and clears all 21
    ''' ButEvent slots. It does not touch the list ids, TAid or the note ids, and it leaves the
    ''' stored ids as they are.
    ''' </summary>
    Sub RemoveEnterTurnViewMessageShit()
        Dim tx As Integer

        If HeadingText > 0 Then RemoveSubPart(HeadingText)
        If Heading2Text > 0 Then RemoveSubPart(Heading2Text)
        If EnterTurnId > 0 Then RemoveSubPart(EnterTurnId)
        If EnterTurnTextId > 0 Then RemoveSubPart(EnterTurnTextId)

        If TempText > 0 Then RemoveSubPart(TempText)
        If TempText2 > 0 Then RemoveSubPart(TempText2)

        If SaveId > 0 Then RemoveSubPart(SaveId)

        If SaveId > 0 Then RemoveSubPart(SaveId)
        If HeadingText > 0 Then RemoveSubPart(HeadingText)
        If Heading2Text > 0 Then RemoveSubPart(Heading2Text)
        If EnterTurnId > 0 Then RemoveSubPart(EnterTurnId)
        If EnterTurnTextId > 0 Then RemoveSubPart(EnterTurnTextId)
        If LoginId > 0 Then RemoveSubPart(LoginId)
        If QuitId > 0 Then RemoveSubPart(QuitId)

        For tx = 0 To 20
            If TextId(tx) > 0 Then RemoveSubPart(TextId(tx))
            If ButId(tx) > 0 Then RemoveSubPart(ButId(tx))
            ButEvent(tx) = -1
        Next

        If Pic1Id > 0 Then RemoveSubPart(Pic1Id)
        If Pic2Id > 0 Then RemoveSubPart(Pic2Id)

        If okid > 0 Then RemoveSubPart(okid)
        If oktextid > 0 Then RemoveSubPart(oktextid)
    End Sub

    ''' <summary>
    ''' Redraws the background and the header: regime name, the date or round label, and the style
    ''' decorations. Callers add their subparts after this call, because the background is replaced
    ''' here.
    ''' </summary>
    Sub DrawDateAndRegime()
        Dim GFX As Graphics
        Dim tempDate As Date
        Dim tempString As String
        Dim tempString2 As String
        Dim tsize As SizeF
        Dim mon As String

        tsize = New SizeF()

        ' Without a valid current regime there is no name to show, so the header is skipped and
        ' the background is left as it is.
        If game.Data.Turn = -1 Or game.Data.Turn > game.Data.RegimeCounter Then Exit Sub

        System.GC.Collect()

        ' When AlternateRound is set, rounds map to calendar time. A value of 31 means one month
        ' per round, and any other value is a number of days per round.
        If (game.Data.AlternateRound > -1) Then
            ' New Date is day 1 of month 1 of year 1. Adding Year-1 years, Month-1 months and
            ' Day-1 days rebuilds the start date. Months are added before days so that a start day
            ' near the month's end is reached by counting days.
            tempDate = New Date
            tempDate = tempDate.AddYears(game.Data.StartData.Year - 1)
            tempDate = tempDate.AddMonths(game.Data.StartData.Month - 1)
            tempDate = tempDate.AddDays(game.Data.StartData.Day - 1)
            If (game.Data.AlternateRound = 31) Then
                ' Round 1 is the start date itself, so the offset is Round-1 months. Round 4 with
                ' a start in month 2 shows month 5.
                tempDate = tempDate.AddMonths((game.Data.Round - 1) * 1)
            Else
                ' Example: AlternateRound 7 at round 3 adds 14 days, so a start on day 1 shows day
                ' 15 of the same month.
                Dim timespan1 As TimeSpan = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
                tempDate = tempDate.Add(timespan1)
            End If

            tempString = ""
            tempString2 = ""

            tempString = tempString & (game.HandyFunctionsObj.GetMonth(tempDate.Month)) & " " & Trim(Str(tempDate.Day))
            tempString = tempString & " " & Trim(Str(tempDate.Year))

            tempString = "Date: " & tempString
            tempString2 = game.Data.RegimeObj(game.Data.Turn).Name

        Else
            ' Without a day-based calendar the label is "Round N". AlternateRound2 can still
            ' replace it with an hour-based date.
            tempString2 = game.Data.RegimeObj(game.Data.Turn).Name
            tempString = "Round " & Trim(Str(game.Data.Round))

            If (game.Data.AlternateRound2 > -1) Then
                tempDate = New Date
                tempDate = tempDate.AddYears(game.Data.StartData.Year - 1)
                tempDate = tempDate.AddMonths(game.Data.StartData.Month - 1)
                tempDate = tempDate.AddDays(game.Data.StartData.Day - 1)
                ' Here the start hour counts as well, because each round advances by
                ' AlternateRound2 hours.
                tempDate = tempDate.AddHours(game.Data.StartData.Hour)
                ' The TimeSpan takes hours as its second argument. Example: start hour 6,
                ' AlternateRound2 12, round 3 gives 24 hours later, which is the next day at 6,
                ' shown as "6:00".
                Dim timespan1 As TimeSpan = New TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
                tempDate = tempDate.Add(timespan1)

                tempString = ""
                tempString2 = ""

                ' Minutes are always printed as "00", so AlternateRound2 is expected to be whole
                ' hours.
                tempString = tempString & (game.HandyFunctionsObj.GetMonth(tempDate.Month)) & " " & Trim(Str(tempDate.Day)) & " " & Trim(Str(tempDate.Hour)) & ":" & "00"
                tempString = tempString & " " & Trim(Str(tempDate.Year))

                tempString = "Date: " & tempString
                tempString2 = game.Data.RegimeObj(game.Data.Turn).Name
            End If
        End If

        ' The background must be replaced before anything is drawn onto OwnBitmap, or the new
        ' background would cover the header drawn below.
        If game.Data.RuleVar(839) = 1 Then
            NewBackGroundAndClearAll(1024, 768, game.BACKGROUND1BRADATRO)
        Else
            ' The non-Bradatro background is taken from DrawMod.TGame rather than from this
            ' window's game reference.
            NewBackGroundAndClearAll(1024, 768, DrawMod.TGame.BACKGROUND2BRADATRO)
        End If

        ' A Graphics drawing straight into the window bitmap. It is disposed at the end of the
        ' method.
        GFX = Graphics.FromImage(OwnBitmap)

        If game.Data.RuleVar(839) = 1 Then
            ' The small logo is drawn with its right edge 50 pixels inside the bitmap's right
            ' edge, at y 33.
            DrawSimple(GFX, BitmapStore.GetBitmap(game.LOGOFLATTINY, 0), OwnBitmap.Width - (BitmapStore.GetWidth(game.LOGOFLATTINY, 0) + 50), 33)
            ' The regime's roundel, when it has one, is scaled into a 90x90 box at the top-left
            ' corner.
            If game.Data.Turn > -1 AndAlso game.Data.RegimeObj(game.Data.Turn).RoundelIconSprite > -1 Then
                DrawScaled(GFX, BitmapStore.GetBitmap(game.Data.RegimeObj(game.Data.Turn).RoundelIconSprite, 0), 4, -2, 90, 90, False)
            End If

        End If

        If game.Data.RuleVar(839) = 1 Then
            ' Bradatro header: the regime name at (85,15), the date or round label below it at
            ' (90,45), and two 878-pixel rules at y 82 and y 675 that frame the content area.
            DrawTextColouredBradatro(GFX, tempString2, game.BradatroFont1, 85, 15, Color.White, False)
            tsize = GFX.MeasureString(tempString, game.BradatroFont3)
            DrawTextColouredBradatro(GFX, tempString, game.BradatroFont3, 90, 45, Color.White, False)

            DrawBlock(GFX, 92, 82, 878, 3, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
            DrawBlock(GFX, 92, 675, 878, 3, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
        Else
            ' Other style: the name sits at x 225 on a block. The date is right-aligned so it ends
            ' at x 900; a label 180 pixels wide starts at x 720.
            DrawLorvezaBlock(GFX, 225, 15, 690, 28)
            DrawTextPridania2(GFX, tempString2, game.PridaniaFont1, 225, 15, game.PridaniaColor2, game.PridaniaColor2Shade)
            tsize = GFX.MeasureString(tempString, game.PridaniaFont1)
            DrawTextPridania2(GFX, tempString, game.PridaniaFont1, 900 - tsize.Width, 15, game.PridaniaColor2, game.PridaniaColor2Shade)
        End If

        ' The Graphics object holds native resources, so it is released as soon as drawing ends.
        If Not IsNothing(GFX) Then
            GFX.Dispose()
            GFX = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds or rebuilds the turn-entry screen from the current loggedin and saved state.
    ''' HandleMouseClick calls it again after a login attempt, so every part it may create is
    ''' removed first to avoid stacked duplicates.
    ''' </summary>
    Sub EnterTurn()
        Dim GFX As Graphics
        Dim t As ButtonPartClass
        Dim t2 As TextPartClass
        Dim t3 As ATTextPartClass
        Dim t4 As ATTextButtonPartClass
        Dim i As Integer
        Dim tempCounter As Integer
        Dim tempString, tempString2, tempString3, tempString4 As String
        Dim vari(), vari2(), vari3() As Integer

        Dim tsize As SizeF
        Dim t11 As SubPartClass
        Dim mFont As Font
        Dim ibold As Boolean

        tsize = New SizeF()

        If HeadingText > 0 Then RemoveSubPart(HeadingText)
        If Heading2Text > 0 Then RemoveSubPart(Heading2Text)
        If EnterTurnId > 0 Then RemoveSubPart(EnterTurnId)
        If EnterTurnTextId > 0 Then RemoveSubPart(EnterTurnTextId)

        If TempText > 0 Then RemoveSubPart(TempText)
        If TempText2 > 0 Then RemoveSubPart(TempText2)

        If SaveId > 0 Then RemoveSubPart(SaveId)

        If Listid1 > 0 Then RemoveSubPart(Listid1)
        If listid2 > 0 Then RemoveSubPart(listid2)

        ' LoginId is zeroed as well as removed. HandleKeyPress tries LoginId before EnterTurnId,
        ' so a leftover id after login would send Space or Enter to a button that is gone.
        If LoginId > 0 Then
            RemoveSubPart(LoginId)
            LoginId = 0
        End If
        If QuitId > 0 Then RemoveSubPart(QuitId)

        ' Clears any wait cursor left by a screenshot or a load.
        game.FormRef.Cursor = Cursors.Default

        ' Keeps the tutorial step at 1 or higher before the login and start clicks increase it.
        If game.EditObj.TutStep < 1 Then game.EditObj.TutStep = 1

        ' Only the Bradatro style redraws the header and background here. The other style keeps
        ' whatever is already on the bitmap.
        If game.Data.RuleVar(839) = 1 Then
            DrawDateAndRegime()
        End If


        GFX = Graphics.FromImage(OwnBitmap)

        ' Chooses the heading text. Before login it asks for a login. With no VP target (VPWin -1)
        ' it reports the game in progress, a win for this regime or its UberRegime, or a loss that
        ' names the winner. With a VP target it shows VP progress, and there only this exact
        ' regime counts as the winner.
        If Not loggedin Then
            tempString = game.Data.RegimeObj(game.Data.Turn).Name & ", Its your turn. Please login"
        ElseIf game.Data.VPWin = -1 Then
            If game.Data.Winner = -1 Then
                tempString = game.Data.RegimeObj(game.Data.Turn).Name & ", Game is in progress. Please start turn."
            ElseIf (game.Data.Winner = game.Data.Turn Or game.Data.Winner = game.Data.RegimeObj(game.Data.Turn).UberRegime) Then
                tempString = game.Data.RegimeObj(game.Data.Turn).Name & ", You have won this game!"
            Else
                tempString = game.Data.RegimeObj(game.Data.Winner).Name & " has won this game. You have lost!"
            End If
        Else
            If game.Data.Winner = -1 Then
                ' Str puts a leading space before positive numbers, which supplies the spaces
                ' around the values. With 12 VP of 50 the text reads ", You have 12 VP of the 50
                ' VP required to win."
                tempString = game.Data.RegimeObj(game.Data.Turn).Name & ", You have" & Str(game.HandyFunctionsObj.GetRegimeVP(game.Data.Turn)) & " VP of the" & Str(game.Data.VPWin) & " VP required to win."
            ElseIf game.Data.Winner = game.Data.Turn Then
                tempString = game.Data.RegimeObj(game.Data.Turn).Name & ", You have won this game!"
            Else
                tempString = game.Data.RegimeObj(game.Data.Winner).Name & " has won this game. You have lost!"
            End If
        End If

        ' The heading is 724 pixels wide from x 150. It sits at y 360 in the Bradatro style and at
        ' y 150 otherwise, where the tables below it need the space. ibold is stored here and
        ' passed negated to the buttons.
        If (game.Data.RuleVar(839) = 1) Then
            mFont = game.BradatroFont1
            ibold = False
            Heading2Text = AddSubPart(New TextPartClass(tempString,
                                mFont, 724, 40, True, -1, "",
                                False, False, -1, Not (ibold)), 150, 360, 724, 30, 0)
        Else
            mFont = game.PridaniaFont1
            ibold = True
            Heading2Text = AddSubPart(New ATTextPartClass(tempString,
                                mFont, 724, 40, True, -1, "",
                                False, False, -1, Not (ibold)), 150, 150, 724, 30, 0)
        End If

        ' The button font is BradatroFont4 in the Bradatro style. In the other style Nothing is
        ' passed as the font.
        If game.Data.RuleVar(839) = 1 Then
            mFont = game.BradatroFont4
        Else
            mFont = Nothing
        End If

        If Not loggedin Then
            If game.Data.RuleVar(839) = 1 Then
                tempString = "LOGIN"

            Else
                tempString = "Login"
            End If

            ' Before any save, Login sits at x 400 next to Save & Quit at x 530. Once saved, Save
            ' & Quit is gone and Login is centred at x 455.
            If Not saved Then
                LoginId = AddSubPart(New TextButtonPartClass(tempString,
                                100, "You have to login if playing PBEM and/or using passwords.", OwnBitmap, 400, 710, False, False, 35, 13, mFont,
                                Not ibold, Not ibold, "", Nothing, False, 0, 0, 0, 0, ""), 400, 710, 100, 35, 1)
            Else
                LoginId = AddSubPart(New TextButtonPartClass(tempString,
                                100, "You have to login if playing PBEM and/or using passwords.", OwnBitmap, 455, 710, False, False, 35, 13, mFont,
                                Not ibold, Not ibold, "", Nothing, False, 0, 0, 0, 0, ""), 455, 710, 100, 35, 1)
            End If
        End If

        If game.Data.RuleVar(839) = 1 Then
            tempString = "SAVE + QUIT"
        Else
            tempString = "Save & Quit"
        End If

        ' Save & Quit is offered only before login and before a save, so a player can store the
        ' game for another player without opening the turn.
        If (Not (loggedin) And Not (saved)) Then
            SaveId = AddSubPart(New TextButtonPartClass(tempString,
                                100, "If your playing a PBEM and your not playing" & vbNewLine & "this regime this is a good place to save and quit.", OwnBitmap, 530, 710, False, False, 35, 13, mFont,
                                Not ibold, Not ibold, "", Nothing, False, 0, 0, 0, 0, ""), 530, 710, 100, 35, 1)
        End If

        If game.Data.RuleVar(839) = 1 Then
            tempString = "START TURN"
        Else
            tempString = "Start Turn"
        End If

        ' Start Turn takes the centred slot at x 455 once login has succeeded.
        If loggedin Then
            EnterTurnId = AddSubPart(New TextButtonPartClass(tempString,
                                100, "Click to start the turn.", OwnBitmap, 455, 710, False, False, 35, 13, mFont,
                                Not ibold, Not ibold, "", Nothing, False, 0, 0, 0, 0, ""), 455, 710, 100, 35, 1)
        End If

        ' The statistics tables are shown only in the non-Bradatro style and only after login, so
        ' no figures appear before the password check.
        If game.Data.RuleVar(839) = 0 AndAlso loggedin Then
            ListObj = New ATListClass

            ' One row per item type that had production this round or lost production to AS. A
            ' type with neither is left out.
            For i = 0 To game.Data.ItemTypeCounter
                If game.Data.RegimeObj(game.Data.Turn).SProd(i, game.Data.Round) > 0 Or game.Data.RegimeObj(game.Data.Turn).SASProdLost(i) > 0 Then
                    tempString = game.Data.ItemTypeObj(i).Name
                    tempString2 = "-"
                    tempString3 = "-"
                    tempCounter = game.Data.RegimeObj(game.Data.Turn).SProd(i, game.Data.Round)
                    If game.Data.ItemTypeObj(i).IsSFType > -1 Then
                        ' Items that stand for an SF type are counted in that type's Ratio units.
                        ' Production 3 with Ratio 10 is shown as 30.
                        tempCounter = (tempCounter) * (game.Data.SFTypeObj(game.Data.ItemTypeObj(i).IsSFType).Ratio)
                    End If
                    tempString2 = Trim(Str(tempCounter))

                    ' The AS Loss column is filled only when AS is on. Otherwise it stays "-".
                    If game.Data.ASOn AndAlso game.Data.RegimeObj(game.Data.Turn).SASProdLost(i) > 0 Then
                        tempCounter = game.Data.RegimeObj(game.Data.Turn).SASProdLost(i)
                        If game.Data.ItemTypeObj(i).IsSFType > -1 Then
                            tempCounter = (tempCounter) * (game.Data.SFTypeObj(game.Data.ItemTypeObj(i).IsSFType).Ratio)
                        End If
                        tempString3 = Trim(Str(tempCounter))
                    End If

                    ListObj.add(tempString, i, tempString2, tempString3, "", "", -1, Nothing, -1, -1, -1)
                End If
            Next


            ' With AS on the table gains a third column, and its header and x position (225
            ' instead of 185) change to match.
            If Not game.Data.ASOn Then
                Listid1 = AddSubPart(New _
                                     ATListSubPartClass(ListObj, 18, 250, -1, game, False, "Type                                 Prod", False, False, 0, True, 100, True, OwnBitmap, 185, 210), 185, 210, 250, 336, 0)
            Else
                Listid1 = AddSubPart(New _
                                     ATListSubPartClass(ListObj, 18, 250, -1, game, False, "Type                                 Prod    AS Loss", False, False, 0, True, 100, True, OwnBitmap, 225, 210), 225, 210, 250, 336, 0)
            End If

            ' When AS is on, the losses table starts with a Supply row: supply lost in the Losses
            ' column, supply killed in the AS Kill column, and "-" for kills.
            ListObj2 = New ATListClass
            If game.Data.ASOn Then
                tempString = "Supply"

                tempString2 = "-"
                tempString3 = "-"
                tempString4 = "-"
                If game.Data.RegimeObj(game.Data.Turn).SASSupplyLost > 0 Then tempString2 = Trim(Str(game.Data.RegimeObj(game.Data.Turn).SASSupplyLost))
                If game.Data.RegimeObj(game.Data.Turn).SASSupplyKilled > 0 Then tempString4 = Trim(Str(game.Data.RegimeObj(game.Data.Turn).SASSupplyKilled))
                ListObj2.add(tempString, i, tempString2, tempString3, tempString4, "", -1, Nothing, -1, -1, -1)
            End If

            ' Sums per unit group (index 0 to 99) taken from each SF type's UnitGroup. Every
            ' type's UnitGroup must lie in that range, or the indexing fails.
            ReDim vari(99)
            ReDim vari2(99)
            ReDim vari3(99)

            ' Adds this round's losses, kills and AS kills of each active type into its group,
            ' each scaled by Ratio. Two types in group 2 that lost 1 at ratio 10 and 2 at ratio 5
            ' give vari(2) = 20.
            For i = 0 To game.Data.SFTypeCounter
                If game.Data.RegimeObj(game.Data.Turn).SLoss(i, game.Data.Round) > 0 Or game.Data.RegimeObj(game.Data.Turn).SKills(i, game.Data.Round) > 0 Or game.Data.RegimeObj(game.Data.Turn).SASKilled(i) > 0 Then
                    vari(game.Data.SFTypeObj(i).UnitGroup) += game.Data.RegimeObj(game.Data.Turn).SLoss(i, game.Data.Round) * game.Data.SFTypeObj(i).Ratio
                    vari2(game.Data.SFTypeObj(i).UnitGroup) += game.Data.RegimeObj(game.Data.Turn).SKills(i, game.Data.Round) * game.Data.SFTypeObj(i).Ratio
                    vari3(game.Data.SFTypeObj(i).UnitGroup) += game.Data.RegimeObj(game.Data.Turn).SASKilled(i) * game.Data.SFTypeObj(i).Ratio
                End If
            Next

            For i = 0 To 99
                If vari(i) > 0 Or vari2(i) > 0 Or vari3(i) > 0 Then

                    ' Group names come from TempString entries starting at 400 and are cut to 15
                    ' characters to fit the Type column.
                    tempString = game.Data.TempString(400 + i)
                    tempString2 = "-"
                    tempString3 = "-"
                    tempString4 = "-"

                    If Len(tempString) > 15 Then
                        tempString = Left(tempString, 15)
                    End If

                    If vari(i) > 0 Then
                        tempString2 = Trim(Str(vari(i)))
                    End If

                    If vari2(i) > 0 Then
                        tempString3 = Trim(Str(vari2(i)))
                    End If

                    ' AS kills are shown only when AS is on, even if the sums are non-zero.
                    If game.Data.ASOn AndAlso vari3(i) > 0 Then
                        tempString4 = Trim(Str(vari3(i)))
                    End If

                    ListObj2.add(tempString, i, tempString2, tempString3, tempString4, "", -1, Nothing, -1, -1, -1)

                End If
            Next i

            ' Both variants place the losses table at (490,210). They differ only in the header
            ' and the AS Kill column.
            If game.Data.ASOn Then
                listid2 = AddSubPart(New ATListSubPartClass(ListObj2, 18, 350, -1, game, False, "Type                                                Losses Kills   AS Kill", False, False, 0, True, 150, True, OwnBitmap, 490, 210), 490, 210, 350, 336, 0)
            Else
                listid2 = AddSubPart(New ATListSubPartClass(ListObj2, 18, 350, -1, game, False, "Type                                                Losses Kills", False, False, 0, True, 150, True, OwnBitmap, 490, 210), 490, 210, 350, 336, 0)
            End If
        End If

        If Not IsNothing(GFX) Then
            GFX.Dispose()
            GFX = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shows the next message in the current regime's queue. It advances PhaseData, sets the
    ''' background, and picks one of three layouts: the classic "#" layout when MessBackPic is not
    ''' -2, a paper sheet when it is -2 in the non-Bradatro style, or a centred text area with a
    ''' picture in the Bradatro style.
    ''' </summary>
    Sub ViewMessage()

        Dim GFX As Graphics
        Dim t3 As PaperAreaClass
        Dim des, sects, line, desc As String
        Dim y As Integer

        Dim i As Integer
        Dim x, pos, y2, x2 As Integer
        Dim tempCounter, tempCounter2, tempCounter3, tempCounter4, tempCounter5, tempPic As Integer
        Dim tempString, tempString2, tempString3, tempString4 As String

        Dim mFont As Font
        Dim ibold As Boolean
        Dim tsize As SizeF
        Dim Mess(999) As String

        Dim t As SubPartClass


        tsize = New SizeF()

        ' Clears the previous message and the entry screen. Ids that HandleKeyPress or
        ' HandleMouseClick test (EnterTurnId, okid) and the note ids are also zeroed, so they stay
        ' positive only if this message creates them again.
        If SaveId > 0 Then
            RemoveSubPart(SaveId)
        End If
        If HeadingText > 0 Then RemoveSubPart(HeadingText)
        If Heading2Text > 0 Then RemoveSubPart(Heading2Text)

        If EnterTurnId > 0 Then
            RemoveSubPart(EnterTurnId)
            ' Zeroed because HandleKeyPress checks EnterTurnId before okid. A stale value would
            ' make Enter restart the turn instead of acknowledging the message.
            EnterTurnId = 0
        End If

        If EnterTurnTextId > 0 Then
            RemoveSubPart(EnterTurnTextId)
        End If
        If Listid1 > 0 Then RemoveSubPart(Listid1)
        If listid2 > 0 Then RemoveSubPart(listid2)

        For i = 0 To 20
            If TextId(i) > 0 Then RemoveSubPart(TextId(i))
            If ButId(i) > 0 Then RemoveSubPart(ButId(i))
            ButEvent(i) = -1
        Next

        If Pic1Id > 0 Then RemoveSubPart(Pic1Id)
        If Pic2Id > 0 Then RemoveSubPart(Pic2Id)

        ' Only layouts that create a new Acknowledge button set okid again. Classic messages with
        ' choice buttons leave it at 0, which makes the keyboard unable to skip the choice.
        If okid > 0 Then
            RemoveSubPart(okid)
            okid = 0
        End If
        If oktextid > 0 Then RemoveSubPart(oktextid)
        If TAid > 0 Then RemoveSubPart(TAid)

        If cloudid > 0 Then
            RemoveSubPart(cloudid)
            cloudid = 0
        End If

        If noteid > 0 Then
            RemoveSubPart(noteid)
            noteid = 0
        End If
        If note2id > 0 Then
            RemoveSubPart(note2id)
            note2id = 0
        End If


        ' PhaseData moves to the next message: the first call goes from -1 to 0. Callers invoke
        ' this only while PhaseData is below MessCounter, so every per-message array read below
        ' stays in range.
        PhaseData += 1
        game.FormRef.Cursor = Cursors.Default

        ' A picture index of 0 or more selects a full custom background through EventPicNr.
        ' Otherwise the style's default background is used.
        If game.Data.RegimeObj(game.Data.Turn).MessBackPic(PhaseData) > -1 Then
            tempCounter = game.Data.RegimeObj(game.Data.Turn).MessBackPic(PhaseData)
            tempCounter = game.Data.EventPicNr(tempCounter)
            NewBackGroundAndClearAll(1024, 768, tempCounter)
        Else
            If game.Data.RuleVar(839) = 1 Then
                NewBackGroundAndClearAll(1024, 768, game.BACKGROUND1BRADATRO)
            Else
                NewBackGroundAndClearAll(1024, 768, DrawMod.TGame.BACKGROUND2BRADATRO)
            End If
        End If

        ' The date header is drawn only in the Bradatro style and only when no custom background
        ' was chosen. The value -2 counts as no background here.
        If game.Data.RuleVar(839) > 0 AndAlso game.Data.RegimeObj(game.Data.Turn).MessBackPic(PhaseData) < 0 Then
            DrawDateAndRegime()
        End If

        GFX = Graphics.FromImage(OwnBitmap)

        ' MessBackPic -2 marks a styled message, which uses the full MessString as one text. Any
        ' other value uses the classic layout, which splits the text on "#".
        If game.Data.RegimeObj(game.Data.Turn).MessBackPic(PhaseData) <> -2 Then

            tempCounter = -1
            tempString = game.Data.RegimeObj(game.Data.Turn).MessString(PhaseData)
            tempCounter2 = 0

            ' Splits the text on "#". "Title#Line one#*Go@12" gives Mess(0)="Title", Mess(1)="Line
            ' one", Mess(2)="*Go@12", with tempCounter 2. A trailing "#" ends the loop without
            ' adding an empty piece, while "##" stores an empty line. Mess holds 1000 pieces.
            If Len(tempString) > 0 Then
                Do
                    pos = InStr(tempString, "#", CompareMethod.Text)
                    If pos > 0 Then
                        ' Left up to pos and then dropping the last character leaves exactly the
                        ' text before "#".
                        tempString2 = Left(tempString, pos)
                        tempString2 = Left(tempString2, Len(tempString2) - 1)
                        tempCounter += 1
                        Mess(tempCounter) = tempString2

                        If Len(tempString) > pos Then
                            tempString = Mid(tempString, pos + 1)
                        Else
                            tempCounter2 = 1
                        End If

                    Else
                        If Len(tempString) > 0 Then
                            tempCounter += 1
                            Mess(tempCounter) = tempString
                        End If
                        tempCounter2 = 1
                    End If
                Loop Until tempCounter2 <> 0
            End If

            ' The first piece is the title, drawn at y 55 in 25-pixel bold Times New Roman.
            ' Nothing is drawn when the text was empty.
            If tempCounter > -1 Then TextId(0) = AddSubPart(New TextPartClass(Mess(0),
                                 New Font("Times New Roman", 25, FontStyle.Bold, GraphicsUnit.Pixel), 800, 30, True, -1, "", False, False, -1, False), 100, 55, 800, 30, 0)

            ' y is the running top of the next element, and it grows as pictures and buttons are
            ' placed.
            y = 95

            ' The front picture is centred on x 512. Up to 300 pixels tall it keeps its size.
            ' Taller pictures get a 300-pixel box instead. Either way y moves down by the used
            ' height plus 10.
            If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(PhaseData) > -1 Then
                tempPic = game.Data.RegimeObj(game.Data.Turn).MessFrontPic(PhaseData)
                tempPic = game.Data.EventPicNr(tempPic)
                If (BitmapStore.Getheight(tempPic, 0) <= 300) Then
                    Pic1Id = AddSubPart(New ButtonPartClass(tempPic, 0, "", -1, -1, False), 512 - (BitmapStore.GetWidth(tempPic, 0) / 2), y, BitmapStore.GetWidth(tempPic, 0), BitmapStore.Getheight(tempPic, 0), 0)
                    y = y + (BitmapStore.Getheight(tempPic, 0) + 10)
                Else
                    Pic1Id = AddSubPart(New ButtonPartClass(tempPic, 0, "", BitmapStore.GetWidth(tempPic, 0), 300, False), 512 - (BitmapStore.GetWidth(tempPic, 0) / 2), y, BitmapStore.GetWidth(tempPic, 0), 300, 0)
                    y = y + (300 + 10)
                End If

            End If

            ' Counts choice buttons. A message with at least one choice gets no Acknowledge
            ' button.
            tempCounter3 = 0

            If tempCounter > 0 Then
                For i = 1 To Math.Min(tempCounter, 20)

                    ' A body line of the form "*text@number" becomes a choice. For "*Go@12": pos
                    ' 1, tempString "Go@12", x 3, event "12" and label "Go". Without "*", pos is 0
                    ' and Mid from 1 returns the whole line, but the pos>0 test sends it to the
                    ' plain-text branch.
                    pos = InStr(Mess(i), "*", CompareMethod.Text)
                    tempString = Mid(Mess(i), pos + 1)
                    x = InStr(tempString, "@", CompareMethod.Text)

                    If pos > 0 And x > 0 Then
                        tempString2 = Mid(tempString, x + 1)
                        tempString = Left(tempString, Len(tempString) - (1 + Len(tempString2)))
                        ' Val turns a non-numeric tail into 0, so such a choice fires event 0.
                        tempCounter2 = Val(tempString2)
                        ButEvent(i) = tempCounter2
                        ' Each choice pushes the layout down 15 pixels before its OKBALL button
                        ' and 40 pixels after it, so the label sits below its button. Both also
                        ' shift by 25 pixels per line index.
                        y += 15
                        ButId(i) = AddSubPart(New ButtonPartClass(game.OKBALL, 0, "", -1, -1, False), 500, y + ((i - 1) * 25) + 5, 35, 35, 1)
                        y += 40
                        tempCounter3 += 1
                        TextId(i) = AddSubPart(New TextPartClass(tempString,
                                    New Font("Times New Roman", 16, FontStyle.Bold, GraphicsUnit.Pixel), 800, 25, True, -1, "", False, False, -1, False), 110, y + ((i - 1) * 25), 800, 20, 0)
                    Else
                        TextId(i) = AddSubPart(New TextPartClass(Mess(i),
                                    New Font("Times New Roman", 16, FontStyle.Bold, GraphicsUnit.Pixel), 800, 25, True, -1, "", False, False, -1, False), 110, y + ((i - 1) * 25), 800, 20, 0)
                    End If
                Next i
            End If

            ' Without choices an Acknowledge button at (455,690) lets the player advance. With
            ' choices only the choice buttons advance the queue.
            If tempCounter3 = 0 Then
                okid = AddSubPart(New TextButtonPartClass("Acknowledge",
                               100, "", OwnBitmap, 455, 690, False, False, 35, 13, Nothing, False, False, "", Nothing, False, 0, 0, 0, 0, ""), 455, 690, 100, 35, 1)
            End If
        Else

            ' Styled messages may name a sound file under the sound folder. Any event sound
            ' already playing is stopped first so the two do not overlap.
            If Len(game.Data.RegimeObj(game.Data.Turn).MessWav(PhaseData)) > 0 Then
                StopEventWave()
                PlayEventWave(game.AppPath & "sound/" & game.Data.RegimeObj(game.Data.Turn).MessWav(PhaseData), game.EditObj)
            End If

            If game.Data.RuleVar(839) = 0 Then


                Dim checkercol1, checkercol2, checkercol3, checkercol4, checkercol5, checkercol6 As Color
                checkercol1 = System.Drawing.Color.FromArgb(255, 180, 200, 240)
                checkercol2 = System.Drawing.Color.FromArgb(255, 120, 120, 160)
                checkercol3 = System.Drawing.Color.FromArgb(255, 200, 200, 200)
                checkercol4 = System.Drawing.Color.FromArgb(255, 130, 130, 130)
                checkercol5 = System.Drawing.Color.White
                checkercol6 = System.Drawing.Color.Black
                mFont = game.PridaniaFont3
                tempCounter2 = 0

                ' MessFrontPic of 10000 or more refers to historical unit (value - 10000), whose
                ' CommanderSpriteID gives the size and which DrawOfficer draws. Smaller values go
                ' through EventPicNr. A result of -1 draws nothing.
                If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(PhaseData) > -1 Then
                    tempCounter = game.Data.RegimeObj(game.Data.Turn).MessFrontPic(PhaseData)
                    If tempCounter >= 10000 Then
                        tempCounter = game.Data.HistoricalUnitObj(tempCounter - 10000).CommanderSpriteID
                    Else
                        tempCounter = game.Data.EventPicNr(tempCounter)
                    End If

                    If tempCounter > -1 Then
                        If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(PhaseData) >= 10000 Then
                            DrawOfficer(GFX, game.Data.RegimeObj(game.Data.Turn).MessFrontPic(PhaseData) - 10000, 512 - (BitmapStore.GetWidth(tempCounter, 0) / 2), 70, BitmapStore.GetWidth(tempCounter, 0), BitmapStore.Getheight(tempCounter, 0))
                            tempCounter2 = BitmapStore.Getheight(tempCounter, 0) + 20
                        Else
                            ' Event pictures up to 200 pixels tall are drawn at natural size with
                            ' a 1-pixel frame. Taller ones are scaled to 200 high keeping the
                            ' aspect ratio: 400x400 becomes 200x200 at x 412. tempCounter2 keeps
                            ' the picture height plus 20 as the offset for the text.
                            If BitmapStore.Getheight(tempCounter, 0) <= 200 Then
                                DrawScaled(GFX, BitmapStore.GetBitmap(tempCounter, 0), 512 - (BitmapStore.GetWidth(tempCounter, 0) / 2), 70, BitmapStore.GetWidth(tempCounter, 0), BitmapStore.Getheight(tempCounter, 0), False)
                                tempCounter2 = BitmapStore.Getheight(tempCounter, 0) + 20
                                DrawRectangle(GFX, 512 - (BitmapStore.GetWidth(tempCounter, 0) / 2), 70,
                                    BitmapStore.GetWidth(tempCounter, 0), BitmapStore.Getheight(tempCounter, 0), game.PridaniaColor3.R, game.PridaniaColor3.G, game.PridaniaColor3.B, game.PridaniaColor3.A, 1)
                            Else
                                DrawScaled(GFX, BitmapStore.GetBitmap(tempCounter, 0), 512 - ((BitmapStore.GetWidth(tempCounter, 0) * (200 / BitmapStore.Getheight(tempCounter, 0))) / 2), 70, BitmapStore.GetWidth(tempCounter, 0) * (200 / BitmapStore.Getheight(tempCounter, 0)), 200, False)
                                tempCounter2 = 220
                                DrawRectangle(GFX, 512 - ((BitmapStore.GetWidth(tempCounter, 0) * (200 / BitmapStore.Getheight(tempCounter, 0))) / 2) - 2, 70 - 2,
                                    (BitmapStore.GetWidth(tempCounter, 0) * (200 / BitmapStore.Getheight(tempCounter, 0))) + 4, 200 + 4, game.PridaniaColor3.R, game.PridaniaColor3.G, game.PridaniaColor3.B, game.PridaniaColor3.A, 1)

                            End If
                        End If
                    End If
                End If

                ' The number of text rows shrinks as the picture grows, with a floor of 7. An
                ' offset of 220 gives CInt(30 - 13.75) = 16 rows, and tempCounter5 = 17 * 16 = 272
                ' pixels. With no picture there are 30 rows.
                tempCounter4 = CInt(30 - (tempCounter2 / 16))
                If tempCounter4 < 7 Then tempCounter4 = 7
                x2 = 150
                y2 = 110 + tempCounter2
                tempCounter3 = 760
                tempCounter5 = (tempCounter4 + 1) * 16

                ' The paper sheet extends 20 pixels left and right and 10 above and below the
                ' 760-pixel-wide text area at (150, 110 + offset).
                DrawPaperSheet(GFX, x2 - 20, y2 - 10, tempCounter3 + 40, tempCounter5 + 20)

                t3 = New _
                    PaperAreaClass(game, tempCounter3, tempCounter4, Nothing, "Description", False, game.Data.RegimeObj(game.Data.Turn).MessString(PhaseData),
                    game.PridaniaColor8, 0, 16, OwnBitmap, x2, y2, False, False, 2, -1)

                ' The subpart's height is one 16-pixel row more than the row count, matching the
                ' sheet height computed above.
                TAid = AddSubPart(t3, x2, y2, tempCounter3, 16 * (tempCounter4 + 1), 0)
                okid = AddSubPart(New TextButtonPartClass("Acknowledge",
                               100, "", OwnBitmap, 455, 690, False, False, 35, 13, Nothing, False, False, "", Nothing, False, 0, 0, 0, 0, ""), 455, 690, 100, 35, 1)

            Else
                ' VB is case-insensitive, so X is the same local as x. From here it holds the
                ' message index for the Bradatro layout.
                X = PhaseData
                Dim frame1 As Rectangle = New Rectangle

                ' Sizes the front picture before the text is laid out. Officer portraits take
                ' their size from the commander sprite, and event pictures from EventPicNr.
                If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(X) > -1 Then

                    tempCounter = game.Data.RegimeObj(game.Data.Turn).MessFrontPic(X)
                    If tempCounter >= 10000 Then
                        tempCounter = game.Data.HistoricalUnitObj(tempCounter - 10000).CommanderSpriteID
                    Else
                        tempCounter = game.Data.EventPicNr(tempCounter)
                    End If


                    If tempCounter > -1 Then
                        Dim tempwidth, tempheight As Integer

                        tempwidth = BitmapStore.GetWidth(tempCounter, 0)
                        tempheight = BitmapStore.Getheight(tempCounter, 0)

                        ' MesStyle 2 fits the picture into 194 wide and then 200 high, centred on
                        ' x 500. Other styles fit it into 515 by 250, centred on x 512. Example:
                        ' 600x300 becomes 515x258 (257.5 rounds to even) and then
                        ' CInt(515*250/258) = 499 wide and 250 high.
                        If game.Data.RegimeObj(game.Data.Turn).MesStyle(X) = 2 Then
                            If tempwidth > 194 Then
                                tempheight = (tempheight * (194 / tempwidth))
                                tempwidth = (tempwidth * (194 / tempwidth))
                            End If

                            If tempheight > 200 Then
                                tempwidth = CInt(tempwidth * (200 / tempheight))
                                tempheight = CInt(tempheight * (200 / tempheight))
                            End If

                            ' The Y of this frame is replaced later by the centring offset. Only
                            ' X, Width and Height are kept.
                            frame1 = New Rectangle(500 - (tempwidth / 2), 20, tempwidth, tempheight)
                            tempCounter2 = tempheight + 10
                        Else
                            If tempwidth > 515 Then
                                tempheight = (tempheight * (515 / tempwidth))
                                tempwidth = (tempwidth * (515 / tempwidth))
                            End If

                            If tempheight > 250 Then
                                tempwidth = CInt(tempwidth * (250 / tempheight))
                                tempheight = CInt(tempheight * (250 / tempheight))
                            End If

                            frame1 = New Rectangle(512 - (tempwidth / 2), 80, tempwidth, tempheight)
                            tempCounter2 = tempheight + 10
                        End If

                    End If
                Else
                    tempCounter2 = 0
                End If

                ' A throwaway 15-row text area is added only to read HeightUsed for this message,
                ' and it is removed at once. That height and the picture block give the top offset
                ' that centres both in the bitmap height minus 100.
                TAid = AddSubPart(New TextAreaClass2(game, 500, 15, game.BradatroFont3, game.Data.RegimeObj(game.Data.Turn).MessString(X), 24, BackBitmap, 175, 100, True, True, 0, True, 0, 0, 0, 0, True, False, False, True, False, False), 260, 100, 500, 384, 0)
                tempCounter3 = SubPartList(SubpartNr(TAid)).HeightUsed
                ' Example: bitmap height 768, picture block 260 and text 192 give (768 - 100 -
                ' 452) / 2 = 108, so the picture starts at 108 and the text at 368.
                tempCounter4 = CInt((OwnBitmap.Height - 100 - (tempCounter2 + tempCounter3)) / 2)
                RemoveSubPart(TAid)

                ' The real text area gets as many rows as fit the measured height at 24 pixels a
                ' line, and is placed just below the picture block.
                TAid = AddSubPart(New TextAreaClass2(game, 500, CInt(Int(tempCounter3 / 24)), game.BradatroFont3, game.Data.RegimeObj(game.Data.Turn).MessString(X), 24, BackBitmap, 260, tempCounter4 + tempCounter2, True, True, 0, True, 0, 0, 0, 0, True, False, False, True, False, False), 260, (tempCounter4 + tempCounter2), 500, (16 * (CInt(tempCounter3 / 36) + 1)), 0)


                ' The advance button labelled PRESS ANY KEY. HandleKeyPress only reacts to Space
                ' and Enter, and then only by pressing this button.
                okid = AddSubPart(New TextButtonPartClass("PRESS ANY KEY",
                               160, "Click button to continue", OwnBitmap, 420, 710, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 420, 710, 160, 20, 1)


                ' The picture top uses the same centring offset, but never higher than y 80, so it
                ' stays clear of the header rule.
                frame1.Y = tempCounter4
                If (frame1.Y < 80) Then frame1.Y = 80

                ' For officers the drawing call takes the historical unit index (value - 10000)
                ' rather than the sprite looked up earlier for sizing.
                If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(X) > -1 Then
                    tempCounter = game.Data.RegimeObj(game.Data.Turn).MessFrontPic(X)
                    If tempCounter >= 10000 Then
                        tempCounter -= 10000
                    Else
                        tempCounter = game.Data.EventPicNr(tempCounter)
                    End If

                    If tempCounter > -1 Then

                        If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(X) >= 10000 Then
                            DrawOfficer(GFX, tempCounter, frame1.X, frame1.Y, frame1.Width, frame1.Height)

                            ' An officer portrait may carry a caption from MesNote2. It is centred
                            ' on the portrait with its top 8 pixels above the portrait's bottom
                            ' edge.
                            If (game.Data.RegimeObj(game.Data.Turn).MesNote2(X).Length > 0) Then
                                Dim tsize2 As SizeF
                                tsize2 = New SizeF()
                                tsize2 = GFX.MeasureString(game.Data.RegimeObj(game.Data.Turn).MesNote2(X), game.BradatroFont7)

                                DrawTextColouredBradatro(GFX, game.Data.RegimeObj(game.Data.Turn).MesNote2(X), game.BradatroFont7,
                                 frame1.X + (frame1.Width / 2) - (tsize2.Width / 2), frame1.Y + frame1.Height - 8, Color.White, False)
                            End If
                        Else
                            ' Event pictures are drawn into the fitted frame and given a frame
                            ' border. Officers get no border.
                            DrawScaled(GFX, BitmapStore.GetBitmap(tempCounter, 0), frame1.X, frame1.Y, frame1.Width, frame1.Height, False)
                            DrawFrame(OwnBitmap, BackBitmap, GFX, frame1.X, frame1.Y, frame1.Width, frame1.Height, -1, -1)
                        End If
                    End If
                End If

            End If
        End If

        If Not IsNothing(GFX) Then
            GFX.Dispose()
            GFX = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Space (32) or Enter (13) acts as a click one pixel inside the first button present, in the
    ''' order Login, Start Turn, Acknowledge. Errors are swallowed and an empty WindowReturnClass is
    ''' returned. Other keys do nothing.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional fromTimer As Boolean = False) As WindowReturnClass
        HandleKeyPress = New WindowReturnClass()
        Try
            If nr = 32 Or nr = 13 Then
                If LoginId > 0 Then
                    ' The +1 puts the point strictly inside the button, because HandleMouseClick's
                    ' hit test excludes the edges.
                    HandleKeyPress = HandleMouseClick(SubPartX(SubpartNr(LoginId)) + 1, SubPartY(SubpartNr(LoginId)) + 1, 1)
                    HandleKeyPress.SetFlag(True)
                    Exit Function
                End If
                If EnterTurnId > 0 Then
                    HandleKeyPress = HandleMouseClick(SubPartX(SubpartNr(EnterTurnId)) + 1, SubPartY(SubpartNr(EnterTurnId)) + 1, 1)
                    HandleKeyPress.SetFlag(True)
                    Exit Function
                End If
                If okid > 0 Then
                    HandleKeyPress = HandleMouseClick(SubPartX(SubpartNr(okid)) + 1, SubPartY(SubpartNr(okid)) + 1, 1)
                    HandleKeyPress.SetFlag(True)
                    Exit Function
                End If
            End If
        Catch
        End Try

    End Function
    ''' <summary>
    ''' Finds the first subpart whose area strictly contains the point and handles it by id: lists
    ''' and the text area, Quit, Login (with password and PBEM log checks), Start Turn, Acknowledge,
    ''' Save &amp; Quit, and message choice buttons. Commands added to the WindowReturnClass tell
    ''' the caller which screen comes next.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        Dim tempFS As String
        Dim tempDir As System.IO.DirectoryInfo
        Dim tempFile As String
        Dim tempCounter, tempCounter2, i, j As Integer
        Dim openCount As Integer

        HandleMouseClick = New WindowReturnClass()
        If SubPartCounter > -1 Then
            For tempCounter = 0 To SubPartCounter
                ' Edges are excluded and subparts are tested in list order, so where parts overlap
                ' the earlier one receives the click.
                If x > SubPartX(tempCounter) And x < SubPartX(tempCounter) + SubPartW(tempCounter) AndAlso y > SubPartY(tempCounter) And y < SubPartY(tempCounter) + SubPartH(tempCounter) Then
                    Select Case SubPartID(tempCounter)
                        Case Listid1
                            ' Scrollable parts get the click in their own coordinates and are
                            ' flagged for redraw.
                            SubPartList(tempCounter).Click(x - SubPartX(tempCounter), y - SubPartY(tempCounter), 1)
                            SubPartFlag(tempCounter) = True
                            HandleMouseClick.SetFlag(True)
                            Exit Function
                        Case TAid
                            SubPartList(tempCounter).Click(x - SubPartX(tempCounter), y - SubPartY(tempCounter), 1)
                            SubPartFlag(tempCounter) = True
                            HandleMouseClick.SetFlag(True)
                            Exit Function
                        Case listid2
                            SubPartList(tempCounter).Click(x - SubPartX(tempCounter), y - SubPartY(tempCounter), 1)
                            SubPartFlag(tempCounter) = True
                            HandleMouseClick.SetFlag(True)
                            Exit Function
                        Case QuitId
                            ' On confirmation the game data and editor state are replaced with
                            ' fresh objects, and the AI's last regime is cleared when an AI is in
                            ' use, before the return command to the initial menu.
                            If MsgBox("Are you Sure?", MsgBoxStyle.YesNo, "Shadow Empire : Planetary Conquest") = MsgBoxResult.Yes Then
                                game.Data = New DataClass(25, 25, False)
                                game.EditObj = New EditClass(game.AppPath & "editobj.txt")
                                If game.Data.UseAI = 1 Then
                                    game.NewAIObj.LastRegime = -1
                                End If
                                game.EditObj.ShowInitialMenu = True
                                HandleMouseClick.AddCommand(3, 1)
                                HandleMouseClick.SetFlag(True)
                                Exit Function
                            End If
                        Case LoginId
                            ' With passwords on, a regime with no password yet is asked to set
                            ' one. The screen is then redrawn without logging in, so the player
                            ' must click Login again and type it.
                            If game.Data.PasswordsOn Then
                                If Len(game.Data.RegimeObj(game.Data.Turn).PassWord) = 0 Then
                                    game.Data.RegimeObj(game.Data.Turn).PassWord = InputBox("First turn for this regime. Please give a password. DON''T FORGET IT!!", "Shadow Empire : Planetary Conquest")
                                    EnterTurn()
                                    HandleMouseClick.SetFlag(True)
                                    Exit Function
                                Else
                                    tempFS = InputBox("Please give your password...", "Shadow Empire : Planetary Conquest")
                                    ' Password comparison ignores letter case.
                                    If UCase(tempFS) = UCase(game.Data.RegimeObj(game.Data.Turn).PassWord) Then

                                        loggedin = True
                                        game.EditObj.TutStep += 1

                                        If game.EditObj.Screenshoton Then
                                            game.FormRef.Cursor = Cursors.WaitCursor
                                            game.HandyFunctionsObj.doscreenshot("a", 0)
                                            game.FormRef.Cursor = Cursors.Default

                                        End If
                                    Else
                                        ' A wrong password clears loggedin and redraws the login
                                        ' screen. No events run and no log entry is made.
                                        MsgBox("Wrong password.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                        loggedin = False
                                        EnterTurn()
                                        HandleMouseClick.SetFlag(True)
                                        Exit Function
                                    End If
                                End If
                            Else
                                ' Without passwords, clicking Login is enough to log in.
                                loggedin = True
                                game.EditObj.TutStep += 1

                                If game.EditObj.Screenshoton Then
                                    game.FormRef.Cursor = Cursors.WaitCursor
                                    game.HandyFunctionsObj.doscreenshot("a", 0)
                                    game.FormRef.Cursor = Cursors.Default
                                End If
                            End If
                            'Do MasterLog checking here
                            If game.Data.PBEM AndAlso game.Data.GameID > -1 Then
                                ' For PBEM games with a game id, each turn opening is recorded in
                                ' a zipped master log beside the program, together with a
                                ' per-regime RandomCode. That log is compared with the previous
                                ' round to detect a wiped, reopened or tampered log.
                                Dim t1 As MasterLogClass
                                t1 = New MasterLogClass()


                                ' The log file is zipped at rest. It is unzipped to read it and
                                ' zipped again straight after.
                                tempFS = game.AppPath & "masterlog.mlc"

                                ' tempDir records whether masterlogdir existed at login. Nothing
                                ' later means the folder was deleted, and a DirectoryInfo supplies
                                ' the creation time checked against LastSave.
                                If System.IO.Directory.Exists(game.AppPath & "masterlogdir") Then
                                    System.IO.Directory.CreateDirectory(game.AppPath & "masterlogdir")
                                    tempDir = New System.IO.DirectoryInfo(game.AppPath & "masterlogdir")
                                Else
                                    tempDir = Nothing
                                End If


                                ' Without a log file, t1 stays a fresh MasterLogClass, and all
                                ' checks below run against it.
                                If System.IO.File.Exists(tempFS) Then
                                    game.HandyFunctionsObj.Unzip(tempFS)
                                    t1 = MasterLogClass.deserialize(tempFS)
                                    game.HandyFunctionsObj.ZipFile(tempFS)

                                End If

                                ' The first login of a regime records its first round, so regimes
                                ' joining late are treated like round 1.
                                If game.Data.RegimeObj(game.Data.Turn).FirstRound < 1 Then
                                    game.Data.RegimeObj(game.Data.Turn).FirstRound = game.Data.Round
                                End If

                                ' In the first round there is no earlier entry to compare against.
                                ' An entry with a new random code (0 to 9998) is created only if
                                ' this round has none yet.
                                If game.Data.Round = 1 Or game.Data.RegimeObj(game.Data.Turn).FirstRound = game.Data.Round Then
                                    If t1.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn, -1) < 1 Then
                                        game.Data.RegimeObj(game.Data.Turn).RandomCode = Int(Rnd() * 9999)
                                        t1.SetEntry(game.Data.GameID, game.Data.Round, game.Data.Turn, game.Data.RegimeObj(game.Data.Turn).RandomCode)
                                    End If
                                Else
                                    ' Later rounds need an entry for the previous round that
                                    ' carries the regime's stored RandomCode. Without it the log
                                    ' counts as wiped. In TerrorMode the login is undone and the
                                    ' method returns, otherwise every regime gets a warning
                                    ' message.
                                    If t1.ReturnQty(game.Data.GameID, game.Data.Round - 1, game.Data.Turn, game.Data.RegimeObj(game.Data.Turn).RandomCode) < 1 Then
                                        If game.Data.TerrorMode Then
                                            loggedin = False
                                            MsgBox("Wiped Logbook. Terror Mode aborts opening this turn.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                            HandleMouseClick.SetFlag(True)
                                            Exit Function
                                        End If
                                        ' Appends one message to every regime's queue. MessCounter
                                        ' grows by one and each per-message array is extended to
                                        ' the new index with ReDim Preserve, so earlier messages
                                        ' stay. MessBackPic -2 makes ViewMessage use the styled
                                        ' layout, and MessFrontPic -1 means no picture.
                                        For i = 0 To game.Data.RegimeCounter
                                            game.Data.RegimeObj(i).MessCounter += 1
                                            j = game.Data.RegimeObj(i).MessCounter
                                            ReDim Preserve game.Data.RegimeObj(i).MessString(j)
                                            ReDim Preserve game.Data.RegimeObj(i).MessBackPic(j)
                                            ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(j)
                                            ReDim Preserve game.Data.RegimeObj(i).MesStyle(j)
                                            ReDim Preserve game.Data.RegimeObj(i).MesNote(j)
                                            ReDim Preserve game.Data.RegimeObj(i).MesNote2(j)
                                            ReDim Preserve game.Data.RegimeObj(i).MessWav(j)
                                            ReDim Preserve game.Data.RegimeObj(i).MesGroup(j)
                                            ReDim Preserve game.Data.RegimeObj(i).MesName(j)
                                            ReDim Preserve game.Data.RegimeObj(i).MesChosen(j)
                                            ReDim Preserve game.Data.RegimeObj(i).MesHideFromStart(j)
                                            ReDim Preserve game.Data.RegimeObj(i).MesHideFromTab(j)
                                            game.Data.RegimeObj(i).MesStyle(j) = 0


                                            game.Data.RegimeObj(i).MessString(j) = "Possible PBEM cheat" & vbNewLine & vbNewLine & game.Data.RegimeObj(game.Data.Turn).Name & " has wiped his pbem logbook."
                                            game.Data.RegimeObj(i).MessBackPic(j) = -2
                                            game.Data.RegimeObj(i).MessFrontPic(j) = -1
                                        Next i
                                    Else
                                        ' An entry already present for this round means the turn
                                        ' was opened before. openCount is the stored count plus
                                        ' one; with one prior entry the text says " 2th time".
                                        If t1.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn, -1) > 0 Then
                                            openCount = t1.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn, -1) + 1
                                            If game.Data.TerrorMode Then
                                                loggedin = False
                                                MsgBox("Turn has already been opened before. Terror Mode aborts opening this turn.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                                HandleMouseClick.SetFlag(True)
                                                Exit Function
                                            End If
                                            For i = 0 To game.Data.RegimeCounter
                                                game.Data.RegimeObj(i).MessCounter += 1
                                                j = game.Data.RegimeObj(i).MessCounter
                                                ReDim Preserve game.Data.RegimeObj(i).MessString(j)
                                                ReDim Preserve game.Data.RegimeObj(i).MessBackPic(j)
                                                ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(j)
                                                ReDim Preserve game.Data.RegimeObj(i).MesStyle(j)
                                                ReDim Preserve game.Data.RegimeObj(i).MesNote(j)
                                                ReDim Preserve game.Data.RegimeObj(i).MesNote2(j)
                                                ReDim Preserve game.Data.RegimeObj(i).MessWav(j)
                                                ReDim Preserve game.Data.RegimeObj(i).MesGroup(j)
                                                ReDim Preserve game.Data.RegimeObj(i).MesName(j)
                                                ReDim Preserve game.Data.RegimeObj(i).MesChosen(j)
                                                ReDim Preserve game.Data.RegimeObj(i).MesHideFromStart(j)
                                                ReDim Preserve game.Data.RegimeObj(i).MesHideFromTab(j)
                                                game.Data.RegimeObj(i).MesStyle(j) = 0


                                                game.Data.RegimeObj(i).MessString(j) = "Possible PBEM cheat" & vbNewLine & vbNewLine &
                                                    game.Data.RegimeObj(game.Data.Turn).Name & " has opened round " & Str(game.Data.Round) & " for the " & Str(openCount) & "th time."
                                                game.Data.RegimeObj(i).MessBackPic(j) = -2
                                                game.Data.RegimeObj(i).MessFrontPic(j) = -1
                                            Next i
                                        Else
                                            ' When the previous round checks out and the turn is
                                            ' new, the folder is examined. A missing folder, or
                                            ' one whose creation time differs from LastSave,
                                            ' produces a warning to every regime, or an aborted
                                            ' login in TerrorMode.
                                            If IsNothing(tempDir) Then
                                                'Deleted whole directory
                                                j = t1.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn, -1) + 1
                                                If game.Data.TerrorMode Then
                                                    loggedin = False
                                                    MsgBox("Unknown operations done to logfiles by user. Terror Mode aborts opening this turn.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                                    HandleMouseClick.SetFlag(True)
                                                    Exit Function
                                                End If
                                                For i = 0 To game.Data.RegimeCounter
                                                    game.Data.RegimeObj(i).MessCounter += 1
                                                    j = game.Data.RegimeObj(i).MessCounter
                                                    ReDim Preserve game.Data.RegimeObj(i).MessString(j)
                                                    ReDim Preserve game.Data.RegimeObj(i).MessBackPic(j)
                                                    ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(j)
                                                    ReDim Preserve game.Data.RegimeObj(i).MesStyle(j)
                                                    ReDim Preserve game.Data.RegimeObj(i).MesNote(j)
                                                    ReDim Preserve game.Data.RegimeObj(i).MesNote2(j)
                                                    ReDim Preserve game.Data.RegimeObj(i).MessWav(j)
                                                    ReDim Preserve game.Data.RegimeObj(i).MesGroup(j)
                                                    ReDim Preserve game.Data.RegimeObj(i).MesName(j)
                                                    ReDim Preserve game.Data.RegimeObj(i).MesChosen(j)
                                                    ReDim Preserve game.Data.RegimeObj(i).MesHideFromStart(j)
                                                    ReDim Preserve game.Data.RegimeObj(i).MesHideFromTab(j)
                                                    game.Data.RegimeObj(i).MesStyle(j) = 0


                                                    game.Data.RegimeObj(i).MessString(j) = "Possible PBEM cheat" & vbNewLine & vbNewLine & game.Data.RegimeObj(game.Data.Turn).Name & " has been making changes to log files. He has deleted a directory. "
                                                    game.Data.RegimeObj(i).MessBackPic(j) = -2
                                                    game.Data.RegimeObj(i).MessFrontPic(j) = -1
                                                Next i
                                            Else
                                                'Done operations other than that in lastsave time
                                                'used to be ">", now "<>", due to bug in master creation
                                                If tempDir.CreationTime <> t1.LastSave Then
                                                    j = t1.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn, -1) + 1
                                                    If game.Data.TerrorMode Then
                                                        loggedin = False
                                                        MsgBox("Unknown operations done to logfiles by user. Terror Mode aborts opening this turn.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                                        HandleMouseClick.SetFlag(True)
                                                        Exit Function
                                                    End If
                                                    For i = 0 To game.Data.RegimeCounter
                                                        game.Data.RegimeObj(i).MessCounter += 1
                                                        j = game.Data.RegimeObj(i).MessCounter
                                                        ReDim Preserve game.Data.RegimeObj(i).MessString(j)
                                                        ReDim Preserve game.Data.RegimeObj(i).MessBackPic(j)
                                                        ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(j)
                                                        ReDim Preserve game.Data.RegimeObj(i).MesStyle(j)
                                                        ReDim Preserve game.Data.RegimeObj(i).MesNote(j)
                                                        ReDim Preserve game.Data.RegimeObj(i).MesNote2(j)
                                                        ReDim Preserve game.Data.RegimeObj(i).MessWav(j)
                                                        ReDim Preserve game.Data.RegimeObj(i).MesGroup(j)
                                                        ReDim Preserve game.Data.RegimeObj(i).MesName(j)
                                                        ReDim Preserve game.Data.RegimeObj(i).MesChosen(j)
                                                        ReDim Preserve game.Data.RegimeObj(i).MesHideFromStart(j)
                                                        ReDim Preserve game.Data.RegimeObj(i).MesHideFromTab(j)
                                                        game.Data.RegimeObj(i).MesStyle(j) = 0


                                                        game.Data.RegimeObj(i).MessString(j) = "Possible PBEM cheat" & vbNewLine & vbNewLine & game.Data.RegimeObj(game.Data.Turn).Name & " has been making changes to log files. He has been attempting to copy logs. "
                                                        game.Data.RegimeObj(i).MessBackPic(j) = -2
                                                        game.Data.RegimeObj(i).MessFrontPic(j) = -1
                                                    Next i
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' After the checks (and after any warnings) this round's entry
                                    ' is written with a new RandomCode, which next round's check
                                    ' must find.
                                    game.Data.RegimeObj(game.Data.Turn).RandomCode = Int(Rnd() * 9999)
                                    t1.SetEntry(game.Data.GameID, game.Data.Round, game.Data.Turn, game.Data.RegimeObj(game.Data.Turn).RandomCode)
                                End If

                                tempDir = Nothing

                                ' The folder is deleted and created again so it has a fresh
                                ' creation time. That time is saved as LastSave and must match on
                                ' the next login.
                                If System.IO.Directory.Exists(game.AppPath & "masterlogdir") Then
                                    System.IO.Directory.Delete(game.AppPath & "masterlogdir", True)
                                End If

                                System.IO.Directory.CreateDirectory(game.AppPath & "masterlogdir")
                                tempDir = New System.IO.DirectoryInfo(game.AppPath & "masterlogdir")
                                t1.LastSave = tempDir.CreationTime

                                tempDir = Nothing


                                ' The old file is deleted and the updated log is written and
                                ' zipped again.
                                If System.IO.File.Exists(tempFS) Then
                                    System.IO.File.Delete(tempFS)
                                End If
                                t1.serialize(tempFS)
                                game.HandyFunctionsObj.ZipFile(tempFS)
                            End If

                            ' Events of type 4 run once per successful login, before the screen is
                            ' redrawn with Start Turn.
                            game.EventRelatedObj.DoCheckEvents(4)

                            EnterTurn()
                            HandleMouseClick.SetFlag(True)
                            Exit Function
                        Case EnterTurnId
                            ' A screenshot is also taken here, but only for games with neither
                            ' PBEM nor passwords.
                            If loggedin = True And Not (game.Data.PBEM) And Not (game.Data.PasswordsOn) Then
                                If (game.EditObj.Screenshoton) Then
                                    game.FormRef.Cursor = Cursors.WaitCursor
                                    game.HandyFunctionsObj.doscreenshot("a", 0)
                                    game.FormRef.Cursor = Cursors.Default

                                End If

                            End If
                            ' Starting the turn marks Phase 2 and stamps the regime's Version and
                            ' subVersion fields. Queued messages are shown first, through
                            ' ViewMessage and the okid branch. With no messages the turn begins at
                            ' once.
                            If loggedin = True Then
                                Phase = 2
                                game.EditObj.TutStep += 1
                                game.Data.RegimeObj(game.Data.Turn).Version = 132
                                game.Data.RegimeObj(game.Data.Turn).subVersion = "e6"
                                If game.Data.RegimeObj(game.Data.Turn).MessCounter > -1 Then
                                    ViewMessage()
                                    HandleMouseClick.SetFlag(True)
                                Else
                                    game.Data.InTurn = True
                                    ' A pending LoadGame is loaded now and returns its own command
                                    ' instead of the normal start.
                                    If Len(game.Data.LoadGame) > 0 Then
                                        game.FormRef.Cursor = Cursors.WaitCursor
                                        game.HandyFunctionsObj.LoadGameNow()
                                        game.FormRef.Cursor = Cursors.Default
                                        HandleMouseClick.AddCommand(3, 4)
                                        HandleMouseClick.SetFlag(True)
                                        Exit Function
                                    Else
                                        ' StartWithHistory opens the turn with OrderType 26 and
                                        ' its own command. Otherwise the production prognosis is
                                        ' computed and the command is chosen by style.
                                        If game.EditObj.StartWithHistory Then
                                            game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                                            game.EditObj.OrderType = 26
                                            HandleMouseClick.AddCommand(3, 6)

                                        Else
                                            game.ProcessingObj.LocationProductionPrognosis()
                                            game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                                            If game.Data.RuleVar(839) = 0 Then
                                                HandleMouseClick.AddCommand(3, 3)
                                            Else
                                                HandleMouseClick.AddCommand(3, 11)
                                            End If

                                        End If
                                    End If
                                    HandleMouseClick.SetFlag(True)
                                End If
                            End If
                            Exit Function
                        ' Acknowledge shows the next message until PhaseData reaches MessCounter.
                        ' After the last one it starts the turn the same way as Start Turn does
                        ' without messages.
                        Case okid
                            If PhaseData >= game.Data.RegimeObj(game.Data.Turn).MessCounter Then
                                game.Data.InTurn = True
                                If Len(game.Data.LoadGame) > 0 Then
                                    game.FormRef.Cursor = Cursors.WaitCursor
                                    game.HandyFunctionsObj.LoadGameNow()
                                    game.FormRef.Cursor = Cursors.Default
                                    HandleMouseClick.AddCommand(3, 4)
                                    HandleMouseClick.SetFlag(True)
                                    Exit Function
                                Else
                                    If game.EditObj.StartWithHistory Then
                                        game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                                        game.EditObj.OrderType = 26
                                        HandleMouseClick.AddCommand(3, 6)
                                    Else
                                        game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                                        game.ProcessingObj.LocationProductionPrognosis()
                                        If game.Data.RuleVar(839) = 0 Then
                                            HandleMouseClick.AddCommand(3, 3)
                                        Else
                                            HandleMouseClick.AddCommand(3, 11)
                                        End If

                                    End If
                                End If
                                HandleMouseClick.SetFlag(True)
                            Else
                                ViewMessage()
                                HandleMouseClick.SetFlag(True)
                            End If
                            Exit Function

                        Case SaveId
                            ' A PBEM++ turn goes back to the first screen, whose PBEM++ window uploads it.
                            If game.EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then
                                ' Returns to the initial menu with a command that differs from the
                                ' normal quit.
                                game.EditObj.ShowInitialMenu = True
                                HandleMouseClick.AddCommand(3, 12)
                                HandleMouseClick.SetFlag(True)
                                Exit Function
                            End If
                            ' A returned name shorter than 2 characters counts as a cancel, and
                            ' nothing is saved.
                            tempFS = game.HandyFunctionsObj.SaveSomething("SE1 Scenario file (*.se1)|*.se1", "Give save name...", game.AppPath_SAVEGAMES, False)

                            If Len(tempFS) < 2 Then
                                MsgBox("Operation is Cancelled", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                            Else
                                ' After writing and zipping the save, the game data is replaced by
                                ' a fresh DataClass. Unlike Quit, EditObj is kept.
                                game.Data.serialize(tempFS)
                                game.HandyFunctionsObj.ZipFile(tempFS)
                                saved = True
                                game.Data = New DataClass(25, 25, False)
                                game.EditObj.ShowInitialMenu = True
                                HandleMouseClick.AddCommand(3, 1)
                                HandleMouseClick.SetFlag(True)
                            End If
                            Exit Function
                        ' Any other hit may be a message choice button, handled by the loop below.
                        Case Else
                            'Do stuff on message buttons
                    End Select
                    ' Finds the slot whose ButId matches the clicked part and fires the event
                    ' stored for it. Then, like Acknowledge, it either starts the turn after the
                    ' last message or shows the next one.
                    For tempCounter2 = 0 To 20
                        If SubPartID(tempCounter) = ButId(tempCounter2) Then
                            game.EventRelatedObj.DoCheckSpecificEvent(ButEvent(tempCounter2), 0, 0, 0, 0, 0, 0, 0, 0, False)

                            If PhaseData >= game.Data.RegimeObj(game.Data.Turn).MessCounter Then
                                game.Data.InTurn = True
                                If Len(game.Data.LoadGame) > 0 Then
                                    game.FormRef.Cursor = Cursors.WaitCursor
                                    game.HandyFunctionsObj.LoadGameNow()
                                    game.FormRef.Cursor = Cursors.Default
                                    HandleMouseClick.AddCommand(3, 4)
                                    HandleMouseClick.SetFlag(True)
                                    Exit Function
                                End If
                                If game.EditObj.StartWithHistory Then
                                    game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                                    game.EditObj.OrderType = 26
                                    HandleMouseClick.AddCommand(3, 6)
                                Else
                                    game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                                    game.ProcessingObj.LocationProductionPrognosis()
                                    If game.Data.RuleVar(839) = 0 Then
                                        HandleMouseClick.AddCommand(3, 3)
                                    Else
                                        HandleMouseClick.AddCommand(3, 11)
                                    End If

                                End If
                                HandleMouseClick.SetFlag(True)
                            Else
                                ViewMessage()
                                HandleMouseClick.SetFlag(True)
                            End If
                            Exit Function
                        End If
                    Next tempCounter2
                    ' A hit on any other subpart ends the search without setting the flag.
                    Exit Function
                End If
            Next tempCounter
        End If
        ' No subpart under the point, so nothing needs redrawing.
        HandleMouseClick.SetFlag(False)

    End Function

    ''' <summary>
    ''' Recounts, for every regime, how many of each SF type its units hold in the current round,
    ''' and stores the result in SPresent.
    ''' </summary>
    Sub DoPresentStats()

        Dim tempUnit, empSF As Integer
        Dim tempSF, tempCounter As Integer
        Dim tWork, i2, i3 As Integer

        For i2 = 0 To game.Data.RegimeCounter
            ' ReDim Preserve may only change the last dimension, so the first dimension of
            ' SPresent must already match SFTypeCounter. The round dimension grows to Round + 1
            ' and keeps earlier rounds.
            ReDim Preserve game.Data.RegimeObj(i2).SPresent(game.Data.SFTypeCounter, game.Data.Round + 1)

            For tempSF = 0 To game.Data.SFTypeCounter
                ' Column 0 and the current round are zeroed before the recount, so a repeated call
                ' does not double the totals.
                game.Data.RegimeObj(i2).SPresent(tempSF, 0) = 0
                game.Data.RegimeObj(i2).SPresent(tempSF, game.Data.Round) = 0
            Next
        Next

        For tempUnit = 0 To game.Data.UnitCounter
            ' Only units whose PreDef is -1 are counted. Each is added to its own regime's row.
            If game.Data.UnitObj(tempUnit).PreDef = -1 Then
                i2 = game.Data.UnitObj(tempUnit).Regime
                For tempCounter = 0 To game.Data.UnitObj(tempUnit).SFCount
                    empSF = game.Data.UnitObj(tempUnit).SFList(tempCounter)


                    ' Quantities add up per type. A unit holding two SFs of type 3 with Qty 5 and
                    ' 4 adds 9 to SPresent(3, Round).
                    game.Data.RegimeObj(i2).SPresent(game.Data.SFObj(empSF).Type, game.Data.Round) += game.Data.SFObj(empSF).Qty
                Next

            End If
        Next


    End Sub

    ''' <summary>
    ''' Sets the tooltip for the point. The first subpart under the mouse that has a description
    ''' wins. Otherwise the first mouse rectangle containing the point supplies title and text.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)

        Dim tempCounter As Integer

        If SubPartCounter > -1 Then
            For tempCounter = 0 To SubPartCounter
                If x > SubPartX(tempCounter) And x < SubPartX(tempCounter) + SubPartW(tempCounter) AndAlso y > SubPartY(tempCounter) And y < SubPartY(tempCounter) + SubPartH(tempCounter) Then
                    ' Comparing with "" is true for any non-empty description. A subpart without
                    ' one does not stop the search.
                    If SubPartList(tempCounter).Descript > "" Then
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = ""
                        game.EditObj.TipText = SubPartList(tempCounter).Descript
                        Exit Sub
                    End If
                End If
            Next
        End If

        For tempCounter = 0 To MouseCounter
            If x > MouseRect(tempCounter).X And x < MouseRect(tempCounter).X + MouseRect(tempCounter).Width AndAlso
                y > MouseRect(tempCounter).Y And y < MouseRect(tempCounter).Y + MouseRect(tempCounter).Height Then
                ' TipButton is set only when MouseData is positive, but the title and text are set
                ' either way.
                If (MouseData(tempCounter) > 0) Then game.EditObj.TipButton = True
                game.EditObj.TipTitle = MouseTitle(tempCounter)
                game.EditObj.TipText = MouseText(tempCounter)
                Exit Sub
            End If
        Next
    End Sub

End Class
