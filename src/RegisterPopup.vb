''' <summary>
''' A 600 by 480 popup that collects a username, password, serial code and email for registering
''' with the PBEM++ server, seeded from and written back to game.EditObj. View draws the frame and
''' creates four text inputs and two buttons, keeping the ids that AddSubPart returns in the fields
''' below; the handlers map those ids back to list slots through SubpartNr. Clicking an input marks
''' it selected, and handleTimer then pushes game.EditObj.TextInputString into the selected
''' username, password or email input. The register button copies all four inputs into EditObj, sets
''' a register server command and saves editobj.txt, while the other button or Escape saves and
''' returns command 6,0.
''' </summary>
Public Class RegisterPopup
    Inherits WindowClass
    ''' <summary>
    ''' Sub-part ids returned by AddSubPart in View; HandleMouseClick and HandleToolTip match
    ''' SubPartID against them, so they must be set before either handler runs.
    ''' </summary>
    Dim okid As Integer
    Dim cancelid As Integer
    Dim userid As Integer
    Dim passid As Integer
    Dim serialid As Integer
    Dim emailid As Integer
    ''' <summary>
    ''' Id of the input last clicked; it stays at 0 until a click, and handleTimer routes typed text
    ''' only when it equals userid, passid or emailid.
    ''' </summary>
    Dim selectedid As Integer
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 600, 480, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        ' Built at once so every id field is valid before any input event reaches this window;
        ' View uses the same 600 by 480 size.
        View()
    End Sub

    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)
        Dim q As Integer
        For q = 0 To SubPartCounter
            ' The hit test is strict on all four edges, so for the username box at x 80 to 520, y
            ' 100 to 136, a point on x = 80 misses.
            If x > SubPartX(q) And x < SubPartX(q) + SubPartW(q) AndAlso y > SubPartY(q) And y < SubPartY(q) + SubPartH(q) Then
                ' Only the four inputs set a tip here; the two buttons fall through without
                ' touching EditObj.
                Select Case SubPartID(q)
                    Case userid
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = "USERNAME"
                        game.EditObj.TipText = "Enter a username of choice here."
                    Case passid
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = "PASSWORD"
                        game.EditObj.TipText = "Enter a password of choice here."
                    Case serialid
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = "SERIAL CODE"
                        game.EditObj.TipText = "Your serial code. You cannot change this field."
                    Case emailid
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = "EMAIL"
                        game.EditObj.TipText = "Enter your email adress. This will probably be of use to notify you of new PBEM turns."
                End Select
            End If
        Next
    End Sub

    Public Sub View()
        Dim h As Integer = 480
        Dim w As Integer = 600
        ' View can run again and rebuilds everything, so all sub-parts are cleared and re-added,
        ' giving fresh ids.
        ClearMouse()
        NewBackGroundAndClearAll(w, h)

        Dim gr As Drawing.Graphics = Drawing.Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, gr, 0, 0, w, h)
        ' Cloned after the frame but before the title and labels, so BackBitmap holds only the
        ' frame.
        BackBitmap = DirectCast(OwnBitmap.Clone, Drawing.Bitmap)
        DrawTextColouredBradatro(gr, "REGISTER WITH PBEM++ SERVER", game.BradatroFont1, 98, 27, Color.White)


        DrawTextColouredBradatro(gr, "Username:", game.BradatroFont4, 80, 75, Color.White)
        ' Labels sit at y 75, 155, 235 and 315, each with its 36-pixel input 25 pixels lower, all
        ' at x 80 and 440 wide.
        userid = AddSubPart(New InputTextClass("", game.BradatroFont4, 440, 36, False, 20, True, 50), 80, 100, 440, 36)
        DrawTextColouredBradatro(gr, "Password:", game.BradatroFont4, 80, 155, Color.White)
        passid = AddSubPart(New InputTextClass("", game.BradatroFont4, 440, 36, False, 20, True, 50), 80, 180, 440, 36)
        DrawTextColouredBradatro(gr, "Serial code:", game.BradatroFont4, 80, 235, Color.White)
        serialid = AddSubPart(New InputTextClass("", game.BradatroFont4, 440, 36, True, 19, True, 50), 80, 260, 440, 36)
        DrawTextColouredBradatro(gr, "Email:", game.BradatroFont4, 80, 315, Color.White)
        emailid = AddSubPart(New InputTextClass("", game.BradatroFont4, 440, 36, False, 40, True, 50), 80, 340, 440, 36)
        ' Null values become empty strings so each Refresh below receives a string.
        If IsNothing(game.EditObj.PbemEmail) Then game.EditObj.PbemEmail = ""
        If IsNothing(game.EditObj.PbemPassword) Then game.EditObj.PbemPassword = ""
        If IsNothing(game.EditObj.PbemUserName) Then game.EditObj.PbemUserName = ""
        If IsNothing(game.EditObj.PbemSerial) Then game.EditObj.PbemSerial = ""


        SubPartList(SubpartNr(userid)).Refresh(game.EditObj.PbemUserName)
        SubPartList(SubpartNr(passid)).Refresh(game.EditObj.PbemPassword)
        SubPartList(SubpartNr(serialid)).Refresh(game.EditObj.PbemSerial)
        SubPartList(SubpartNr(emailid)).Refresh(game.EditObj.PbemEmail)

        ' Both buttons are 200 wide at y 410; the first spans x 80 to 280, so it never overlaps
        ' the second starting at 320.
        cancelid = AddSubPart(New TextButtonPartClass("Already Registered user", 200, "Click to go directly to PBEM++ screen for login with an existing account.", OwnBitmap, 80, 410, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 80, 410, 200, 36, 1)
        okid = AddSubPart(New TextButtonPartClass("Register User", 200, "Register with the PBEM++ server if you do not have an existing user account yet.", OwnBitmap, 320, 410, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 320, 410, 200, 36, 1)
        gr.Dispose()

    End Sub


    Public Overrides Function HandleKeyPress(nr As Integer, Optional fromTimer As Boolean = False) As WindowReturnClass
        Dim ReturnValue As New WindowReturnClass
        Try
            If nr = Keys.Escape Then
                ' Escape fakes a click at one pixel inside the cancel button's top-left corner,
                ' (81, 411), which passes the strict hit test in HandleMouseClick.
                ReturnValue = HandleMouseClick(SubPartX(SubpartNr(cancelid)) + 1, SubPartY(SubpartNr(cancelid)) + 1, 1)
                ReturnValue.SetFlag(True)
                Return ReturnValue
            End If
        Catch
        End Try
        Return ReturnValue
    End Function

    Public Overrides Function handleTimer() As WindowReturnClass
        Dim ReturnValue As New WindowReturnClass

        ' With the serial input or no input selected, the text is discarded but the flag is still
        ' set.
        If Not IsNothing(game.EditObj.TextInputString) Then
            If game.EditObj.TextInputString.Length > 0 Then
                If selectedid = userid Then
                    SubPartList(SubpartNr(selectedid)).Refresh(game.EditObj.TextInputString)
                    SubPartFlag(SubpartNr(selectedid)) = True

                ElseIf selectedid = passid Then
                    SubPartList(SubpartNr(passid)).Refresh(game.EditObj.TextInputString)
                    SubPartFlag(SubpartNr(passid)) = True

                ElseIf selectedid = emailid Then
                    SubPartList(SubpartNr(emailid)).Refresh(game.EditObj.TextInputString)
                    SubPartFlag(SubpartNr(emailid)) = True

                End If

                ReturnValue.SetFlag(True)
            End If
        End If
        ' Cleared on every tick, so each piece of pending input is consumed at most once.
        game.EditObj.TextInputString = ""
        Return ReturnValue

    End Function

    Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass
        Dim q As Integer
        Dim ReturnValue As New WindowReturnClass
        ' With no sub-parts at all the click is reported as unhandled.
        If Me.SubPartCounter <= -1 Then ReturnValue.SetFlag(False) : Return ReturnValue
        For q = 0 To SubPartCounter
            If x > SubPartX(q) And x < SubPartX(q) + SubPartW(q) AndAlso y > SubPartY(q) And y < SubPartY(q) + SubPartH(q) Then

                Select Case SubPartID(q)
                    Case cancelid
                        ' Current EditObj values are saved as they are; the input boxes are not
                        ' copied back on this path.
                        game.EditObj.Save("editobj.txt")
                        ReturnValue.AddCommand(6, 0)
                        ReturnValue.SetFlag(True)
                        Return ReturnValue

                    Case okid
                        ' The four inputs are copied before Save so that editobj.txt holds the
                        ' values just entered.
                        game.EditObj.PbemUserName = SubPartList(SubpartNr(userid)).GetText
                        game.EditObj.PbemPassword = SubPartList(SubpartNr(passid)).GetText
                        game.EditObj.PbemSerial = SubPartList(SubpartNr(serialid)).GetText
                        game.EditObj.PbemEmail = SubPartList(SubpartNr(emailid)).GetText
                        game.EditObj.ServerCommand = ServerCommandType.Register
                        game.EditObj.Save("editobj.txt")
                        game.EditObj.PopupValue = 15
                        ReturnValue.AddCommand(5, 14)
                        ReturnValue.SetFlag(True)
                        Return ReturnValue


                    ' Selecting an input sets Descript to "select" on it and clears it on the
                    ' other three, then flags all four so each one redraws its state.
                    Case userid
                        selectedid = userid
                        SubPartList(SubpartNr(userid)).Descript = "select"
                        SubPartList(SubpartNr(serialid)).Descript = ""
                        SubPartList(SubpartNr(passid)).Descript = ""
                        SubPartList(SubpartNr(emailid)).Descript = ""
                        SubPartFlag(SubpartNr(userid)) = True
                        SubPartFlag(SubpartNr(serialid)) = True
                        SubPartFlag(SubpartNr(passid)) = True
                        SubPartFlag(SubpartNr(emailid)) = True
                        ReturnValue.SetFlag(True)
                        Return ReturnValue

                    Case emailid
                        selectedid = emailid
                        SubPartList(SubpartNr(emailid)).Descript = "select"
                        SubPartList(SubpartNr(userid)).Descript = ""
                        SubPartList(SubpartNr(serialid)).Descript = ""
                        SubPartList(SubpartNr(passid)).Descript = ""
                        SubPartFlag(SubpartNr(userid)) = True
                        SubPartFlag(SubpartNr(serialid)) = True
                        SubPartFlag(SubpartNr(passid)) = True
                        SubPartFlag(SubpartNr(emailid)) = True
                        ReturnValue.SetFlag(True)
                        Return ReturnValue

                    Case serialid
                        selectedid = serialid
                        SubPartList(SubpartNr(emailid)).Descript = ""
                        SubPartList(SubpartNr(userid)).Descript = ""
                        SubPartList(SubpartNr(serialid)).Descript = "select"
                        SubPartList(SubpartNr(passid)).Descript = ""
                        SubPartFlag(SubpartNr(userid)) = True
                        SubPartFlag(SubpartNr(serialid)) = True
                        SubPartFlag(SubpartNr(passid)) = True
                        SubPartFlag(SubpartNr(emailid)) = True
                        ReturnValue.SetFlag(True)
                        Return ReturnValue

                    Case passid
                        selectedid = passid
                        SubPartList(SubpartNr(passid)).Descript = "select"
                        SubPartList(SubpartNr(serialid)).Descript = ""
                        SubPartList(SubpartNr(userid)).Descript = ""
                        SubPartList(SubpartNr(emailid)).Descript = ""
                        SubPartFlag(SubpartNr(userid)) = True
                        SubPartFlag(SubpartNr(serialid)) = True
                        SubPartFlag(SubpartNr(passid)) = True
                        SubPartFlag(SubpartNr(emailid)) = True
                        ReturnValue.SetFlag(True)
                        Return ReturnValue
                End Select


            End If
        Next
        ' A click outside every sub-part leaves the popup unchanged and reports false.
        ReturnValue.SetFlag(False)
        Return ReturnValue
    End Function

End Class
