''' <summary>
''' Shows a fixed credits screen: a shadowed title, two scaled logos and two side-by-side text areas
''' filled with role headings and names, plus an OK button. The constructor calls View, which builds
''' the whole screen, and View can be called again because it first removes the parts it created
''' earlier. The ids returned by AddSubPart are kept in fields so that HandleMouseClick can route a
''' click to a text area or to the OK button. HandleToolTip first asks the subparts for a
''' description and only then falls back to the registered mouse regions. Escape, space and the OK
''' button all return to the main window.
''' </summary>
Public Class ATCreditsInfoWindowClass
    Inherits WindowClass


    Dim okid As Integer
    Dim cancelid As Integer
    Dim oktextid As Integer
    Dim Pic1Id As Integer
    ''' <summary>
    ''' Subpart id of the left text area; zero means View has not created it yet.
    ''' </summary>
    Dim TAid As Integer
    Dim Ta2id As Integer


    Dim His As Integer
    Dim Card As Integer
    Dim Unr As Integer
    ''' <summary>
    ''' Calls View straight away, so all subparts exist before the window gets any input.
    ''' </summary>
    Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 880, 680, -1, tGame.BACKGROUND2BRADATRO, True, 0, True)
        View()
    End Sub

    ''' <summary>
    ''' A subpart's own description takes priority over the mouse regions. For example, with the
    ''' pointer at (400,630), inside the OK button's 350..500 by 620..660 area, the tip shows that
    ''' button's Descript and the mouse-region loop is never reached.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim i As Integer
        Dim ii As Integer

        MyBase.HandleToolTip(x, y)

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                ' The bounds are strict, so a point exactly on a part's left or top edge does not
                ' count as a hit.
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        ' The description is requested with coordinates relative to the subpart's
                        ' own top-left corner.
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

        ' This fallback runs only when no subpart returned a non-empty description.
        For ii = 0 To MouseCounter
            If x > MouseRect(ii).X And x < MouseRect(ii).X + MouseRect(ii).Width Then
                If y > MouseRect(ii).Y And y < MouseRect(ii).Y + MouseRect(ii).Height Then
                    ' A region's tip is marked as a button tip only when its MouseData is
                    ' positive, but its title and text are shown in every case.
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
    ''' Rebuilds the entire screen, and it can be called more than once.
    ''' </summary>
    Sub View()

        ' The parts created by an earlier call are removed first, so that a repeated View does not
        ' stack duplicates.
        If cancelid > 0 Then
            RemoveSubPart(cancelid) : cancelid = 0
        End If
        If TAid > 0 Then
            RemoveSubPart(TAid)
        End If
        If Ta2id > 0 Then
            RemoveSubPart(Ta2id)
        End If

        ClearMouse()

        Dim z As Integer
        NewBackGroundAndClearAll(880, 680, game.BACKGROUND2BRADATRO)
        Dim Grh As Graphics = Graphics.FromImage(OwnBitmap)

        ' BackBitmap is cloned before the title and logos are drawn, so the copy given to the text
        ' areas holds only the plain background.
        BackBitmap = OwnBitmap.Clone

        ' The title is drawn twice: first 5 pixels lower in half-transparent black as a shadow,
        ' then in white on top of it.
        DrawTextPridania2(Grh, "CREDITS", New Font("Arial", 54, FontStyle.Underline, GraphicsUnit.Pixel), 300, 65, System.Drawing.Color.FromArgb(128, 0, 0, 0), System.Drawing.Color.FromArgb(128, 0, 0, 0))
        DrawTextPridania2(Grh, "CREDITS", New Font("Arial", 54, FontStyle.Underline, GraphicsUnit.Pixel), 300, 60, System.Drawing.Color.White, System.Drawing.Color.FromArgb(128, 0, 0, 0))

        Dim kop1 As String
        Dim kop2 As String
        Dim hy As Integer
        Dim OtherBitmap As Bitmap

        OtherBitmap = BitmapStore.GetBitmap(game.VRSPLASH)
        ' Scales the logo into a 110 by 110 box above the left column.
        DrawScaled(Grh, OtherBitmap, 168, 30, 110, 110)

        ' Each heading is followed by its names and a blank line, and the leading eol leaves an
        ' empty first line.
        kop2 = kop2 & eol
        kop2 = kop2 & "GAME DESIGN, PROGRAMMING" & eol
        kop2 = kop2 & "Alan Pembrook" & eol & eol
        kop2 = kop2 & "HEX ART GRAPHICS" & eol
        kop2 = kop2 & "Louis Marchand" & eol & eol
        kop2 = kop2 & "TROOPTYPE & LANDSCAPE ILLUSTRATIONS" & eol
        kop2 = kop2 & "Paul Hennig" & eol & eol
        kop2 = kop2 & "COMMANDER PORTRAITS & ILLUSTRATIONS" & eol
        kop2 = kop2 & "Carl Dunmore" & eol & eol
        kop2 = kop2 & "SCENARIO DESIGN" & eol
        kop2 = kop2 & "Alan Pembrook, Ned Lasky" & eol & eol
        kop2 = kop2 & "EXTRA SCENARIO GRAPHICS" & eol
        kop2 = kop2 & "Gavin Pryor" & eol & eol
        kop2 = kop2 & "MANUAL, TUTORIAL AND WIKI WRITING" & eol
        kop2 = kop2 & "Alan Pembrook, Owen Talbot, Dean Morrow" & eol & eol
        kop2 = kop2 & "INTERNAL KESTREL DESIGNS TESTING" & eol
        kop2 = kop2 & "'Stargazer', Klaus Brenner, Ned Lasky, Glen Ashby, Curt Holloway, Nils Berglund, Owen Talbot, Dean Morrow, Wade Corbin, Dieter Voss" & eol & eol

        ' The position (45,156) is passed both to the text area and to AddSubPart, so the two must
        ' change together. The column covers x 45..425 and y 156..588.
        TAid = AddSubPart(New TextAreaClass(game, 380, 26, game.PridaniaFont3, "", False, kop2, DrawMod.TGame.PridaniaColor2, 0, 16, BackBitmap, 45, 156, True), 45, 156, 380, 432)

        OtherBitmap = BitmapStore.GetBitmap(game.MGSPLASH)
        ' The second logo goes above the right column.
        DrawScaled(Grh, OtherBitmap, 590, 30, 110, 110)

        kop1 = kop1 & eol
        kop1 = kop1 & "EXECUTIVE PRODUCER " & eol
        kop1 = kop1 & "Frank Selby " & eol & eol
        kop1 = kop1 & "ASSOCIATE PRODUCER " & eol
        kop1 = kop1 & "Mark Delano " & eol & eol
        kop1 = kop1 & "BOX DESIGN " & eol
        kop1 = kop1 & "Henrik Aldor " & eol & eol
        kop1 = kop1 & "MANUAL EDITING AND CONTENT" & eol
        kop1 = kop1 & "Brent Kilmer, Jory " & eol & eol
        kop1 = kop1 & "HARBOR TESTERS" & eol
        kop1 = kop1 & "Lee Farrow, Ray Dormer, Tim Halvorsen, Otto Reinke, Jim Castor, Hal Brisco, Andre Lemaire, Ivan Norby" & eol & eol
        kop1 = kop1 & "MANUAL DESIGN AND LAYOUT" & eol
        kop1 = kop1 & "Henrik Aldor " & eol & eol
        kop1 = kop1 & "PUBLIC RELATIONS & MARKETING " & eol
        kop1 = kop1 & "Kyle Brannock " & eol & eol
        kop1 = kop1 & "PRODUCTION ASSISTANT " & eol
        kop1 = kop1 & "Simon Eckley " & eol & eol
        kop1 = kop1 & "DIRECTOR OF OPERATIONS AND ACQUISITIONS" & eol
        kop1 = kop1 & "Frank Selby " & eol & eol
        kop1 = kop1 & "MANAGER OF DEALER RELATIONS & BUSINESS DEVELOPMENT" & eol
        kop1 = kop1 & "Arvid Delano" & eol & eol
        kop1 = kop1 & "PRODUCTION ASSISTANT " & eol
        kop1 = kop1 & "Simon Eckley " & eol & eol
        kop1 = kop1 & "LEAD ADMINISTRATION  " & eol
        kop1 = kop1 & "Nora Grange " & eol & eol
        kop1 = kop1 & "DISTRIBUTOR SALES MANAGER " & eol
        kop1 = kop1 & "Len Ogden " & eol & eol
        kop1 = kop1 & "SERIOUS GAMES PROJECT MANAGER " & eol
        kop1 = kop1 & "Brent Kilmer, Frank Selby " & eol & eol
        kop1 = kop1 & "CUSTOMER SUPPORT STAFF " & eol
        kop1 = kop1 & "Jack Selby, Rolf Kamen " & eol & eol
        kop1 = kop1 & "FORUM ADMINISTRATION " & eol
        kop1 = kop1 & "Rolf Kamen, Henrik Aldor, Mark Delano , Frank Selby" & eol & eol
        kop1 = kop1 & "WEB-DATABASE DESIGN & DEVELOPMENT " & eol
        kop1 = kop1 & "Rolf Kamen " & eol & eol
        kop1 = kop1 & "NETWORK AND SYSTEM ADMINISTRATOR " & eol
        kop1 = kop1 & "Rolf Kamen, Frank Selby" & eol & eol
        kop1 = kop1 & "SOCIAL MEDIA MANAGER" & eol
        kop1 = kop1 & "Bart Ellery" & eol & eol
        kop1 = kop1 & "PC SUPPORT AND NETWORK ADMINISTRATOR" & eol
        kop1 = kop1 & "Roger Grange " & eol & eol
        kop1 = kop1 & "QUALITY ASSURANCE LEAD " & eol
        kop1 = kop1 & "Mark Delano " & eol & eol
        kop1 = kop1 & "VERY SPECIAL THANKS " & eol
        kop1 = kop1 & "To our new colleagues at Bluefin Ltd.: RT Garvey, Neil Garvey, Luca Ferrante, Colin Ashe, Sara Bellini, Martin Cole, Dario Santoro." & eol & eol
        kop1 = kop1 & "HARBOR NEXGEN " & eol
        kop1 = kop1 & "Felix Delano, Adam Selby, Evan Selby, Ryan Selby, Tyler Grange, Liam Grange, Caleb Grange, Greta Kamen, Miles Kamen, Walter Pruitt" & eol & eol
        kop1 = kop1 & "OUR STRENGTH " & eol
        ' These last two sentences are appended with no eol between or after them, so they stay in
        ' one paragraph.
        kop1 = kop1 & "We thank God for giving us the ability and strength to complete this project and follow our dream. "
        kop1 = kop1 & "We would also like to thank our families and friends for giving us their non-stop love and support during this project."

        ' Starts at x 455, which leaves a 30-pixel gap after the left column ends at 425.
        Ta2id = AddSubPart(New TextAreaClass(game, 380, 26, game.PridaniaFont3, "", False, kop1, DrawMod.TGame.PridaniaColor2, 0, 16, BackBitmap, 455, 156, True), 455, 156, 380, 432)

        ' The button is drawn onto OwnBitmap itself and covers 350..500 by 620..660, below both
        ' text areas.
        cancelid = AddSubPart(New TextButtonPartClass("OK", 150, "Click to return to main screen. [ESC]", OwnBitmap, 350, 620, False, False, 40), 350, 620, 150, 40, 1)

        ' The Graphics object was only needed while drawing onto OwnBitmap, so it is released
        ' here.
        If Not IsNothing(Grh) Then
            Grh.Dispose()
            Grh = Nothing
        End If


    End Sub


    ''' <summary>
    ''' Key code 27 (Escape, which the button tooltip advertises) or 32 (space) closes the screen.
    ''' Any other key returns an unflagged result with no command, and any exception also falls
    ''' through to that empty result.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim ReturnValue As New WindowReturnClass
        Try

            If nr = 27 Or nr = 32 Then
                ReturnValue.AddCommand(eFunctionCode.ReturnToMainWindow)
                ReturnValue.SetFlag(True)
                Return ReturnValue
            End If
        Catch
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Hit-tests the subparts with strict bounds. A click at (100,200) lands in the left area and
    ''' is forwarded as (55,44) with button 1, whatever button was actually pressed.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ReturnValue As New WindowReturnClass
        Dim i As Integer

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        Select Case SubPartID(i)
                            Case TAid
                                SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                ' Marks the clicked text area through its SubPartFlag before the
                                ' result is reported as handled.
                                SubPartFlag(i) = True
                                ReturnValue.SetFlag(True)
                                Return ReturnValue
                            Case Ta2id
                                SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                ReturnValue.SetFlag(True)
                                Return ReturnValue
                            Case cancelid
                                ReturnValue.AddCommand(eFunctionCode.ReturnToMainWindow)
                                ReturnValue.SetFlag(True)
                                Return ReturnValue
                        End Select
                    End If
                End If
            Next i
            ' A click that hits no listed part is reported as unhandled.
            ReturnValue.SetFlag(False)
            Return ReturnValue
        End If
        ReturnValue.SetFlag(False)
        Return ReturnValue
    End Function

End Class
