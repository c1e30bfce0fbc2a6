''' <summary>
''' Shows and runs the scenario setup screen used before starting a game, opening an editor, or
''' making, inspecting or playing a play-by-email (PBEM) challenge. The constructor either loads
''' settings from the received challenge string or hands out PBEM player slots, then calls DoStuff.
''' DoStuff removes every control, repaints the background and rebuilds the screen from game.Data
''' and game.EditObj, and most click handlers change that shared state and then call DoStuff again
''' to show it. Controls are tracked only by the integer IDs kept in the fields, which the tooltip
''' and click handlers compare with SubPartID to find what was hit. Typed text reaches the password
''' and title inputs through handleTimer, which also copies the title back into EditObj.PbemTitle so
''' it survives each rebuild.
''' </summary>
Public Class IntroWindowClass2
    Inherits WindowClass
    ''' <summary>
    ''' Each button, option and text field holds the ID that AddSubPart returned for its control.
    ''' DoStuff treats 0 as "not present" and removes only positive IDs before rebuilding, so a
    ''' field that was never assigned is skipped safely during teardown.
    ''' </summary>
    Dim BStartGameID As Integer
    ''' <summary>
    ''' Challenge button built in its alternate form when no awake human holds PbemPlayer 1 or none
    ''' holds PbemPlayer 2. Its tooltip explains the missing side, and no click case handles this
    ''' ID, so pressing it changes nothing.
    ''' </summary>
    Dim Bstartgame2id As Integer
    Dim BLoadGameID As Integer
    Dim BSaveGameID As Integer
    Dim BRandomID As Integer
    Dim BEditorID As Integer
    Dim BSimpleId As Integer
    ''' <summary>
    ''' Alternate edit buttons built with the constructor flag set the other way round. No case in
    ''' HandleMouseClick compares against BEditorIDb or BSimpleIdb, so clicks on them only reach the
    ''' variant check and return.
    ''' </summary>
    Dim BEditorIDb As Integer
    Dim BSimpleIdb As Integer
    ''' <summary>
    ''' ID of the scenario description text area. The arrow keys in HandleKeyPress scroll it, and
    ''' HandleToolTip and HandleMouseClick forward hover and clicks to it in its own coordinates.
    ''' </summary>
    Dim TempText As Integer
    Dim TempText2 As Integer
    Dim txt1 As Integer
    Dim txt2 As Integer
    Dim txt3 As Integer
    ''' <summary>
    ''' ID of the optional challenge password input, created only while a challenge is being made.
    ''' DoStuff reads its text before removing it, so the typed password survives every rebuild.
    ''' </summary>
    Dim pass As Integer
    Dim passText As Integer
    ''' <summary>
    ''' ID of the editable game title input, created only while a challenge is being made and seeded
    ''' from EditObj.PbemTitle on each rebuild.
    ''' </summary>
    Dim title As Integer
    Dim opt1 As Integer
    Dim opt2 As Integer
    Dim opt3 As Integer
    Dim opt4 As Integer
    Dim opt5 As Integer
    Dim opt6 As Integer
    Dim opt7 As Integer
    Dim txt7 As Integer
    Dim txt4 As Integer
    Dim txt5 As Integer
    Dim txt6 As Integer
    Dim txt8 As Integer
    Dim opt8 As Integer

    Dim txt9 As Integer
    Dim opt9 As Integer
    Dim opt10 As Integer

    ''' <summary>
    ''' ID of the back button. It is created in every branch of the bottom-row logic in DoStuff, and
    ''' Escape triggers it by simulating a click inside it.
    ''' </summary>
    Dim cancelID As Integer
    ''' <summary>
    ''' One radio ID per scenario variant slot, indexes 0 to 11, using the same index as
    ''' game.Data.Variants, VariantEvent and the positional characters of the challenge string.
    ''' </summary>
    Dim vari(11) As Integer
    Dim varitext(11) As Integer

    ''' <summary>
    ''' Rebuilt from scratch on each doregimelist call. The list control behind RegimeListId is
    ''' created once and then refreshed with the new list object.
    ''' </summary>
    Dim RegimeListObj As ListClass
    Dim RegimeListId As Integer
    Dim tempBlink As Single = 0.0!
    ''' <summary>
    ''' Regime index of the last row clicked in the opponents list, or -1. doregimelist turns it
    ''' back into a row position so the same row stays highlighted after a refresh.
    ''' </summary>
    Dim detailnr As Integer = -1
    ''' <summary>
    ''' Tells handleTimer which text input receives typed characters. It stays -1 until the password
    ''' or title input is clicked.
    ''' </summary>
    Dim selectedid As Integer

    Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND1BRADATRO, False, 0, True, "", True, Nothing, -1, -1, False)
        Me.NewGfx = True
        ' The challenge title defaults to the scenario name. handleTimer later overwrites it from
        ' the title input on every tick.
        game.EditObj.PbemTitle = game.Data.Name
        selectedid = -1

        ' The minimap is rendered once per window at 300x215 with the drawing DPI. DoStuff draws
        ' it at (620,458) when CampaignRoom is -1, and both editor buttons render it again at
        ' 200x150 before leaving.
        game.EditObj.MiniMap = New System.Drawing.Bitmap(300, 215, Imaging.PixelFormat.Format32bppPArgb)
        game.EditObj.MiniMap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)

        game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 300, 215, False, False, True, False, -1, False, False, -1, False, False, False, -1)
        ' Cleared so that no password from an earlier challenge is carried over. Only the
        ' CHALLENGE click sets it, from the password input.
        game.EditObj.PbemPrivatePassword = ""
        ' Hide-AI-moves starts from the stored user preference. The opt9 click writes the value
        ' back to both places and saves it.
        game.Data.DontShowAIMove = game.EditObj.dontShowAImoves

        ' When a received challenge is inspected or played, its settings come from the challenge's
        ' misc data string rather than from the scenario. The block only runs when the string has
        ' at least 60 characters.
        If game.EditObj.PbemGameSetup = PbemGameSetupPhase.Inspecting Or game.EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then
            If game.EditObj.PbemChallengeMiscData.Length >= 60 Then
                'pbem++


                game.Data.FOWOn = False
                ' Mid is 1-based. Characters 41 to 44 carry fog of war, passwords, PBEM protection
                ' and hide AI moves, and each is switched on only when its digit is exactly 1. For
                ' example, "1010" in positions 41-44 turns fog and PBEM protection on and the
                ' other two off.
                If Val(Mid(game.EditObj.PbemChallengeMiscData, 41, 1)) = 1 Then game.Data.FOWOn = True
                game.Data.PasswordsOn = False
                If Val(Mid(game.EditObj.PbemChallengeMiscData, 42, 1)) = 1 Then game.Data.PasswordsOn = True
                game.Data.PBEM = False
                If Val(Mid(game.EditObj.PbemChallengeMiscData, 43, 1)) = 1 Then game.Data.PBEM = True
                game.Data.DontShowAIMove = False
                If Val(Mid(game.EditObj.PbemChallengeMiscData, 44, 1)) = 1 Then game.Data.DontShowAIMove = True
                ' Characters 45 to 56 hold one digit per variant slot. A digit above 0 sets the
                ' slot to 1, and anything else sets it to -1. A slot with Variants(s) = -1 is
                ' skipped, but its character position stays reserved, so slot 3 always reads
                ' character 48.
                For s As Integer = 0 To 11
                    If game.Data.Variants(s) > -1 Then
                        If Val(Mid(game.EditObj.PbemChallengeMiscData, 45 + s, 1)) > 0 Then
                            game.Data.GameSlot(game.Data.Variants(s)) = 1
                        Else
                            game.Data.GameSlot(game.Data.Variants(s)) = -1
                        End If
                    End If
                Next
                ' Characters 57 onward hold one digit per regime, for at most the first 8 regimes.
                ' 0 makes the regime AI, 2 makes it the human PbemPlayer 1, and 3 the human
                ' PbemPlayer 2. Any other digit leaves the regime as loaded, so regime 2 with
                ' digit 2 at character 59 becomes player 1.
                For nr = 0 To Math.Min(7, game.Data.RegimeCounter)
                    'pbem++

                    If Val(Mid(game.EditObj.PbemChallengeMiscData, 57 + nr, 1)) = 0 Then
                        game.Data.RegimeObj(nr).AI = True
                    ElseIf Val(Mid(game.EditObj.PbemChallengeMiscData, 57 + nr, 1)) = 2 Then
                        game.Data.RegimeObj(nr).AI = False
                        game.Data.RegimeObj(nr).PbemPlayer = 1
                    ElseIf Val(Mid(game.EditObj.PbemChallengeMiscData, 57 + nr, 1)) = 3 Then
                        game.Data.RegimeObj(nr).AI = False
                        game.Data.RegimeObj(nr).PbemPlayer = 2

                    End If
                Next
                'pbem++ 
            End If
        End If

        ' While making a challenge, each awake human regime without a slot gets alternating
        ' PbemPlayer numbers, and AI or sleeping regimes without a slot get 0. The flags record
        ' which of the two sides has been given out in this pass.
        If game.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge Then
            Dim CurrentPbemPlayer As Integer = 0
            Dim Player1Taken As Integer = 0
            Dim Player2Taken As Integer = 0
            Dim TotalPlayers As Integer = 0


            For cr As Integer = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(cr).PbemPlayer <= 0 Then
                    If game.Data.RegimeObj(cr).AI = True Or game.Data.RegimeObj(cr).Sleep = True Then
                        game.Data.RegimeObj(cr).PbemPlayer = 0
                    Else
                        ' The counter wraps after 2. Three unassigned humans in regimes 0, 2 and 5
                        ' therefore get slots 1, 2 and 1.
                        CurrentPbemPlayer = CurrentPbemPlayer + 1
                        If CurrentPbemPlayer > 2 Then CurrentPbemPlayer = 1
                        If Player1Taken = 0 And CurrentPbemPlayer = 1 Then Player1Taken = 1
                        If Player2Taken = 0 And CurrentPbemPlayer = 2 Then Player2Taken = 1
                        game.Data.RegimeObj(cr).PbemPlayer = CurrentPbemPlayer
                    End If
                End If
                ' TotalPlayers counts every awake human, including those that already had a slot
                ' before this loop, so it decides whether a second side must be created.
                If game.Data.RegimeObj(cr).Sleep = False Then
                    If game.Data.RegimeObj(cr).AI = False Then
                        TotalPlayers = TotalPlayers + 1
                    End If
                End If
            Next

            ' With at most one human, the first awake AI regime becomes human so the challenge has
            ' two sides, unless NoPlayChoice is set. Its slot depends on the flags: if player 1
            ' was handed out above, this regime ends as PbemPlayer 2.
            If TotalPlayers <= 1 Then
                For cr As Integer = 0 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(cr).Sleep = False Then

                        If game.Data.RegimeObj(cr).AI = True And game.Data.NoPlayChoice = False Then

                            TotalPlayers = TotalPlayers + 1

                            If Player1Taken = 0 Then
                                game.Data.RegimeObj(cr).PbemPlayer = 1
                                Player1Taken = 1
                                game.Data.RegimeObj(cr).AI = False
                            End If
                            If Player2Taken = 0 Then
                                game.Data.RegimeObj(cr).PbemPlayer = 2
                                Player2Taken = 1
                                game.Data.RegimeObj(cr).AI = False
                            End If
                            ' Exit For limits each pass to the first eligible AI regime.
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Repeats the promotion step once more while TotalPlayers is still at most 1. A regime
            ' is only turned human in this pass if one of the two slot flags is still clear.
            If TotalPlayers <= 1 Then
                For cr As Integer = 0 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(cr).Sleep = False Then

                        If game.Data.RegimeObj(cr).AI = True And game.Data.NoPlayChoice = False Then

                            TotalPlayers = TotalPlayers + 1

                            If Player1Taken = 0 Then
                                game.Data.RegimeObj(cr).PbemPlayer = 1
                                Player1Taken = 1
                                game.Data.RegimeObj(cr).AI = False


                            End If
                            If Player2Taken = 0 Then
                                game.Data.RegimeObj(cr).PbemPlayer = 2
                                Player2Taken = 1
                                game.Data.RegimeObj(cr).AI = False
                            End If
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        ' The first build of the screen has to follow the state changes above, because DoStuff
        ' reads the regime AI flags, slots and options directly when drawing labels and buttons.
        Me.DoStuff()

    End Sub
    ''' <summary>
    ''' The arrow keys scroll the description area and mark it for redraw, and Escape acts as the
    ''' back button. Any other key returns a fresh result whose flag was never set.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass

        Dim ReturnObj As WindowReturnClass
        ReturnObj = New WindowReturnClass

        If nr = VK_DOWN Then
            Me.SubPartList(Me.SubpartNr(Me.TempText)).ShiftDown()
            Me.SubPartFlag(Me.SubpartNr(Me.TempText)) = True
            ReturnObj.SetFlag(True)
        End If
        If nr = VK_UP Then
            Me.SubPartList(Me.SubpartNr(Me.TempText)).ShiftUp()
            Me.SubPartFlag(Me.SubpartNr(Me.TempText)) = True
            ReturnObj.SetFlag(True)
        End If
        If nr = VK_LEFT Then
            Me.SubPartList(Me.SubpartNr(Me.TempText)).ShiftLeft()
            Me.SubPartFlag(Me.SubpartNr(Me.TempText)) = True
            ReturnObj.SetFlag(True)
        End If
        If nr = VK_RIGHT Then
            Me.SubPartList(Me.SubpartNr(Me.TempText)).ShiftRight()
            Me.SubPartFlag(Me.SubpartNr(Me.TempText)) = True
            ReturnObj.SetFlag(True)
        End If

        If nr = VK_ESCAPE Then
            ' Escape becomes a click one pixel inside the back button. HandleMouseClick tests
            ' bounds with a strict greater-than, so a click exactly on the corner would miss.
            ' Whatever the back case returns is passed on with its flag forced to True.
            ReturnObj = Me.HandleMouseClick(Me.SubPartX(Me.SubpartNr(Me.cancelID)) + 1, Me.SubPartY(Me.SubpartNr(Me.cancelID)) + 1, 1)
            ReturnObj.SetFlag(True)
            Return ReturnObj
        End If


        Return ReturnObj
    End Function
    ''' <summary>
    ''' Rebuilds the whole screen: removes every control, repaints the background, draws the labels
    ''' onto OwnBitmap and re-adds the controls with fresh IDs. Every click handler that changes a
    ''' setting calls it afterwards, so any new control must be removed at the top and recreated
    ''' below, or its old copy stays on screen.
    ''' </summary>
    Sub DoStuff()
        Dim pbemplayer2somewhere As Boolean = False
        Dim gr As Graphics

        Dim tekst As String
        Dim tekst3 As String
        Dim tekst10 As String
        Dim vars() As String
        Dim xposcombo As Integer

        Dim sizeF As SizeF
        sizeF = New SizeF


        Dim pass2 As String
        ' The password text is captured before its control is removed and fed into the new input
        ' further down. Without this, every redraw during challenge setup would wipe what the user
        ' typed.
        If pass > 0 Then
            pass2 = Me.SubPartList(Me.SubpartNr(pass)).GetText
        End If

        ' Only pass and title are set back to 0 after removal. The other fields keep their earlier
        ' ID until they are reassigned below.
        If pass > 0 Then
            Me.RemoveSubPart(pass)
            pass = 0
        End If
        If title > 0 Then
            Me.RemoveSubPart(title)
            title = 0
        End If
        ' passText, TempText2 and the varitext entries are removed only when positive, and nothing
        ' in this method assigns them.
        If passText > 0 Then Me.RemoveSubPart(passText)
        If TempText > 0 Then Me.RemoveSubPart(TempText)
        If TempText2 > 0 Then Me.RemoveSubPart(TempText2)
        If BStartGameID > 0 Then Me.RemoveSubPart(BStartGameID)
        If Bstartgame2id > 0 Then Me.RemoveSubPart(Bstartgame2id)
        If BRandomID > 0 Then Me.RemoveSubPart(BRandomID)
        If BLoadGameID > 0 Then Me.RemoveSubPart(BLoadGameID)
        If BEditorID > 0 Then Me.RemoveSubPart(BEditorID)
        If BSimpleId > 0 Then Me.RemoveSubPart(BSimpleId)
        If BEditorIDb > 0 Then Me.RemoveSubPart(BEditorIDb)
        If BSimpleIdb > 0 Then Me.RemoveSubPart(BSimpleIdb)
        If opt1 > 0 Then Me.RemoveSubPart(opt1)
        If txt1 > 0 Then Me.RemoveSubPart(txt1)
        If opt2 > 0 Then Me.RemoveSubPart(opt2)
        If txt2 > 0 Then Me.RemoveSubPart(txt2)
        If opt3 > 0 Then Me.RemoveSubPart(opt3)
        If txt3 > 0 Then Me.RemoveSubPart(txt3)
        If opt4 > 0 Then Me.RemoveSubPart(opt4)
        If txt4 > 0 Then Me.RemoveSubPart(txt4)
        If opt5 > 0 Then Me.RemoveSubPart(opt5)
        If txt5 > 0 Then Me.RemoveSubPart(txt5)
        If opt6 > 0 Then Me.RemoveSubPart(opt6)
        If txt6 > 0 Then Me.RemoveSubPart(txt6)
        If opt7 > 0 Then Me.RemoveSubPart(opt7)
        If txt7 > 0 Then Me.RemoveSubPart(txt7)
        If opt8 > 0 Then Me.RemoveSubPart(opt8)
        If txt8 > 0 Then Me.RemoveSubPart(txt8)
        If opt9 > 0 Then Me.RemoveSubPart(opt9)
        If txt9 > 0 Then Me.RemoveSubPart(txt9)
        If opt10 > 0 Then Me.RemoveSubPart(opt10)
        ' All twelve variant radios are removed whether or not their slot is used, because the
        ' loop below reassigns only used slots.
        For g As Integer = 0 To 11
            If vari(g) > 0 Then Me.RemoveSubPart(vari(g))
            If varitext(g) > 0 Then Me.RemoveSubPart(varitext(g))
        Next


        If cancelID > 0 Then Me.RemoveSubPart(cancelID)

        ' Clearing the mouse regions drops the designer-name hover area, which is added again
        ' below only when a designer is set.
        Me.ClearMouse()

        ' The background is reset before anything is drawn. The text drawn with gr lands on
        ' OwnBitmap, and the controls added afterwards draw on top of it.
        Me.NewBackGroundAndClearAll(1024, 768, game.BACKGROUND1BRADATRO)

        ' A new Graphics object over OwnBitmap is created on each call and disposed at the end,
        ' with anti-aliased shapes and text.
        gr = System.Drawing.Graphics.FromImage(Me.OwnBitmap)
        gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        gr.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        gr.TextContrast = 1

        ' While making a challenge, the scenario name is replaced by an editable title input
        ' seeded from PbemTitle, which handleTimer keeps current. In every other phase the name is
        ' drawn as fixed upper-case text.
        If game.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge Then
            DrawMod.DrawTextColouredBradatro(gr, "SCENARIO:", game.BradatroFont1, 175, 27, Color.White, False)
            Me.title = Me.AddSubPart(New InputTextClass(game.EditObj.PbemTitle, game.BradatroFont4, 200, 20, False, 50, True, 50), 320, 34, 200, 20, 0)
        Else

            DrawMod.DrawTextColouredBradatro(gr, "SCENARIO:", game.BradatroFont1, 175, 27, Color.White, False)
            DrawMod.DrawTextColouredBradatro(gr, UCase(game.Data.Name), game.BradatroFont2, 315, 27, Color.White, False)
        End If


        ' The designer line is right-aligned: it is measured with a 19-pixel Arial Black font and
        ' placed to end near x 950. A width of 180 gives a start at x 770, with the names drawn 50
        ' pixels further right after "by:". The measured box is also registered as a tooltip area.
        If Len(game.Data.Designer) < 1 Then
            tekst = ""
        Else
            tekst = game.Data.Designer
            If Len(game.Data.Designer2) > 0 Then tekst = tekst & " & " & game.Data.Designer2

            Using measureFont As New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel)
                sizeF = gr.MeasureString("by: " & tekst, measureFont)
            End Using

            xposcombo = 950 - sizeF.Width
            DrawMod.DrawTextColouredBradatro(gr, "by:", game.BradatroFont1, xposcombo, 27, Color.White, False)
            DrawMod.DrawTextColouredBradatro(gr, tekst, game.BradatroFont2, xposcombo + 50, 27, Color.White, False)
            Me.AddMouse(New Rectangle(xposcombo, 27, sizeF.Width, sizeF.Height), "", "The name of the designer of this scenario", -1, -1)

            ' The version line sits inside the designer branch, so a scenario with no designer
            ' shows no version even when one is set.
            If game.Data.scenarioVersion.Length > 0 Then
                DrawMod.DrawTextColouredBradatro(gr, "SCN VERSION: ", game.BradatroFont14, 180 + 1, 60 + 5, Color.FromArgb(255, 220 + 20, 220 + 20, 220 + 20), False)
                DrawMod.DrawTextColouredBradatro(gr, game.Data.scenarioVersion.ToUpper, game.BradatroFont14, 180 + 80, 60 + 5, Color.FromArgb(255, 220, 220, 220), False)
            End If

        End If

        DrawMod.DrawBlock(gr, 180, 60, 775, 3, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)


        Dim mybitmap2 As Bitmap = BitmapStore.GetBitmap(game.LOGOFLATTINY, 0)
        DrawMod.DrawSimple(gr, mybitmap2, 20, 21)

        ' Only non-campaign scenarios (CampaignRoom = -1) show the framed minimap at (620,458).
        ' Without it the description area below is widened to fill the space.
        If game.Data.CampaignRoom = -1 Then
            DrawMod.DrawSimple(gr, game.EditObj.MiniMap, 800 - 180, 700 - 242)
            DrawMod.DrawBlockGradient2(gr, 800 - 180, 700 - 242, 299, 214, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, gr, 800 - 180, 700 - 242, 300, 215, -1, -1)
            DrawMod.DrawTextColouredBradatro(gr, "MAP", game.BradatroFont4, 800 - 170, 437, Color.White, False)
        End If

        xposcombo = 490 + game.EditObj.MiniMap.Width



        ' The AI block appears only when the scenario uses AI, allows AI advice and has at least
        ' one regime. The header differs between UseAI 1 and 2. Regime 0 is read as representative
        ' because opt4 and opt6 write the same value to every regime.
        If game.Data.UseAI >= 1 And game.Data.NoAIAdvice = False _
        And game.Data.RegimeCounter > -1 Then
            If game.Data.UseAI = 1 Then DrawMod.DrawTextColouredBradatro(gr, "AI (DC1) SETTINGS", game.BradatroFont1, 90, 120, Color.White, False)
            If game.Data.UseAI = 2 Then DrawMod.DrawTextColouredBradatro(gr, "AI SETTINGS", game.BradatroFont1, 90, 120, Color.White, False)
            DrawMod.DrawBlock(gr, 90, 150, 250, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, game.BradatroCol3.A)
            DrawMod.DrawBlockGradient2(gr, 140, 158, 199, 79, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, gr, 140, 158, 200, 80, -1, -1)

            ' The difficulty label reads AIHelpStrategic for Product 6 (tiers 0, 50, 100, 150,
            ' 200) and AIHelpMove otherwise (0, 20, 30, 40, 50). These are the values the opt6
            ' click cycles through, and any other value draws no label.
            If game.Data.Product = 6 Then
                If game.Data.RegimeObj(0).AIHelpStrategic = 0 Then
                    DrawMod.DrawTextColouredBradatro(gr, "NORMAL AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                ElseIf game.Data.RegimeObj(0).AIHelpStrategic = 50 Then
                    DrawMod.DrawTextColouredBradatro(gr, "CHALLENGING AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                ElseIf game.Data.RegimeObj(0).AIHelpStrategic = 100 Then
                    DrawMod.DrawTextColouredBradatro(gr, "HARD AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                ElseIf game.Data.RegimeObj(0).AIHelpStrategic = 150 Then
                    DrawMod.DrawTextColouredBradatro(gr, "VERY HARD AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                ElseIf game.Data.RegimeObj(0).AIHelpStrategic = 200 Then
                    DrawMod.DrawTextColouredBradatro(gr, "SUPER HARD AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                End If
            Else
                If game.Data.RegimeObj(0).AIHelpMove = 0 Then
                    DrawMod.DrawTextColouredBradatro(gr, "NORMAL AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                ElseIf game.Data.RegimeObj(0).AIHelpMove = 20 Then
                    DrawMod.DrawTextColouredBradatro(gr, "CHALLENGING AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                ElseIf game.Data.RegimeObj(0).AIHelpMove = 30 Then
                    DrawMod.DrawTextColouredBradatro(gr, "HARD AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                ElseIf game.Data.RegimeObj(0).AIHelpMove = 40 Then
                    DrawMod.DrawTextColouredBradatro(gr, "VERY HARD AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                ElseIf game.Data.RegimeObj(0).AIHelpMove = 50 Then
                    DrawMod.DrawTextColouredBradatro(gr, "SUPER HARD AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                End If
            End If
            ' Arrow buttons that cycle the difficulty (opt6) and the AI speed (opt4) for every
            ' regime at once.
            opt6 = Me.AddSubPart(New BradatroButtonPartClass(game.MARCARROW, 0, "", Me.OwnBitmap, 90, 162, 0, 35), 90, 162, 35, 35, 1)
            opt4 = Me.AddSubPart(New BradatroButtonPartClass(game.MARCARROW, 0, "", Me.OwnBitmap, 90, 202, 0, 35), 90, 202, 35, 35, 1)
            ' Speed label: ProdBonus 0 is fast, any other value up to 100 (negatives included) is
            ' normal, up to 250 is slow, and anything above 250 draws no label.
            If game.Data.RegimeObj(0).ProdBonus = 0 Then
                DrawMod.DrawTextColouredBradatro(gr, "FAST AI SPEED", game.BradatroFont5, 150, 207, Color.White, False)
            ElseIf game.Data.RegimeObj(0).ProdBonus <= 100 Then
                DrawMod.DrawTextColouredBradatro(gr, "NORMAL AI SPEED", game.BradatroFont5, 150, 207, Color.White, False)
            ElseIf game.Data.RegimeObj(0).ProdBonus <= 250 Then
                DrawMod.DrawTextColouredBradatro(gr, "SLOW AI SPEED", game.BradatroFont5, 150, 207, Color.White, False)
            End If
        End If

        ' Three framed gradient boxes at x 420, 620 and 820 form the backdrop for the option
        ' column and the two variant columns.
        DrawMod.DrawTextColouredBradatro(gr, "SETTINGS", game.BradatroFont1, 370, 120, Color.White, False)
        DrawMod.DrawBlock(gr, 370, 150, 600, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, game.BradatroCol3.A)
        DrawMod.DrawBlockGradient2(gr, 420, 158, 144, 239, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, gr, 420, 158, 145, 240, -1, -1)

        DrawMod.DrawBlockGradient2(gr, 620, 158, 144, 239, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, gr, 620, 158, 145, 240, -1, -1)

        DrawMod.DrawBlockGradient2(gr, 820, 158, 144, 239, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, gr, 820, 158, 145, 240, -1, -1)

        ' The edit buttons exist only outside PBEM setup and only when the full editor is not
        ' blocked for this session.
        If game.EditObj.PbemGameSetup = PbemGameSetupPhase.None And game.EditorBlock = False Then


            If game.Data.SimpleEditor = True And pbemplayer2somewhere Then
                BEditorIDb = Me.AddSubPart(New TextButtonPartClass("EDIT", 70, "", Me.OwnBitmap, 140, 718, True, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 140, 718, 70, 35, 1)

            Else
                Me.BEditorID = Me.AddSubPart(New TextButtonPartClass("EDIT", 70, "", Me.OwnBitmap, 140, 718, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 140, 718, 70, 35, 1)


            End If
        End If
        If game.EditObj.PbemGameSetup = PbemGameSetupPhase.None AndAlso game.EditorBlockSimple = False Then

            ' The active simple-editor button needs a scenario marked for the simple editor or
            ' super-admin rights. Otherwise the alternate BSimpleIdb form is shown, which no click
            ' case handles.
            If game.Data.SimpleEditor = True Or game.SuperAdminRights = True Then
                Me.BSimpleId = Me.AddSubPart(New TextButtonPartClass("SIMPLE EDITOR", 140, "", Me.OwnBitmap, 800 - 560, 718, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 800 - 560, 718, 140, 35, 1)
            Else
                Me.BSimpleIdb = Me.AddSubPart(New TextButtonPartClass("SIMPLE EDITOR", 140, "", Me.OwnBitmap, 800 - 560, 718, True, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 800 - 560, 718, 140, 35, 1)

            End If
        End If


        ' The bottom row depends on state. With no regimes only the back button appears. Outside
        ' PBEM it gets START, and while playing a PBEM turn it gets START PBEM++.
        If game.Data.RegimeCounter = -1 Then

            Me.cancelID = Me.AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "", Me.OwnBitmap, 20, 718, 0, 35), 20, 718, 35, 35, 1)

        ElseIf game.EditObj.PbemGameSetup = PbemGameSetupPhase.None Then
            Me.cancelID = Me.AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "", Me.OwnBitmap, 20, 718, 0, 35), 20, 718, 35, 35, 1)

            BStartGameID = Me.AddSubPart(New TextButtonPartClass("START", 120, "", Me.OwnBitmap, 800, 710, False, False, 50, 13, game.BradatroFont1, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 800, 710, 120, 50, 1)

        ElseIf game.EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then

            Me.cancelID = Me.AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "", Me.OwnBitmap, 20, 710, 0, 35), 20, 710, 35, 35, 1)
            BStartGameID = Me.AddSubPart(New TextButtonPartClass("START PBEM++", 240, "", Me.OwnBitmap, 800 - 120, 710, False, False, 50, 13, game.BradatroFont1, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 800 - 120, 710, 240, 50, 1)
        ElseIf game.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge Then
            ' While making a challenge, the bottom row holds the optional password input and the
            ' back button. CHALLENGE is enabled only when awake humans fill both PbemPlayer 1 and
            ' PbemPlayer 2.
            DrawMod.DrawTextColouredBradatro(gr, "Optional", game.BradatroFont4, 310, 714, Color.White, False)
            DrawMod.DrawTextColouredBradatro(gr, "Password:", game.BradatroFont4, 310, 730, Color.White, False)


            If IsNothing(pass2) Then pass2 = ""
            Me.pass = Me.AddSubPart(New InputTextClass(pass2, game.BradatroFont4, 240, 36, False, 20, True, 50), 400, 714, 240, 36, 0)

            Me.cancelID = Me.AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "", Me.OwnBitmap, 20, 710, 0, 35), 20, 710, 35, 35, 1)
            ' fu and fi start at 0 on every call and mark whether each of the two PBEM sides has
            ' an awake human holder.
            Dim fu As Integer
            Dim fi As Integer
            For cr As Integer = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(cr).AI = False And game.Data.RegimeObj(cr).Sleep = False Then
                    If game.Data.RegimeObj(cr).PbemPlayer = 1 Then fu = 1
                    If game.Data.RegimeObj(cr).PbemPlayer = 2 Then fi = 1
                End If
            Next

            If fu = 1 And fi = 1 Then
                BStartGameID = Me.AddSubPart(New TextButtonPartClass("CHALLENGE", 240, "", Me.OwnBitmap, 800 - 120, 710, False, False, 50, 13, game.BradatroFont1, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 800 - 120, 710, 240, 50, 1)
            Else
                Bstartgame2id = Me.AddSubPart(New TextButtonPartClass("CHALLENGE", 240, "", Me.OwnBitmap, 800 - 120, 710, True, False, 50, 13, game.BradatroFont1, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 800 - 120, 710, 240, 50, 1)
            End If
        ElseIf game.EditObj.PbemGameSetup = PbemGameSetupPhase.Inspecting Then
            ' Inspecting a received challenge offers only the back button, and every setting click
            ' below is ignored in that phase.
            Me.cancelID = Me.AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "", Me.OwnBitmap, 20, 710, 0, 35), 20, 710, 35, 35, 1)
        End If
        ' The description area is 440 pixels wide beside the minimap, or 740 pixels when the
        ' minimap is not drawn. It is always 251 pixels tall at (140,440).
        If game.Data.CampaignRoom = -1 Then

            Me.TempText = Me.AddSubPart(New TextAreaClass2(game, 440, 12, game.BradatroFont8, game.Data.Description, 17, Me.OwnBitmap, 140, 440, False, False, 0, False, 0, 0, 0, 0, True, True, False, True, False, False), 140, 440, 440, 251, 0)
        Else
            Me.TempText = Me.AddSubPart(New TextAreaClass2(game, (920 - 180), 12, game.BradatroFont8, game.Data.Description, 17, Me.OwnBitmap, 140, 440, False, False, 0, False, 0, 0, 0, 0, True, True, False, True, False, False), 140, 440, (920 - 180), 251, 0)
        End If



        ' The opponents list appears only when players may choose sides. doregimelist builds it,
        ' or refreshes it when it already exists.
        If game.Data.NoPlayChoice = False Then

            DrawMod.DrawTextColouredBradatro(gr, "OPPONENTS", game.BradatroFont1, 90, 245, Color.White, False)
            DrawMod.DrawBlock(gr, 90, 275, 250, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, game.BradatroCol3.A)
            Me.doregimelist()
        End If

        'rows of options for all 
        Me.opt1 = Me.AddSubPart(New BradatroRadioPartClass(0, game.Data.FOWOn, "", Me.OwnBitmap, 380, 168, False), 380, 168, 35, 35, 1)

        ' The option rows sit on a 40-pixel grid starting at y 168: fog 168, passwords 208, PBEM
        ' 248, hide AI moves 288, shroud 328 and shroud peek 368. Each label is drawn 8 pixels
        ' lower, beside its radio.
        DrawMod.DrawTextColouredBradatro(gr, "FOG OF WAR", game.BradatroFont5, 430, 176, Color.White, False)

        ' In any PBEM phase, passwords are forced off and their row is not drawn, so only the
        ' separate challenge password applies there.
        If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.None Then
            game.Data.PasswordsOn = False
        Else

            Me.opt3 = Me.AddSubPart(New BradatroRadioPartClass(0, game.Data.PasswordsOn, "", Me.OwnBitmap, 380, 208, False), 380, 208, 35, 35, 1)
            DrawMod.DrawTextColouredBradatro(gr, "PASSWORDS", game.BradatroFont5, 430, 216, Color.White, False)
        End If

        Me.opt5 = Me.AddSubPart(New BradatroRadioPartClass(0, game.Data.PBEM, "", Me.OwnBitmap, 380, 248, False), 380, 248, 35, 35, 1)
        DrawMod.DrawTextColouredBradatro(gr, "PBEM PROTECTION", game.BradatroFont5, 430, 256, Color.White, False)

        ' The shroud and shroud-peek rows are shown only when RuleVar(353) is 0.
        If game.Data.RuleVar(353) = 0 Then
            Me.opt2 = Me.AddSubPart(New BradatroRadioPartClass(0, game.Data.ShrowdOn, "", Me.OwnBitmap, 380, 248 + 40 + 40, False), 380, 248 + 40 + 40, 35, 35, 1)
            DrawMod.DrawTextColouredBradatro(gr, "SHROUD", game.BradatroFont5, 430, 336, Color.White, False)
            Me.opt7 = Me.AddSubPart(New BradatroRadioPartClass(0, game.Data.ShrowdPeek, "", Me.OwnBitmap, 380, 248 + (40 + 40) + 40, False), 380, 248 + (40 + 40) + 40, 35, 35, 1)
            DrawMod.DrawTextColouredBradatro(gr, "SHROUD PEEK", game.BradatroFont5, 430, 376, Color.White, False)

        End If
        Me.opt9 = Me.AddSubPart(New BradatroRadioPartClass(0, game.Data.DontShowAIMove, "", Me.OwnBitmap, 380, 248 + 40, False), 380, 248 + 40, 35, 35, 1)
        DrawMod.DrawTextColouredBradatro(gr, "HIDE AI MOVES", game.BradatroFont5, 430, 296, Color.White, False)

        'pbem++
        Dim CountB As Integer = -1

        ' Variant radios: slots 0-5 go in the column at x 580, and slots 6-11 go at x 780, at y =
        ' 164 + 40 times the position within the column. Slot 8 therefore lands at (780, 244).
        ' Unused slots leave gaps because position follows the slot index.
        For s = 0 To 11

            If game.Data.Variants(s) > -1 Then

                ' A slot name may hold "label,tip". The part before the comma becomes the
                ' upper-case label, and the part after it is handed to the radio. Without a comma
                ' the tip is Nothing, and any text after a second comma is ignored.
                tekst10 = game.Data.GameSlotName(game.Data.Variants(s))
                tekst3 = Nothing
                If InStr(tekst10, ",") > 0 Then
                    vars = tekst10.Split(",")
                    tekst10 = vars(0)
                    tekst3 = vars(1)
                End If

                ' The radio is checked only when GameSlot is above 0. Both -1 (set from challenge
                ' data) and 0 (set by an untick) show as unchecked.
                If s <= 5 Then
                    If game.Data.GameSlot(game.Data.Variants(s)) <= 0 Then
                        vari(s) = Me.AddSubPart(New BradatroRadioPartClass(0, False, tekst3, Me.OwnBitmap, 580, 164 + (s) * 40, False), 580, 164 + (s) * 40, 35, 35, 1)

                    Else
                        vari(s) = Me.AddSubPart(New BradatroRadioPartClass(0, True, tekst3, Me.OwnBitmap, 580, 164 + (s) * 40, False), 580, 164 + (s) * 40, 35, 35, 1)
                    End If


                    DrawMod.DrawTextColouredBradatro(gr, UCase(tekst10), game.BradatroFont5, 580 + 50, 164 + (s * 40) + 12, Color.White, False)
                Else
                    If game.Data.GameSlot(game.Data.Variants(s)) <= 0 Then
                        vari(s) = Me.AddSubPart(New BradatroRadioPartClass(0, False, tekst3, Me.OwnBitmap, 780, 164 + ((s - 6) * 40), False), 780, 164 + ((s - 6) * 40), 35, 35, 1)

                    Else
                        vari(s) = Me.AddSubPart(New BradatroRadioPartClass(0, True, tekst3, Me.OwnBitmap, 780, 164 + ((s - 6) * 40), False), 780, 164 + ((s - 6) * 40), 35, 35, 1)
                    End If
                    ' The right-column labels are offset 8 pixels down, against 12 in the left
                    ' column.
                    DrawMod.DrawTextColouredBradatro(gr, UCase(tekst10), game.BradatroFont5, 780 + 50, 164 + ((s - 6) * 40) + 8, Color.White, False)

                End If
            End If
        Next
        ' The Graphics object is disposed here because a new one is created from OwnBitmap on
        ' every call.
        gr.Dispose()
    End Sub

    ''' <summary>
    ''' Runs on the window timer. It forwards the buffered keystrokes into whichever text input is
    ''' selected, copies the title text into PbemTitle and clears the buffer on every tick, so no
    ''' text is applied twice.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim ReturnObj As WindowReturnClass
        ReturnObj = New WindowReturnClass

        If Not IsNothing(game.EditObj.TextInputString) Then
            If game.EditObj.TextInputString.Length > 0 Then
                ' pass and title are 0 when absent, and selectedid is -1 until one of them is
                ' clicked, so nothing is forwarded outside challenge setup.
                If selectedid = pass Then
                    Me.SubPartList(Me.SubpartNr(selectedid)).Refresh(game.EditObj.TextInputString)
                    Me.SubPartFlag(Me.SubpartNr(selectedid)) = True
                End If
                If selectedid = title Then
                    Me.SubPartList(Me.SubpartNr(selectedid)).Refresh(game.EditObj.TextInputString)
                    Me.SubPartFlag(Me.SubpartNr(selectedid)) = True
                End If
                ReturnObj.SetFlag(True)
            End If

        End If
        ' Copying on every tick keeps PbemTitle current for the next DoStuff rebuild and for the
        ' 4-50 character check when the challenge is issued.
        If title > 0 Then
            game.EditObj.PbemTitle = Me.SubPartList(Me.SubpartNr(title)).GetText
        End If
        ' The buffer is cleared even when no input is selected, so keys typed before clicking an
        ' input are dropped.
        game.EditObj.TextInputString = ""
        Return ReturnObj
    End Function




    ''' <summary>
    ''' Builds the opponents list from awake regimes only. Each row stores the regime index as its
    ''' data and a role label as its second column. The list control is created once at (90,285) and
    ''' later refreshed in place.
    ''' </summary>
    Sub doregimelist()
        Dim newid As Integer
        Dim i As Integer
        Dim a As Integer
        Dim tekst As String
        Dim regimeTekst As String

        If game.Data.NoPlayChoice = False Then
            Dim coolindex As Integer = -1

            a = -1

            RegimeListObj = New ListClass
            If game.Data.RegimeCounter > -1 Then
                For i = 0 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(i).Sleep = False Then
                        a = a + 1
                        tekst = UCase(game.Data.RegimeObj(i).Name)

                        ' coolindex is the row position of detailnr, counted over awake regimes
                        ' only. With regime 0 awake, 1 asleep and 2 awake, detailnr 2 gives row 1.
                        ' It stays -1 when the clicked regime is not listed.
                        If i = detailnr Then coolindex = a

                        If game.Data.RegimeObj(i).Sleep = True Then
                            If game.Data.RegimeObj(i).AI Then
                                regimeTekst = "FIXED AI"
                            Else
                                regimeTekst = "FIXED HUMAN"
                            End If
                        ElseIf game.Data.RegimeObj(i).AI = True Then
                            If game.Data.UseAI >= 1 Then
                                regimeTekst = "AI"
                            ElseIf game.Data.RegimeObj(i).ProdBonus <= 0 Then
                                regimeTekst = "AI"
                            ElseIf game.Data.RegimeObj(i).ProdBonus <= 100 Then
                                regimeTekst = "AI+"
                            Else
                                regimeTekst = "AI++"
                            End If

                        Else
                            regimeTekst = "HUMAN"
                            ' In PBEM phases, humans are labelled by slot: 1 is CHALLENGER and 2
                            ' is OPPONENT. Slot 2 shows as YOU while inspecting, or while playing
                            ' the turn when the user name matches PbemPlayer2 ignoring case.
                            If game.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge Or game.EditObj.PbemGameSetup = PbemGameSetupPhase.Inspecting _
                            Or game.EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then

                                If game.Data.RegimeObj(i).PbemPlayer = 1 Then
                                    regimeTekst = "CHALLENGER"
                                End If
                                If game.Data.RegimeObj(i).PbemPlayer = 2 Then
                                    regimeTekst = "OPPONENT"
                                    If game.EditObj.PbemGameSetup = PbemGameSetupPhase.Inspecting Then


                                        regimeTekst = "YOU"

                                    End If

                                    If game.EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then
                                        If LCase(game.EditObj.PbemUserName) = LCase(game.EditObj.PbemPlayer2) Then
                                            regimeTekst = "YOU"
                                        End If
                                    End If

                                End If
                            End If

                        End If

                        ' The regime index i is the row data, which HandleMouseClick later uses
                        ' directly as a regime index.
                        RegimeListObj.add(tekst, i, regimeTekst, "", "", "", -1, Nothing, -1)
                    End If
                Next
            End If

            ' An existing list is refreshed rather than added again, because DoStuff never removes
            ' RegimeListId. Passing coolindex keeps the last-clicked regime selected.
            If RegimeListId > 0 Then
                Me.SubPartList(Me.SubpartNr(RegimeListId)).Refresh(RegimeListObj, coolindex, "")
                Me.SubPartFlag(Me.SubpartNr(RegimeListId)) = True
            Else
                newid = Me.AddSubPart(New ListSubPartClass(RegimeListObj, 6, 250, -1, game, False, "", False, False, 0, True, 80, False, Me.OwnBitmap, 90, 285, True, Nothing, 16, False, False), 90, 285, 250, 112, 0)
                RegimeListId = newid

            End If

        Else

            ' When players may not choose sides, the list control is removed.
            If RegimeListId > 0 Then
                Me.RemoveSubPart(RegimeListId)
            End If

        End If
    End Sub


    ''' <summary>
    ''' Checks the mouse regions from AddMouse first, and the first hit sets the tip and returns.
    ''' Otherwise every control whose box strictly contains the point is checked, and a later match
    ''' can overwrite an earlier one.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim vars() As String
        Dim i As Integer
        Dim tekst10 As String
        Dim tekst3 As String

        Dim id As Integer
        For id = 0 To Me.MouseCounter
            If x > Me.MouseRect(id).X And x < Me.MouseRect(id).X + Me.MouseRect(id).Width Then
                If y > Me.MouseRect(id).Y And y < Me.MouseRect(id).Y + Me.MouseRect(id).Height Then
                    ' TipButton is raised only when the region's data is positive. The title and
                    ' text are set in either case.
                    If Me.MouseData(id) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = Me.MouseTitle(id)
                    game.EditObj.TipText = Me.MouseText(id)
                    Exit Sub
                End If
            End If
        Next
        Dim xp As Integer
        For xp = 0 To Me.SubPartCounter
            If x > Me.SubPartX(xp) And x < Me.SubPartX(xp) + Me.SubPartW(xp) Then
                If y > Me.SubPartY(xp) And y < Me.SubPartY(xp) + Me.SubPartH(xp) Then
                    ' Variant radios take their tip from the text after the comma in the slot
                    ' name, or a default pointer to the scenario description when there is no
                    ' comma.
                    For i = 0 To 11
                        If Me.SubPartID(xp) = vari(i) Then
                            tekst10 = game.Data.GameSlotName(game.Data.Variants(i))
                            tekst3 = "Please check the scenario description for info on this variant."
                            If InStr(tekst10, ",") > 0 Then
                                vars = tekst10.Split(",")
                                tekst10 = vars(0)
                                tekst3 = vars(1)
                            End If
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = UCase(tekst10)
                            game.EditObj.TipText = tekst3
                        End If
                    Next
                    ' The control ID is compared with the field values in order, and the first
                    ' matching case wins.
                    Select Case Me.SubPartID(xp)
                        Case cancelID
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "BACK"
                            game.EditObj.TipText = "Return to main menu. [ESC] "
                        Case RegimeListId
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "OPPONENTS"
                            game.EditObj.TipText = "Click on a player to toggle it between AI or Human controlled."

                        Case opt1
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "FOG OF WAR"
                            game.EditObj.TipText = "Your units only see nearby enemies and do not have perfect intell on them."
                        Case opt10
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "UNCERTAINTY"
                            game.EditObj.TipText = "Each unit has a hidden combat modifier that will become clear over time."

                        Case opt3
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "PASSWORDS"
                            game.EditObj.TipText = "You have to give a password before you can open your turn." & vbNewLine & "Make sure you do not forget it."

                        Case opt5
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "PBEM PROTECTION"
                            ' The PBEM protection tip differs between normal setup and the PBEM
                            ' phases.
                            If game.EditObj.PbemGameSetup = PbemGameSetupPhase.None Then
                                game.EditObj.TipText = "You can only save the game after ending your turn. " & vbCrLf & "And reloading a savefile is reported as cheating."
                            Else
                                game.EditObj.TipText = "If turned on nobody can save during turn. Essential for competitive play to avoid cheating."
                            End If

                        Case opt4
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "AI SPEED"
                            game.EditObj.TipText = "The slower the AI processes the turn the more it will ponder its move." & vbNewLine & "Which should result in better moves."
                        Case opt9
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "DONT SHOW AI MOVE"
                            game.EditObj.TipText = "Instead of seeing the AI moves when they come in you see a simple wait screen." & vbNewLine & "This increases speed somewhat on single core processors."

                        Case opt6
                            game.EditObj.TipButton = True
                            ' The AI help tip lists regime 0's bonuses. The transfer bonus line is
                            ' added only when RuleVar(976) is below 1 and Product is below 6.
                            game.EditObj.TipTitle = "AI HELP"
                            game.EditObj.TipText = "The AI gets an advantage on you." & vbNewLine & "Current bonuses:" & vbNewLine
                            If game.Data.RegimeCounter > -1 Then
                                game.EditObj.TipText = game.EditObj.TipText & "Movement bonus: " + Trim(Str(game.Data.RegimeObj(0).AIHelpMove)) & "%" & vbNewLine
                                game.EditObj.TipText = game.EditObj.TipText & "Combat bonus: " + Trim(Str(game.Data.RegimeObj(0).AIHelpCombat)) & "%" & vbNewLine
                                If game.Data.RuleVar(976) < 1 And game.Data.Product < 6 Then
                                    game.EditObj.TipText = game.EditObj.TipText & "Transfer bonus: " + Trim(Str(game.Data.RegimeObj(0).AIHelpStrategic)) & "%" & vbNewLine
                                End If
                            End If

                        Case Me.BStartGameID
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "START GAME"
                            game.EditObj.TipText = "Click to start a new game with the settings as specified in this scenario setup screen."

                        Case Me.Bstartgame2id
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "START GAME"
                            game.EditObj.TipText = "Cannot issue challenge if not both a CHALLENGER player" & vbNewLine & "and OPPONENT specified"


                        Case Me.BEditorID
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "EDIT GAME"
                            game.EditObj.TipText = "Click to adjust this scenario in the old complicated editor."

                        Case Me.BSimpleId
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "SIMPLE EDIT GAME"
                            game.EditObj.TipText = "Click to adjust this scenario in the simple editor."
                        ' The description area handles its own hover, with coordinates converted
                        ' to its local space. It is looked up by list position xp rather than
                        ' through SubpartNr.
                        Case Me.TempText
                            Me.SubPartList(xp).HandleToolTip(x - Me.SubPartX(xp), y - Me.SubPartY(xp))

                    End Select

                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Acts on the left button only (b = 1), and only on the first control whose box strictly
    ''' contains the point. Cases that do not return fall through to the variant-toggle loop after
    ''' the Select before returning.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Integer
        Dim i2 As Integer
        Dim ReturnObj As WindowReturnClass
        Dim g As Integer
        Dim e As Integer
        Dim tot As Integer
        Dim c As Integer
        Dim tel As Integer
        Dim CurrentPbemPlayer As Integer

        Dim answer As Integer
        ReturnObj = New WindowReturnClass

        If Me.SubPartCounter > -1 And b = 1 Then
            For i = 0 To Me.SubPartCounter
                If x > Me.SubPartX(i) And x < Me.SubPartX(i) + Me.SubPartW(i) Then
                    If y > Me.SubPartY(i) And y < Me.SubPartY(i) + Me.SubPartH(i) Then
                        Select Case Me.SubPartID(i)
                            Case Me.TempText
                                ' Clicks in the description area are forwarded and return at once,
                                ' skipping the variant check.
                                answer = Me.SubPartList(i).Click(x - Me.SubPartX(i), y - Me.SubPartY(i), 1)
                                Me.SubPartFlag(i) = True
                                ReturnObj.SetFlag(True)
                                Return ReturnObj

                            Case RegimeListId
                                answer = Me.SubPartList(i).Click(x - Me.SubPartX(i), y - Me.SubPartY(i), 1)
                                Me.SubPartFlag(i) = True

                                ' answer -1 means no row was hit. Any other value is the regime
                                ' index stored as the row's data.
                                If answer > -1 Then

                                    ' Nothing about the regimes can change while a received
                                    ' challenge is inspected or played.
                                    If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then

                                        'pbem++ these are the choices of the opponent (and also the challenger)
                                        If game.Data.NoAIAdvice = False Then
                                            detailnr = answer
                                            If Not game.Data.RegimeObj(detailnr).Sleep Then
                                                ' While making a challenge in an AI-capable
                                                ' scenario, clicks cycle a regime: a human in slot 1
                                                ' or below goes to slot 2, a human in slot 2 or
                                                ' above becomes AI with slot 0, and an AI becomes a
                                                ' human in slot 1. The labels thus go CHALLENGER,
                                                ' OPPONENT, AI, CHALLENGER.
                                                If game.Data.UseAI > 0 And game.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge Then

                                                    If game.Data.RegimeObj(detailnr).AI = False And game.Data.RegimeObj(detailnr).PbemPlayer <= 1 Then
                                                        game.Data.RegimeObj(detailnr).PbemPlayer = 2

                                                        game.Data.RegimeObj(detailnr).AI = False
                                                    ElseIf game.Data.RegimeObj(detailnr).AI = False And game.Data.RegimeObj(detailnr).PbemPlayer >= 2 Then
                                                        game.Data.RegimeObj(detailnr).PbemPlayer = 0
                                                        game.Data.RegimeObj(detailnr).AI = True
                                                    ElseIf game.Data.RegimeObj(detailnr).AI = True Then
                                                        game.Data.RegimeObj(detailnr).PbemPlayer = 1
                                                        game.Data.RegimeObj(detailnr).AI = False
                                                    End If
                                                ElseIf game.Data.UseAI > 0 Then
                                                    If game.Data.RegimeObj(detailnr).AI = False Then
                                                        game.Data.RegimeObj(detailnr).AI = True
                                                    ElseIf game.Data.RegimeObj(detailnr).AI = True Then
                                                        game.Data.RegimeObj(detailnr).AI = False
                                                    End If
                                                Else
                                                    If game.Data.RegimeObj(detailnr).AI = False Then
                                                        game.Data.RegimeObj(detailnr).AI = True
                                                        game.Data.RegimeObj(detailnr).ProdBonus = 0

                                                    ElseIf game.Data.RegimeObj(detailnr).AI = True And game.Data.RegimeObj(detailnr).ProdBonus <= 0 Then
                                                        game.Data.RegimeObj(detailnr).AI = True
                                                        game.Data.RegimeObj(detailnr).ProdBonus = 100

                                                    ElseIf game.Data.RegimeObj(detailnr).AI = True And game.Data.RegimeObj(detailnr).ProdBonus <= 100 Then
                                                        game.Data.RegimeObj(detailnr).AI = True
                                                        game.Data.RegimeObj(detailnr).ProdBonus = 250
                                                    Else
                                                        game.Data.RegimeObj(detailnr).AI = False
                                                        game.Data.RegimeObj(detailnr).ProdBonus = 0

                                                    End If
                                                End If

                                                detailnr = answer
                                                ' The list is refreshed so the clicked row keeps its
                                                ' highlight, and then DoStuff rebuilds everything
                                                ' else. DoStuff also runs after the NoAIAdvice
                                                ' message box.
                                                Me.doregimelist()
                                            End If
                                        Else
                                            MsgBox("Scenario is not suitable for playing the AI.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                        End If
                                        Me.DoStuff()
                                    End If
                                End If

                                ReturnObj.SetFlag(True)
                                Return ReturnObj

                            Case Me.cancelID

                                ' In PBEM phases, back records the outcome in the phase value:
                                ' Inspecting returns to None, PlayTurn becomes CancelPlayTurn, and
                                ' every other phase becomes Cancel. Window 55 is then hidden and
                                ' 91 shown.
                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.None Then
                                    If game.EditObj.PbemGameSetup = PbemGameSetupPhase.Inspecting Then
                                        game.EditObj.PbemGameSetup = PbemGameSetupPhase.None

                                    ElseIf game.EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then
                                        game.EditObj.PbemGameSetup = PbemGameSetupPhase.CancelPlayTurn
                                    Else
                                        game.EditObj.PbemGameSetup = PbemGameSetupPhase.Cancel
                                    End If

                                    ReturnObj.AddCommand(WindowCommandClass.CommandType.HideWindow, 55)
                                    ReturnObj.AddCommand(WindowCommandClass.CommandType.UnHideWindow, 91)
                                    ReturnObj.SetFlag(True)
                                    Return ReturnObj
                                Else


                                    'BACK2
                                    game.EditObj.TutMode = False
                                    ' Outside PBEM, back clears the tutorial state and asks for
                                    ' the initial menu before fading to window 12.
                                    game.EditObj.TutStep = 0
                                    game.EditObj.TutOrder = -1
                                    game.EditObj.ShowInitialMenu = True


                                    ReturnObj.AddCommand(WindowCommandClass.CommandType.FadeIntoNewWindow, 12)


                                    ReturnObj.SetFlag(True)
                                    Return ReturnObj
                                End If
                            Case Me.opt1
                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then
                                    ' Fog of war is forced back on while the shroud is on, so it
                                    ' cannot be turned off under a shroud.
                                    game.Data.FOWOn = Not game.Data.FOWOn
                                    If game.Data.ShrowdOn = True Then game.Data.FOWOn = True
                                    Me.DoStuff()
                                    ReturnObj.SetFlag(True)
                                End If
                            Case Me.opt2
                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then
                                    ' The shroud cannot be toggled in random games created with
                                    ' one. Turning it on forces fog of war, and turning it off
                                    ' clears peek. This case issues the window-12 fade command
                                    ' instead of calling DoStuff.
                                    If game.Data.CreatedWithShrowd = False Then
                                        game.Data.ShrowdOn = Not game.Data.ShrowdOn
                                        If game.Data.ShrowdOn = True Then game.Data.FOWOn = True
                                        If game.Data.ShrowdOn = False Then game.Data.ShrowdPeek = False
                                        ReturnObj.AddCommand(WindowCommandClass.CommandType.FadeIntoNewWindow, 12)
                                        ReturnObj.SetFlag(True)
                                    Else
                                        MsgBox("Not possible. This is a random game created with a shroud.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                    End If
                                End If
                            Case Me.opt3
                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then
                                    game.Data.PasswordsOn = Not game.Data.PasswordsOn
                                    Me.DoStuff()
                                    ReturnObj.SetFlag(True)
                                End If
                            Case Me.opt10
                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then
                                    game.Data.UncertaintyOn = Not game.Data.UncertaintyOn
                                    Me.DoStuff()
                                    ReturnObj.SetFlag(True)
                                End If
                            Case Me.opt5
                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then
                                    ' Toggling PBEM protection in either direction always clears
                                    ' TerrorMode.
                                    game.Data.PBEM = Not game.Data.PBEM
                                    game.Data.TerrorMode = False
                                    Me.DoStuff()
                                    ReturnObj.SetFlag(True)
                                End If
                            Case Me.opt4
                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then
                                    ' The speed cycle is keyed on regime 0: 0 goes to 100, 100
                                    ' goes to 250, and any other value goes to 0. The result is
                                    ' written to every regime, humans included.
                                    tot = game.Data.RegimeObj(0).ProdBonus
                                    For player As Integer = 0 To game.Data.RegimeCounter
                                        If tot = 0 Then
                                            game.Data.RegimeObj(player).ProdBonus = 100
                                        ElseIf tot = 100 Then
                                            game.Data.RegimeObj(player).ProdBonus = 250
                                        Else
                                            game.Data.RegimeObj(player).ProdBonus = 0
                                        End If
                                    Next
                                    Me.DoStuff()
                                    ReturnObj.SetFlag(True)
                                End If
                            Case pass
                                ' Selecting an input marks it with Descript "select" and clears
                                ' the other. Both inputs exist together during challenge setup,
                                ' and both are flagged for redraw.
                                selectedid = pass
                                Me.SubPartList(Me.SubpartNr(pass)).Descript = "select"
                                Me.SubPartFlag(Me.SubpartNr(pass)) = True
                                Me.SubPartList(Me.SubpartNr(title)).Descript = ""
                                Me.SubPartFlag(Me.SubpartNr(title)) = True
                                ReturnObj.SetFlag(True)
                                Return ReturnObj
                            Case title
                                selectedid = title
                                Me.SubPartList(Me.SubpartNr(pass)).Descript = ""
                                Me.SubPartFlag(Me.SubpartNr(pass)) = True
                                Me.SubPartList(Me.SubpartNr(title)).Descript = "select"
                                Me.SubPartFlag(Me.SubpartNr(title)) = True
                                ReturnObj.SetFlag(True)
                                Return ReturnObj
                            Case Me.opt6
                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then
                                    ' The difficulty cycle is keyed on regime 0's AIHelpMove.
                                    ' Product 6 steps move/combat/strategic through 15/15/50,
                                    ' 25/25/100, 30/40/150, 35/55/200 and back to 0/0/0. Other
                                    ' products use 20/10/50, 30/20/100, 40/30/150, 50/40/200. A
                                    ' value outside the tiers changes nothing.
                                    tot = game.Data.RegimeObj(0).AIHelpMove

                                    For player As Integer = 0 To game.Data.RegimeCounter
                                        If game.Data.Product = 6 Then

                                            If tot = 0 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 15
                                                game.Data.RegimeObj(player).AIHelpCombat = 15
                                                game.Data.RegimeObj(player).AIHelpStrategic = 50

                                            ElseIf tot = 15 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 25
                                                game.Data.RegimeObj(player).AIHelpCombat = 25
                                                game.Data.RegimeObj(player).AIHelpStrategic = 100

                                            ElseIf tot = 25 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 30
                                                game.Data.RegimeObj(player).AIHelpCombat = 40
                                                game.Data.RegimeObj(player).AIHelpStrategic = 150

                                            ElseIf tot = 30 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 35
                                                game.Data.RegimeObj(player).AIHelpCombat = 55
                                                game.Data.RegimeObj(player).AIHelpStrategic = 200
                                            ElseIf tot = 35 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 0
                                                game.Data.RegimeObj(player).AIHelpCombat = 0
                                                game.Data.RegimeObj(player).AIHelpStrategic = 0

                                            End If
                                        Else

                                            If tot = 0 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 20
                                                game.Data.RegimeObj(player).AIHelpCombat = 10
                                                game.Data.RegimeObj(player).AIHelpStrategic = 50

                                            ElseIf tot = 20 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 30
                                                game.Data.RegimeObj(player).AIHelpCombat = 20
                                                game.Data.RegimeObj(player).AIHelpStrategic = 100

                                            ElseIf tot = 30 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 40
                                                game.Data.RegimeObj(player).AIHelpCombat = 30
                                                game.Data.RegimeObj(player).AIHelpStrategic = 150

                                            ElseIf tot = 40 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 50
                                                game.Data.RegimeObj(player).AIHelpCombat = 40
                                                game.Data.RegimeObj(player).AIHelpStrategic = 200
                                            ElseIf tot = 50 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 0
                                                game.Data.RegimeObj(player).AIHelpCombat = 0
                                                game.Data.RegimeObj(player).AIHelpStrategic = 0

                                            End If

                                        End If

                                    Next
                                    Me.DoStuff()
                                    ReturnObj.SetFlag(True)
                                End If
                            Case Me.opt9


                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then
                                    ' Written to EditObj as well and saved to editobj.txt under
                                    ' AppPath, so the constructor starts from it next time.
                                    game.Data.DontShowAIMove = Not game.Data.DontShowAIMove
                                    game.EditObj.dontShowAImoves = game.Data.DontShowAIMove
                                    game.EditObj.Save(game.AppPath & "editobj.txt")
                                    Me.DoStuff()
                                    ReturnObj.SetFlag(True)
                                End If

                            Case Me.opt7
                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then
                                    ' Peek can only be toggled while the shroud is on.
                                    If game.Data.ShrowdOn = True Then
                                        game.Data.ShrowdPeek = Not game.Data.ShrowdPeek
                                        Me.DoStuff()
                                        ReturnObj.SetFlag(True)
                                    Else
                                        MsgBox("This option can only be activated if map is shrouded.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                    End If
                                End If
                            Case Me.opt8
                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then
                                    ' Terror mode needs PBEM protection on and shows a warning
                                    ' when it is switched on.
                                    If game.Data.PBEM = True Then
                                        game.Data.TerrorMode = Not game.Data.TerrorMode
                                        If game.Data.TerrorMode = True Then
                                            MsgBox("Be warned that you can only play your turn once with Terror Mode on. After it had been opened once it cannot be reopened again. This is a very safe mode, but if anything goes wrong it will ruin your pbem game because it will not allow you to continue play. Be warned if you play with this ultimate protection mode on.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                        End If
                                        Me.DoStuff()
                                        ReturnObj.SetFlag(True)

                                    Else
                                        MsgBox("This terror mode anti cheat option can only be activated if normal Anti Cheat is already on.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                    End If
                                End If

                            Case Me.BStartGameID
                                ' Issuing a challenge covers every phase other than None and
                                ' PlayTurn. The same button starts the game in those two phases.
                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.None And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then 'pbem++

                                    game.EditObj.PbemPrivatePassword = Me.SubPartList(Me.SubpartNr(Me.pass)).GetText()

                                    ' An empty password is allowed, and any other must be 4 to 16
                                    ' characters. "abc" is rejected with a message, and the screen
                                    ' stays as it is.
                                    If game.EditObj.PbemPrivatePassword.Length > 0 Then
                                        If game.EditObj.PbemPrivatePassword.Length < 4 Or game.EditObj.PbemPrivatePassword.Length > 16 Then
                                            MsgBox("Cancelled challenge because when you set password it must be min 4 and max 16 chars.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                            ReturnObj.SetFlag(True)

                                            Return ReturnObj
                                        End If
                                    End If
                                    ' The game title must be 4 to 50 characters, so a three-letter
                                    ' scenario name has to be edited in the title input first.
                                    If game.EditObj.PbemTitle.Length < 4 Or game.EditObj.PbemTitle.Length > 50 Then
                                        MsgBox("Cancelled challenge because name of game must be min 4 and max 50 chars.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                        ReturnObj.SetFlag(True)

                                        Return ReturnObj
                                    End If

                                    ' More than 8 regimes (RegimeCounter above 7) or an attached
                                    ' master file longer than one character cancels the whole
                                    ' setup, not just this click.
                                    If game.Data.RegimeCounter > 7 Or game.Data.MasterFile.Length > 1 Then
                                        MsgBox("Cancelled challenge because more then 8 regimes in scenario or because a masterfile is still attached to scenario.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                        game.EditObj.PbemGameSetup = PbemGameSetupPhase.Cancel
                                        ReturnObj.AddCommand(WindowCommandClass.CommandType.HideWindow, 55)
                                        ReturnObj.AddCommand(WindowCommandClass.CommandType.UnHideWindow, 91)
                                        ReturnObj.SetFlag(True)
                                        Return ReturnObj
                                    End If
                                    ' Awake humans among the first 8 regimes that still have no
                                    ' slot get alternating slots, using the same scheme as the
                                    ' constructor. The counter starts at 0 whatever slots are
                                    ' already taken.
                                    CurrentPbemPlayer = 0

                                    For nr = 0 To Math.Min(7, game.Data.RegimeCounter)
                                        If game.Data.RegimeObj(nr).PbemPlayer <= 0 Then
                                            If game.Data.RegimeObj(nr).AI = False And game.Data.RegimeObj(nr).Sleep = False Then
                                                CurrentPbemPlayer = CurrentPbemPlayer + 1
                                                If CurrentPbemPlayer > 2 Then CurrentPbemPlayer = 1
                                                game.Data.RegimeObj(nr).PbemPlayer = CurrentPbemPlayer
                                            End If


                                        End If
                                    Next

                                    'pbem++
                                    game.EditObj.PbemGameSetup = PbemGameSetupPhase.ChallengeMade
                                    ' The phase is set to ChallengeMade just above, followed by
                                    ' the same hide-55 and show-91 pair as the back button.
                                    ReturnObj.AddCommand(WindowCommandClass.CommandType.HideWindow, 55)
                                    ReturnObj.AddCommand(WindowCommandClass.CommandType.UnHideWindow, 91)
                                    ReturnObj.SetFlag(True)
                                    Return ReturnObj
                                Else


                                    ' Starting a game, outside challenge creation.
                                    tel = 0
                                    ' Outside Product 6, each regime's help values are rebuilt
                                    ' from regime 0's AIHelpMove tier, so combat and strategic
                                    ' always match the move tier. A tier of 30 gives 30/20/100,
                                    ' and a value outside the tiers leaves all three at 0. Human
                                    ' regimes are then zeroed.
                                    If game.Data.Product <> 6 Then
                                        tot = game.Data.RegimeObj(0).AIHelpMove

                                        For player As Integer = 0 To game.Data.RegimeCounter
                                            game.Data.RegimeObj(player).AIHelpMove = 0
                                            game.Data.RegimeObj(player).AIHelpCombat = 0
                                            game.Data.RegimeObj(player).AIHelpStrategic = 0
                                            If tot = 20 Then

                                                game.Data.RegimeObj(player).AIHelpMove = 20
                                                game.Data.RegimeObj(player).AIHelpCombat = 10
                                                game.Data.RegimeObj(player).AIHelpStrategic = 50

                                            ElseIf tot = 30 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 30
                                                game.Data.RegimeObj(player).AIHelpCombat = 20
                                                game.Data.RegimeObj(player).AIHelpStrategic = 100

                                            ElseIf tot = 40 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 40
                                                game.Data.RegimeObj(player).AIHelpCombat = 30
                                                game.Data.RegimeObj(player).AIHelpStrategic = 150

                                            ElseIf tot = 50 Then
                                                game.Data.RegimeObj(player).AIHelpMove = 50
                                                game.Data.RegimeObj(player).AIHelpCombat = 40
                                                game.Data.RegimeObj(player).AIHelpStrategic = 200
                                            End If
                                            If game.Data.RegimeObj(player).AI = False Then
                                                game.Data.RegimeObj(player).AIHelpMove = 0
                                                game.Data.RegimeObj(player).AIHelpCombat = 0
                                                game.Data.RegimeObj(player).AIHelpStrategic = 0

                                            End If
                                        Next

                                    End If


                                    ' For every product, human regimes carry no AI help bonuses
                                    ' into the game.
                                    For player As Integer = 0 To game.Data.RegimeCounter

                                        If game.Data.RegimeObj(player).AI = False Then
                                            game.Data.RegimeObj(player).AIHelpMove = 0
                                            game.Data.RegimeObj(player).AIHelpCombat = 0
                                            game.Data.RegimeObj(player).AIHelpStrategic = 0
                                        End If

                                    Next

                                    ' tel counts AI or sleeping regimes. When it equals
                                    ' RegimeCounter + 1 there is no awake human, so the user is
                                    ' warned and may still continue. Campaign rooms skip the
                                    ' warning.
                                    For r = 0 To game.Data.RegimeCounter

                                        If game.Data.RegimeObj(r).AI Or game.Data.RegimeObj(r).Sleep Then tel = tel + 1
                                    Next
                                    If tel = game.Data.RegimeCounter + 1 And game.Data.CampaignRoom = -1 Then
                                        MsgBox("There must be at least 1 human player", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                        Dim proceedResult As MsgBoxResult

                                        proceedResult = MsgBox("Do you want to proceed anyway?", MsgBoxStyle.YesNo, "Shadow Empire : Planetary Conquest")
                                        If proceedResult = MsgBoxResult.No Then
                                            Return ReturnObj
                                        End If
                                    End If
                                    ' The start is refused while RuleVar(839) is 0, as the message
                                    ' states.
                                    If game.Data.RuleVar(839) = 0 Then
                                        MsgBox("In order to play a scenario in the VR Editor rulevar(839) 'new GUI' must be set to 1.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                        Return ReturnObj
                                    End If

                                    tel = 0
                                    For r = 0 To game.Data.RegimeCounter


                                        If game.Data.RegimeObj(r).AI Then tel = tel + 1
                                    Next
                                    ' With NoAIAdvice set, any regime flagged AI blocks the start,
                                    ' even a sleeping one, since only the AI flag is checked.
                                    If game.Data.NoAIAdvice = True And tel > 0 Then
                                        MsgBox("The scenario creator has allowed no AIs in this scenario. You are not allowed to play for your own good.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                        Return ReturnObj
                                    End If
                                    ' The round is reset. For the selected map, each hex's
                                    ' per-regime memory is set to -1 and its default indexed value
                                    ' to 0 for every regime. The upper bounds MapWidth and
                                    ' MapHeight are inclusive.
                                    game.Data.Round = 0
                                    For c = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                                        For e = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                                            For i2 = 0 To game.Data.RegimeCounter


                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(c, e).LastLT(i2) = -1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(c, e).LastSpr(i2) = -1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(c, e).LastReg(i2) = -1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(c, e)(i2) = 0

                                            Next
                                        Next
                                    Next
                                    ' Non-HQ units have their supply capped at their store
                                    ' capacity. Under Product 6, every unit's SOInterceptFire is
                                    ' set to 33.
                                    For uix As Integer = 0 To game.Data.UnitCounter
                                        If game.Data.UnitObj(uix).IsHQ = False Then
                                            If game.Data.UnitObj(uix).Supply > game.HandyFunctionsObj.UnitSupplyStore(uix, -1) Then game.Data.UnitObj(uix).Supply = game.HandyFunctionsObj.UnitSupplyStore(uix, -1)
                                        End If
                                        If game.Data.Product = 6 Then
                                            game.Data.UnitObj(uix).SOInterceptFire = 33
                                        End If
                                    Next

                                    ' With randoallied set to 1, every regime has relation 1 with
                                    ' itself and AI regimes have relation 1 with each other. Any
                                    ' pair involving a human gets 0: with regime 0 human and 1 and
                                    ' 2 AI, 1-2 is 1 and 0-1 is 0.
                                    If game.EditObj.randoallied = 1 Then
                                        For lk = 0 To game.Data.RegimeCounter
                                            For lk2 = 0 To game.Data.RegimeCounter

                                                If lk = lk2 Then
                                                    game.Data.RegimeObj(lk).RegimeRel(lk2) = 1
                                                ElseIf game.Data.RegimeObj(lk).AI = True And game.Data.RegimeObj(lk2).AI = True Then
                                                    game.Data.RegimeObj(lk).RegimeRel(lk2) = 1
                                                Else
                                                    game.Data.RegimeObj(lk).RegimeRel(lk2) = 0
                                                End If
                                            Next
                                        Next
                                    End If

                                    ' For every turn index from 0 to Turn, the initial recon and
                                    ' zones of control are set and history is cleared.
                                    If game.Data.Turn > -1 Then
                                        For t = 0 To game.Data.Turn
                                            game.ProcessingObj.SetInitialReconAndZOC(t)

                                            game.HandyFunctionsObj.ClearHistory(t)
                                        Next
                                    End If

                                    ' Randomize seeds from the system timer. Rnd returns a value
                                    ' in [0,1), so GameID stays below 100000000.
                                    Randomize()
                                    game.Data.GameID = Rnd() * 100000000
                                    game.HandyFunctionsObj.RedimStats()
                                    game.HandyFunctionsObj.DoResMod()

                                    ' Fades to window 13 and stops the current sound.
                                    ReturnObj.AddCommand(WindowCommandClass.CommandType.FadeIntoNewWindow, 13)
                                    SoundMod.StopWave()
                                End If ' pbem++
                            Case Me.BEditorID
                                ' Opening the full editor is refused while inspecting or playing a
                                ' received challenge.
                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then

                                    ' Order matters in the ordinal corrections. "13th" contains
                                    ' "3th", so the first replacement turns it into "13rd" and the
                                    ' last restores "13th". "23th" becomes "23rd" and stays so,
                                    ' while "11st" and "12nd" become "11th" and "12th".
                                    For g = 0 To game.Data.UnitCounter
                                        game.Data.UnitObj(g).Name = game.Data.UnitObj(g).Name.Replace("3th", "3rd")
                                        game.Data.UnitObj(g).Name = game.Data.UnitObj(g).Name.Replace("11st", "11th")
                                        game.Data.UnitObj(g).Name = game.Data.UnitObj(g).Name.Replace("12nd", "12th")
                                        game.Data.UnitObj(g).Name = game.Data.UnitObj(g).Name.Replace("13rd", "13th")
                                    Next
                                    ' Random games created with a shroud cannot be opened in
                                    ' either editor.
                                    If game.Data.CreatedWithShrowd = False Then

                                        ' The edit password is compared ignoring case, and a wrong
                                        ' answer returns without entering the editor. The local
                                        ' pass hides the pass field inside this block, so the
                                        ' challenge password control is untouched.
                                        If Len(game.Data.EditPass) > 0 Then
                                            Dim pass As String

                                            pass = InputBox("This File is protected by an edit password. Please give it in order to edit it.", "Shadow Empire : Planetary Conquest", "", -1, -1)
                                            If LCase(pass) = LCase(game.Data.EditPass) Then
                                                MsgBox("You are cleared.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                            Else
                                                MsgBox("Wrong Password. You cannot Edit this file", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")

                                                Return ReturnObj
                                            End If
                                        End If

                                        ' Editor state starts at the top-left with no unit
                                        ' selected, and the minimap is rendered again at 200x150
                                        ' before fading to window 2.
                                        game.EditObj.InEditor = True
                                        game.SelectX = 0
                                        game.SelectY = 0
                                        game.EditObj.UnitSelected = -1
                                        game.CornerX = 0
                                        game.CornerY = 0

                                        game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True, False, -1, False, False, -1, False, False, False, -1)

                                        ReturnObj.AddCommand(WindowCommandClass.CommandType.FadeIntoNewWindow, 2)

                                        SoundMod.StopWave()
                                    Else
                                        MsgBox("Not possible. This is a random game created with a shroud.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                    End If
                                End If
                            ' The simple editor follows the same shroud and password checks as the
                            ' full editor but skips the unit-name corrections, then fades to
                            ' window 17.
                            Case Me.BSimpleId

                                If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then
                                    If game.Data.CreatedWithShrowd = False Then
                                        If Len(game.Data.EditPass) > 0 Then
                                            Dim pass As String

                                            pass = InputBox("This File is protected by an edit password. Please give it in order to edit it.", "Shadow Empire : Planetary Conquest", "", -1, -1)
                                            If LCase(pass) = LCase(game.Data.EditPass) Then
                                                MsgBox("You are cleared.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                            Else
                                                MsgBox("Wrong Password. You cannot Edit this file", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")

                                                Return ReturnObj
                                            End If
                                        End If
                                        game.EditObj.InEditor = True
                                        game.SelectX = 0
                                        game.SelectY = 0
                                        game.EditObj.UnitSelected = -1
                                        game.CornerX = 0
                                        game.CornerY = 0

                                        game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True, False, -1, False, False, -1, False, False, False, -1)

                                        ReturnObj.AddCommand(WindowCommandClass.CommandType.FadeIntoNewWindow, 17)

                                        SoundMod.StopWave()
                                    Else
                                        MsgBox("Not possible. This is a random game created with a shroud.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                    End If
                                End If

                        End Select
                        ' After the Select, a click on a variant radio flips its slot, from 0 or
                        ' below to 1 and from above 0 to 0. This is skipped while a received
                        ' challenge is inspected or played.
                        If game.EditObj.PbemGameSetup <> PbemGameSetupPhase.Inspecting And game.EditObj.PbemGameSetup <> PbemGameSetupPhase.PlayTurn Then


                            For g = 0 To 11
                                If Me.SubPartID(i) = vari(g) Then
                                    If game.Data.GameSlot(game.Data.Variants(g)) <= 0 Then
                                        game.Data.GameSlot(game.Data.Variants(g)) = 1

                                    Else
                                        game.Data.GameSlot(game.Data.Variants(g)) = 0
                                    End If
                                    ' A VariantEvent entry above -1 names an event to run for this
                                    ' slot. It receives the slot index g, and the wait cursor is
                                    ' shown while it runs.
                                    If game.Data.VariantEvent(g) > -1 Then
                                        game.FormRef.Cursor = Windows.Forms.Cursors.WaitCursor
                                        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.VariantEvent(g), g, 0, 0, 0, 0, 0, 0, 0, False)
                                        game.FormRef.Cursor = Windows.Forms.Cursors.Default

                                    End If
                                    ' DoStuff redraws the radios so the ticked state reflects the
                                    ' new slot value and any changes the event made.
                                    Me.DoStuff()
                                    ReturnObj.SetFlag(True)

                                End If

                            Next
                        End If
                        ' Every hit on a control returns here, flagged or not, so at most one
                        ' control handles a click.
                        Return ReturnObj
                    End If
                End If
            Next
            ' The point fell outside every control, so nothing needs redrawing.
            ReturnObj.SetFlag(False)
            Return ReturnObj
        End If
        ' Reached for non-left buttons or when the window has no controls.
        ReturnObj.SetFlag(False)
        Return ReturnObj
    End Function

End Class
