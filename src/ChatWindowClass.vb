''' <summary>
''' Shows a PBEM chat screen with two parts: a scrollable log on the left holding every stored chat
''' message, and a compose panel on the right for posting to the other regime or deleting your own
''' latest post. The constructor fixes sender and recipient once, and ViewMessage then builds every
''' subpart and all static drawing. A post or a delete runs first, and then ViewMessage rebuilds the
''' whole screen so the counts, buttons and status match the new log. Typed text arrives through
''' game.EditObj.TextInputString, which handleTimer feeds into the input box while it is selected.
''' NewMessageText mirrors that box, so the character counter and posting read one copy. A post is
''' capped at ChatTextLimit characters, each regime gets ChatPostLimit posts per round, and the
''' closing buttons report the choice through game.EditObj.AnswerChosen.
''' </summary>
Public Class ChatWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Subpart ids returned by AddSubPart; 0 means the part is not on screen, and ViewMessage
    ''' removes every nonzero id before rebuilding. The ids ending in 2 are the disabled variants
    ''' that replace the post and delete buttons.
    ''' </summary>
    Private okid As Integer
    Private backid As Integer
    Private postid As Integer
    Private postid2 As Integer
    Private deleteid As Integer
    Private delete2id As Integer
    Private TAid As Integer
    Private MessageInputId As Integer
    ''' <summary>
    ''' -1 when nothing is focused; equals MessageInputId while the input box has focus, which gates
    ''' typing, the timer sync and the Ctrl shortcuts.
    ''' </summary>
    Private selectedid As Integer
    ''' <summary>
    ''' Mirror of the input box text, kept within ChatTextLimit, so it survives the full rebuild
    ''' ViewMessage does after a post or delete.
    ''' </summary>
    Private NewMessageText As String
    ''' <summary>
    ''' Result of the last copy, paste, post or delete; it persists across rebuilds until the next
    ''' action overwrites it.
    ''' </summary>
    Private ChatStatusText As String
    ''' <summary>
    ''' Top-left of the character counter, set by ViewMessage; while they are still 0,
    ''' RedrawCharacterCount does nothing.
    ''' </summary>
    Private CharCountX As Integer
    Private CharCountY As Integer
    Private CharCountW As Integer
    Private CharCountH As Integer
    Private Const ChatTextLimit As Integer = 250
    Private Const ChatPostLimit As Integer = 5
    ''' <summary>
    ''' Regime ids, not RegimeObj indexes; FromRegId is the regime whose turn it is and marks [YOU]
    ''' entries and own posts.
    ''' </summary>
    Private ToRegId As Integer
    Private FromRegId As Integer
    Private ToPlayerName As String
    Private FromPlayerName As String

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1200, 700, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        selectedid = -1
        NewMessageText = ""
        ChatStatusText = ""
        CharCountX = 0
        CharCountY = 0
        CharCountW = 240
        CharCountH = 20
        ToRegId = -1
        FromRegId = -1
        ToPlayerName = ""
        FromPlayerName = ""

        ' The regime at index game.Data.Turn is the sender; PbemPlayer = 1 selects PbemPlayer1's
        ' name, and any other value selects PbemPlayer2's.
        Dim fromId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        If game.Data.RegimeObj(game.Data.Turn).PbemPlayer = 1 Then
            FromPlayerName = game.Data.PbemPlayer1 + " (" + game.Data.RegimeObj(game.Data.Turn).Name + ")"
        Else
            FromPlayerName = game.Data.PbemPlayer2 + " (" + game.Data.RegimeObj(game.Data.Turn).Name + ")"
        End If

        Dim toId As Integer
        Dim otherPos As Integer = 0
        ' Only regime slots 0 and 1 are considered: on turn 0 the recipient is slot 1, and on any
        ' other turn it is slot 0 (turn 1 sends to slot 0).
        If game.Data.Turn = 0 Then
            toId = game.Data.RegimeObj(1).id
            otherPos = 1
        Else
            toId = game.Data.RegimeObj(0).id
            otherPos = 0
        End If
        ToRegId = toId
        FromRegId = fromId
        If game.Data.RegimeObj(otherPos).PbemPlayer = 1 Then
            ToPlayerName = game.Data.PbemPlayer1 + " (" + game.Data.RegimeObj(otherPos).Name + ")"
        Else
            ToPlayerName = game.Data.PbemPlayer2 + " (" + game.Data.RegimeObj(otherPos).Name + ")"
        End If
        ' Builds the whole screen at once, so the window is complete before it is first shown.
        ViewMessage()
    End Sub

    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        MyBase.HandleToolTip(x, y)

        ' Subparts are checked before plain mouse regions, and the first hit wins; bounds are
        ' strict, so a point on an edge matches nothing.
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    ' Cleared first so we can tell whether the subpart's own tooltip handler
                    ' claimed the tip; if it did, its tip is kept as is.
                    game.EditObj.TipButton = False
                    SubPartList(i).HandleToolTip(x - SubPartX(i), y - SubPartY(i))
                    If game.EditObj.TipButton = True Then Exit Sub
                    ' If the subpart set no tip itself, its Descript text is used as a plain tip
                    ' with an empty title.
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
        For i As Integer = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    ' Only regions whose MouseData is positive set TipButton, but title and text
                    ' are set for any region hit.
                    If MouseData(i) > 0 Then game.EditObj.TipButton = True
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    Exit Sub
                End If
            End If
        Next i
    End Sub

    Public Sub ViewMessage()
        ' Every old subpart is removed and its id zeroed, so a repeated call (after a post or
        ' delete) never leaves duplicate controls.
        If okid > 0 Then
            RemoveSubPart(okid)
            okid = 0
        End If
        If backid > 0 Then
            RemoveSubPart(backid)
            backid = 0
        End If
        If postid > 0 Then
            RemoveSubPart(postid)
            postid = 0
        End If
        If postid2 > 0 Then
            RemoveSubPart(postid2)
            postid2 = 0
        End If
        If deleteid > 0 Then
            RemoveSubPart(deleteid)
            deleteid = 0
        End If
        If delete2id > 0 Then
            RemoveSubPart(delete2id)
            delete2id = 0
        End If
        If TAid > 0 Then
            RemoveSubPart(TAid)
            TAid = 0
        End If
        If MessageInputId > 0 Then
            RemoveSubPart(MessageInputId)
            MessageInputId = 0
        End If

        Dim w As Integer = 1200
        Dim h As Integer = 700
        NewBackGroundAndClearAll(w, h, -1)
        ' The frame and title are drawn, and BackBitmap is cloned right after, so it holds only
        ' those. The text area gets this background, and later panel drawing is not in it.
        Dim g As Graphics = Graphics.FromImage(ownBitmap)
        DrawMod.DrawMessFrame(ownBitmap, g, 0, 0, w, h, -1)
        DrawMod.DrawTextColouredBradatro(g, "PBEM Chat Console", game.BradatroFont1, 45, 28, Color.White, False)
        DrawMod.DrawBlock(g, 40, 63, w - 80, 2, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
        BackBitmap = ownBitmap.Clone

        Dim leftX As Integer = 50
        Dim leftY As Integer = 100
        Dim leftW As Integer = 660
        Dim leftListLines As Integer = 29
        DrawMod.DrawTextColouredBradatro(g, "Chat message timeline", game.BradatroFont4, leftX, leftY - 25, Color.White, False)
        Dim chatLogText As String = BuildChatLogText()
        ' The height leaves two extra 16-pixel lines beyond the 29 visible ones: 16 * 31 = 496
        ' pixels.
        TAid = AddSubPart(New TextAreaClass2(game, leftW, leftListLines, game.BradatroFont4, chatLogText, 16, BackBitmap, leftX, leftY, False, False, 0, False, 0, 0, 0, 0, True, True, False, True, False, False), leftX, leftY, leftW, 16 * (leftListLines + 2), 0)

        Dim sx As Integer = 760
        Dim sy As Integer = 140
        Dim sw As Integer = 370
        ' A translucent dark panel (alpha 120) sits behind the compose area, 30 pixels wider than
        ' the contents.
        DrawMod.DrawBlock(g, sx - 15, sy - 15, sw + 30, 400, 0, 0, 0, 120)

        DrawMod.DrawTextColouredBradatro(g, "New message", game.BradatroFont3, sx, sy, Color.White, False)

        ' Counted before drawing so the header shows this regime's posts in the current round,
        ' e.g. "Posts this round: 3 / 5".
        Dim postsThisRound As Integer = CountOwnPostsThisRound()
        DrawMod.DrawTextColouredBradatro(g, "From: " + FromPlayerName, game.BradatroFont4, sx, sy + 30, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, "To: " + ToPlayerName, game.BradatroFont4, sx, sy + 55, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, "Round: " + game.Data.Round.ToString + " | Posts this round: " + postsThisRound.ToString + " / " + ChatPostLimit.ToString, game.BradatroFont4, sx, sy + 80, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, "Text", game.BradatroFont4, sx, sy + 120, Color.White, False)

        ' The stored text is trimmed to the limit before it seeds the new input box, so the box
        ' never starts over the limit.
        If IsNothing(NewMessageText) Then NewMessageText = ""
        If NewMessageText.Length > ChatTextLimit Then
            NewMessageText = Left(NewMessageText, ChatTextLimit)
        End If
        MessageInputId = AddSubPart(New InputTextClass3(NewMessageText, game.BradatroFont4, sw, 100, False, ChatTextLimit, False, ChatTextLimit, 4, True, False, False), sx, sy + 145, sw, 100, 0)

        ' Moves the base down so later elements sit below the 100-pixel input box. With sy = 140
        ' the box is at 285 to 385; after sy becomes 204, the counter is at 391, the buttons at
        ' 424 and the status at 484.
        sy += 64
        CharCountX = sx
        CharCountY = sy + 187
        DrawCharacterCount(g)

        ' A positive PbemGameID is the only case where the live post button (postid) is made;
        ' otherwise the disabled postid2 is shown, which HandleMouseClick never acts on.
        If game.Data.PbemGameID > 0 Then
            postid = AddSubPart(New TextButtonPartClass("POST MESSAGE", 190, "Post this message to the PBEM chat log.", ownBitmap, sx, sy + 220, False, False, 40, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), sx, sy + 220, 190, 40, 1)
        Else
            postid2 = AddSubPart(New TextButtonPartClass("POST MESSAGE", 190, "Game is now longer a PBEM++ game or game is over.", ownBitmap, sx, sy + 220, True, False, 40, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), sx, sy + 220, 190, 40, 0)
        End If

        Dim deleteReason As String = ""
        ' The disabled delete variant shows the refusal reason from CanDeleteLastOwnMessage as its
        ' tooltip.
        If CanDeleteLastOwnMessage(deleteReason) Then
            deleteid = AddSubPart(New TextButtonPartClass("DELETE LAST", 160, "Delete your last chat message from this round.", ownBitmap, sx + 210, sy + 220, False, False, 40, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), sx + 210, sy + 220, 160, 40, 1)
        Else
            delete2id = AddSubPart(New TextButtonPartClass("DELETE LAST", 160, deleteReason, ownBitmap, sx + 210, sy + 220, True, False, 40, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), sx + 210, sy + 220, 160, 40, 0)
        End If

        If Not String.IsNullOrWhiteSpace(ChatStatusText) Then
            ' Status text containing "cannot" in any case is drawn in salmon; all other status
            ' text is drawn in light green.
            If InStr(ChatStatusText.ToLower, "cannot") < 1 Then
                DrawMod.DrawTextColouredConsoleMultiline(g, ChatStatusText, game.BradatroFont4, sx, sy + 280, Color.LightGreen, sw, 70, False)
            Else
                DrawMod.DrawTextColouredConsoleMultiline(g, ChatStatusText, game.BradatroFont4, sx, sy + 280, Color.LightSalmon, sw, 70, False)
            End If
        End If

        ' In the end-turn flow there are two choices: BACK sets AnswerChosen 0 and END TURN sets
        ' it 1. Otherwise there is only OKAY, which also sets it to 1.
        If game.EditObj.QuestionText = "ENDTURN" Then
            backid = AddSubPart(New TextButtonPartClass("BACK", 150, "Go to main play screen. Do NOT end the turn.", ownBitmap, 50, h - 50, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 50, h - 50, 150, 30, 1)
            okid = AddSubPart(New TextButtonPartClass("END TURN", 150, "Continue with ending turn.", ownBitmap, CInt(w / 2) - 75, h - 50, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), CInt(w / 2) - 75, h - 50, 150, 30, 1)
        Else
            okid = AddSubPart(New TextButtonPartClass("OKAY", 150, "Go to main play screen.", ownBitmap, CInt(w / 2) - 75, h - 50, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), CInt(w / 2) - 75, h - 50, 150, 30, 1)
        End If

        g.Dispose()
        g = Nothing
    End Sub

    Private Function BuildChatLogText() As String
        Dim t As New System.Text.StringBuilder
        ' Returns placeholder text instead of an empty log when there is no data or chatMesCounter
        ' is below 0 (the counter is the index of the last message).
        If IsNothing(game.Data) = True Then Return "-no game data-"
        If game.Data.chatMesCounter < 0 Then Return "-no PBEM chat messages yet-"

        Try
            Dim i As Integer
            ' Walks from the last index down to 0, so the newest message is shown at the top.
            For i = game.Data.chatMesCounter To 0 Step -1
                Dim fromName As String = GetChatPlayerDisplay(game.Data.chatMesFrom(i), game.Data.chatMesFromPlayer(i), True)
                Dim toName As String = GetChatPlayerDisplay(game.Data.chatMesTo(i), game.Data.chatMesToPlayer(i), False)
                Dim mesText As String = game.Data.chatMesText(i)
                Dim ownInLog As String = ""
                If IsNothing(mesText) = True Then mesText = ""
                If game.Data.chatMesFrom(i) = FromRegId Then ownInLog = " [YOU]"
                ' Each entry is four lines: a header with round, an optional [YOU] tag and sender
                ' => recipient, a blank line, the text, and another blank line.
                t.AppendLine("-------- Round " + game.Data.chatMesRound(i).ToString + ownInLog + " ---- " + fromName + " => " + toName + " -------")
                t.AppendLine("")
                t.AppendLine(mesText)
                t.AppendLine("")
            Next i
        Catch ex As Exception
            t.AppendLine("Chat log read error: " + ex.Message)
        End Try

        Return t.ToString
    End Function

    Private Function GetChatPlayerDisplay(ByVal regId As Integer, ByVal playerName As String, ByVal isFrom As Boolean) As String
        ' A stored player name wins; the regime name is appended only if GetRegimeByID finds the
        ' regime (a result above -1).
        If Not String.IsNullOrWhiteSpace(playerName) Then
            Dim regNr As Integer = game.HandyFunctionsObj.GetRegimeByID(regId)
            If regNr > -1 Then Return playerName + " (" + game.Data.RegimeObj(regNr).Name + ")"
            Return playerName
        End If
        ' With no player name, regime -1 shows as SYSTEM for a sender and ALL for a recipient; any
        ' other id shows as e.g. "Regime 7".
        If regId = -1 Then
            If isFrom = True Then Return "SYSTEM"
            Return "ALL"
        End If
        Return "Regime " + regId.ToString
    End Function

    Private Sub DrawCharacterCount(ByVal g As Graphics)
        If IsNothing(NewMessageText) Then NewMessageText = ""
        ' The black block first erases the old count, so redrawing over the same spot does not
        ' overlap the digits.
        DrawMod.DrawBlock(g, CharCountX - 2, CharCountY - 2, CharCountW, CharCountH, 0, 0, 0, 255)
        DrawMod.DrawTextColouredBradatro(g, NewMessageText.Length.ToString + " / " + ChatTextLimit.ToString + " characters", game.BradatroFont10, CharCountX, CharCountY, Color.LightGray, False)
    End Sub

    Private Sub RedrawCharacterCount()
        ' Skips drawing when ViewMessage has not yet set the counter position, so it never draws
        ' at the origin.
        If CharCountX < 1 Then Exit Sub
        If CharCountY < 1 Then Exit Sub
        Dim g As Graphics = Graphics.FromImage(ownBitmap)
        DrawCharacterCount(g)
        g.Dispose()
        g = Nothing
    End Sub

    ''' <summary>
    ''' Pulls the input box's current text into NewMessageText; if the box holds more than
    ''' ChatTextLimit characters, the text is cut and written back to the box.
    ''' </summary>
    Private Sub SyncMessageInputText()
        If MessageInputId <= 0 Then Exit Sub
        Try
            NewMessageText = SubPartList(SubpartNr(MessageInputId)).GetText
            If IsNothing(NewMessageText) Then NewMessageText = ""
            If NewMessageText.Length > ChatTextLimit Then
                SetMessageInputText(Left(NewMessageText, ChatTextLimit))
            End If
        Catch
            If IsNothing(NewMessageText) Then NewMessageText = ""
        End Try
    End Sub

    ''' <summary>
    ''' Writes text into both the mirror and the input box, cutting it to ChatTextLimit first (a
    ''' 300-character string keeps 250).
    ''' </summary>
    Private Sub SetMessageInputText(ByVal s As String)
        If IsNothing(s) Then s = ""
        If s.Length > ChatTextLimit Then
            s = Left(s, ChatTextLimit)
        End If
        NewMessageText = s
        If MessageInputId <= 0 Then Exit Sub
        Try
            ' The typed path sets OwnText and lets the box apply its own limits; the mirror is
            ' then re-read, so it matches whatever the box kept.
            Dim inputPart As InputTextClass3 = DirectCast(SubPartList(SubpartNr(MessageInputId)), InputTextClass3)
            inputPart.OwnText = NewMessageText
            inputPart.EnforceLimits()
            NewMessageText = inputPart.GetText
            SubPartFlag(SubpartNr(MessageInputId)) = True
        Catch
            ' If the cast or access fails, it falls back to the generic Refresh call; if that
            ' fails too, the box is left unchanged while the mirror still holds the new text.
            Try
                SubPartList(SubpartNr(MessageInputId)).Refresh(NewMessageText)
                SubPartFlag(SubpartNr(MessageInputId)) = True
            Catch
            End Try
        End Try
    End Sub

    Private Sub CopyMessageInputToClipboard()
        Try
            SyncMessageInputText()
            ' An empty input copies nothing and leaves the status text unchanged.
            If Not String.IsNullOrEmpty(NewMessageText) Then
                Clipboard.SetText(NewMessageText)
                ChatStatusText = "Message text copied."
            End If
        Catch ex As Exception
            ChatStatusText = "Could not copy text: " + ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The clipboard text replaces the whole input text rather than being inserted, and it is cut
    ''' to the character limit; an empty clipboard changes nothing.
    ''' </summary>
    Private Sub PasteClipboardIntoMessageInput()
        Try
            Dim clipText As String = ""
            If Clipboard.ContainsText = True Then
                clipText = Clipboard.GetText
            End If
            If String.IsNullOrEmpty(clipText) Then Exit Sub
            SyncMessageInputText()
            SetMessageInputText(clipText)
            RedrawCharacterCount()
        Catch ex As Exception
            ChatStatusText = "Could not paste text: " + ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Scans the whole log and counts entries whose sender is this regime and whose round is the
    ''' current round; an exception returns the partial count so far.
    ''' </summary>
    Private Function CountOwnPostsThisRound() As Integer
        Dim cnt As Integer = 0
        Dim ownRegId As Integer = FromRegId
        If ownRegId < 0 Then Return 0
        If IsNothing(game.Data) = True Then Return 0
        If game.Data.chatMesCounter < 0 Then Return 0

        Try
            Dim i As Integer
            For i = 0 To game.Data.chatMesCounter
                If game.Data.chatMesFrom(i) = ownRegId Then
                    If game.Data.chatMesRound(i) = game.Data.Round Then cnt += 1
                End If
            Next i
        Catch
        End Try
        Return cnt
    End Function

    ''' <summary>
    ''' Only the newest message in the log can be deleted, and only if this regime sent it in the
    ''' current round; reason receives the refusal text, or is emptied on success.
    ''' </summary>
    Private Function CanDeleteLastOwnMessage(ByRef reason As String) As Boolean
        reason = "No message can be deleted."
        If IsNothing(game.Data) = True Then
            reason = "No game data."
            Return False
        End If
        If game.Data.chatMesCounter < 0 Then
            reason = "There are no chat messages."
            Return False
        End If

        Dim ownRegId As Integer = FromRegId
        If ownRegId < 0 Then
            reason = "Could not determine your regime."
            Return False
        End If

        Dim i As Integer = game.Data.chatMesCounter
        Try
            If game.Data.chatMesFrom(i) <> ownRegId Then
                reason = "The last message was not posted by you."
                Return False
            End If
            If game.Data.chatMesRound(i) <> game.Data.Round Then
                reason = "The last message was not posted this round."
                Return False
            End If
        Catch ex As Exception
            reason = "Could not inspect last chat message."
            Return False
        End Try

        reason = ""
        Return True
    End Function

    Private Sub PostChatMessage()
        SyncMessageInputText()
        If IsNothing(NewMessageText) Then NewMessageText = ""

        ' The text is trimmed before the checks, so surrounding spaces neither make a message
        ' non-empty nor count toward the limit.
        Dim mesText As String = NewMessageText.Trim
        If String.IsNullOrWhiteSpace(mesText) Then
            ChatStatusText = "Cannot post an empty message."
            Exit Sub
        End If
        If mesText.Length > ChatTextLimit Then
            ChatStatusText = "Message too long. Limit is " + ChatTextLimit.ToString + " characters."
            Exit Sub
        End If

        Dim ownRegId As Integer = FromRegId
        If ownRegId < 0 Then
            ChatStatusText = "Cannot post message: could not determine your regime."
            Exit Sub
        End If
        ' With ChatPostLimit 5, a regime that already has 5 posts this round is refused, so the
        ' sixth post fails.
        If CountOwnPostsThisRound() >= ChatPostLimit Then
            ChatStatusText = "Cannot post message: post limit reached for this round."
            Exit Sub
        End If

        Try
            ' On success the draft is cleared and focus dropped; the caller's ViewMessage then
            ' rebuilds an empty input box, which must be clicked again before typing.
            game.HandyFunctionsObj.AddChatMes(ownRegId, ToRegId, mesText, "", "")
            NewMessageText = ""
            selectedid = -1
            ChatStatusText = "Message posted."
        Catch ex As Exception
            ChatStatusText = "Could not post message: " + ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Deletion rechecks eligibility, so it cannot remove another regime's message or one from an
    ''' earlier round.
    ''' </summary>
    Private Sub DeleteLastOwnMessage()
        Dim reason As String = ""
        If Not CanDeleteLastOwnMessage(reason) Then
            ChatStatusText = reason
            Exit Sub
        End If
        Dim i As Integer
        Try
            i = game.Data.chatMesCounter
            ' The last slot's fields are blanked and chatMesCounter is decremented, so every loop
            ' bounded by the counter stops before that slot.
            game.Data.chatMesFrom(i) = -1
            game.Data.chatMesFromPlayer(i) = ""
            game.Data.chatMesTo(i) = -1
            game.Data.chatMesToPlayer(i) = ""
            game.Data.chatMesText(i) = ""
            game.Data.chatMesRound(i) = 0
            game.Data.chatMesTurn(i) = 0
            game.Data.chatMesVersion(i) = 0
            game.Data.chatMesCounter -= 1
            ChatStatusText = "Last message deleted."
        Catch ex As Exception
            ChatStatusText = "Could not delete last message: " + ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Runs each tick to route pending typed text into the input box, and redraws the counter when
    ''' the text differs from the start of the tick.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim ret As New WindowReturnClass
        Dim oldInputText As String = NewMessageText
        If IsNothing(oldInputText) Then oldInputText = ""

        If Not IsNothing(game.EditObj.TextInputString) Then
            If game.EditObj.TextInputString.Length > 0 Then
                ' Typed text is handed to the box only while it has focus.
                If selectedid = MessageInputId And MessageInputId > 0 Then
                    SubPartList(SubpartNr(MessageInputId)).Refresh(game.EditObj.TextInputString)
                    SubPartFlag(SubpartNr(MessageInputId)) = True
                    SyncMessageInputText()
                    ret.SetFlag(True)
                End If
            End If
        End If
        ' The pending input is always cleared, so text typed while the box lacks focus is dropped,
        ' not queued.
        game.EditObj.TextInputString = ""

        If selectedid = MessageInputId And MessageInputId > 0 Then
            SyncMessageInputText()
            If NewMessageText <> oldInputText Then
                RedrawCharacterCount()
                ret.SetFlag(True)
            End If
        End If

        Return ret
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim ret As New WindowReturnClass
        ' Ctrl shortcuts work only while the input box has focus: 67 copies, 86 pastes (replacing
        ' the text) and 88 empties the box without copying.
        If selectedid = MessageInputId And MessageInputId > 0 Then
            Dim ctrlPressed As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
            If ctrlPressed = True And nr = 67 Then
                CopyMessageInputToClipboard()
                RedrawCharacterCount()
                ret.SetFlag(True)
                Return ret
            End If
            If ctrlPressed = True And nr = 86 Then
                PasteClipboardIntoMessageInput()
                ret.SetFlag(True)
                Return ret
            End If
            If ctrlPressed = True And nr = 88 Then
                game.EditObj.TextInputString = ""
                SetMessageInputText("")
                RedrawCharacterCount()
                ret.SetFlag(True)
                Return ret
            End If
        End If

        ' Codes 40, 38, 37 and 39 scroll the log text area down, up, left and right whatever has
        ' focus.
        If nr = 40 Then
            If TAid > 0 Then
                SubPartList(SubpartNr(TAid)).ShiftDown()
                SubPartFlag(SubpartNr(TAid)) = True
                ret.SetFlag(True)
            End If
        End If
        If nr = 38 Then
            If TAid > 0 Then
                SubPartList(SubpartNr(TAid)).ShiftUp()
                SubPartFlag(SubpartNr(TAid)) = True
                ret.SetFlag(True)
            End If
        End If
        If nr = 37 Then
            If TAid > 0 Then
                SubPartList(SubpartNr(TAid)).ShiftLeft()
                SubPartFlag(SubpartNr(TAid)) = True
                ret.SetFlag(True)
            End If
        End If
        If nr = 39 Then
            If TAid > 0 Then
                SubPartList(SubpartNr(TAid)).ShiftRight()
                SubPartFlag(SubpartNr(TAid)) = True
                ret.SetFlag(True)
            End If
        End If
        ' Code 27 acts as a click one pixel inside okid (a point on the edge would miss the strict
        ' bounds test). In the end-turn flow okid is END TURN, so this key continues ending the
        ' turn.
        If nr = 27 Then
            If okid > 0 Then
                ret = HandleMouseClick(SubPartX(SubpartNr(okid)) + 1, SubPartY(SubpartNr(okid)) + 1, 1)
                ret.SetFlag(True)
                Return ret
            End If
        End If
        ' Code 32 presses okid the same way, but not while the input box has focus, so typing a
        ' space never closes the window.
        If nr = 32 And okid > 0 And selectedid <> MessageInputId Then
            ret = HandleMouseClick(SubPartX(SubpartNr(okid)) + 1, SubPartY(SubpartNr(okid)) + 1, 1)
            ret.SetFlag(True)
            Return ret
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Key releases change nothing; every branch is empty.
    ''' </summary>
    Public Overrides Function HandleKeyup(ByVal nr As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        If nr = 40 Then
        End If
        If nr = 38 Then
        End If
        If nr = 37 Then
        End If
        If nr = 39 Then
        End If
        Return ret
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        If SubPartCounter > -1 Then
            Dim i As Integer
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    ' Matches by subpart id; the disabled variants (postid2, delete2id) have no
                    ' case, so clicking them does nothing.
                    Select Case SubPartID(i)
                        Case TAid
                            ' Clicking the log removes focus from the input box before passing the
                            ' click on, so typed text stops reaching the box.
                            selectedid = -1
                            SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            SubPartFlag(i) = True
                            ret.SetFlag(True)
                            Return ret
                        Case MessageInputId
                            selectedid = MessageInputId
                            SubPartList(SubpartNr(MessageInputId)).Descript = "select"
                            SubPartFlag(SubpartNr(MessageInputId)) = True
                            ret.SetFlag(True)
                            Return ret
                        ' The action runs first and ViewMessage runs after it, so the rebuilt
                        ' screen shows the new log, post count, button states and status.
                        Case postid
                            PostChatMessage()
                            ViewMessage()
                            ret.SetFlag(True)
                            Return ret
                        Case deleteid
                            DeleteLastOwnMessage()
                            ViewMessage()
                            ret.SetFlag(True)
                            Return ret
                        Case okid
                            ' Both closing buttons return command 6; only AnswerChosen tells END
                            ' TURN/OKAY (1) apart from BACK (0).
                            game.EditObj.AnswerChosen = 1
                            ret.AddCommand(6, 0)
                            ret.SetFlag(True)
                            Return ret
                        Case backid
                            game.EditObj.AnswerChosen = 0
                            ret.AddCommand(6, 0)
                            ret.SetFlag(True)
                            Return ret
                    End Select
                End If
                End If
            Next
            ' A click that hits no handled subpart returns an unset flag.
            ret.SetFlag(False)
            Return ret
        Else
            ret.SetFlag(False)
            Return ret
        End If
    End Function

End Class
