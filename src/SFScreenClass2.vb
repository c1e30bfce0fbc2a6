''' <summary>
''' Hosts a single 1024x768 PlayResearchWindowClass window, centred on the screen over a background,
''' and forwards timer ticks, mouse clicks and key presses to its windows. Each window answers with
''' a WindowReturnClass whose command list is scanned in order, and the first recognised command
''' becomes the ScreenReturnClass result. Command 3 switches screens, 5 opens a popup, and 6 closes
''' one. Clicks in the top-right corner are handled before any window sees them.
''' </summary>
Public Class SFScreenClass2
    Inherits ScreenClass
    Dim wtop As Integer
    Public Sub New(ByRef tGame As GameClass, tformref As Form1, Bradatro As Boolean)

        MyBase.New(tGame, tGame.BACKGROUND3BRADATRO, tformref)

        Dim dx As Integer

        Dim dy As Integer
        ' The offsets centre the window, so a 1280x1024 screen gives dx = 128 and dy = 128; a
        ' screen smaller than 1024x768 gives negative offsets.
        dx = Int((tGame.ScreenWidth - 1024) / 2)
        dy = Int((tGame.ScreenHeight - 768) / 2)

        wtop = AddWindow(New PlayResearchWindowClass(tGame, True), dx, dy, 1024, 768)


    End Sub


    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim i As Integer
        Dim j As Integer

        Dim retval As New ScreenReturnClass
        Dim r As WindowReturnClass

        ' A WindowCounter of -1 means there are no windows, so the default ScreenReturnClass is
        ' returned unchanged.
        If Me.WindowCounter > -1 Then
            For i = 0 To Me.WindowCounter
                r = Me.WindowList(i).handleTimer
                Me.WindowFlag(i) = r.Flag
                If r.Flag = True Then
                    If r.Counter > -1 Then
                        For j = 0 To r.Counter
                            ' Only the first command of type 3, 5 or 6 is acted on; returning here
                            ' skips the remaining commands and the windows after this one.
                            If r.CommandType(j) = 3 Then
                                retval.NewScreen = r.CommandData(j)
                                Return retval
                            ElseIf r.CommandType(j) = 5 Then
                                retval.OpenPopUp = True
                                retval.NewScreen = r.CommandData(j)
                                Return retval
                            ElseIf r.CommandType(j) = 6 Then
                                retval.ClosePopUp = True
                                retval.NewScreen = 0
                                Return retval
                            End If
                        Next
                    End If
                    ' retval.flag becomes True if any polled window reported a flag, and no later
                    ' window clears it.
                    If r.Flag = True Then retval.flag = r.Flag
                End If
            Next
            Return retval
        Else
            Return retval
        End If
    End Function


    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowsApplication1.ScreenReturnClass
        Dim i As Integer
        Dim j As Integer

        Dim retval As New ScreenReturnClass
        Dim r As WindowReturnClass

        ' There are two 24-pixel buttons in the top 25 rows. With a 1280-wide screen, the minimize
        ' button covers x 1229 to 1251 and the exit button covers x 1253 to 1275.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If


        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            ' On Yes, the game data and the edit object are rebuilt and screen 12 is requested. On
            ' No, the click falls through to the window hit test below.
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Shadow Empire : Planetary Conquest") = MsgBoxResult.Yes Then
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                retval.NewScreen = 12
                Return retval
            End If
        End If


        If Me.WindowCounter > -1 Then
            For i = 0 To Me.WindowCounter
                ' The bounds checks are strict, so edge pixels miss. The first window by index
                ' that contains the point gets the click in its own local coordinates.
                If x > WindowX(i) And x < Me.WindowX(i) + Me.WindowW(i) And y > Me.WindowY(i) And y < Me.WindowY(i) + Me.WindowH(i) Then
                    r = Me.WindowList(i).HandleMouseClick(x - Me.WindowX(i), y - Me.WindowY(i), b)
                    Me.WindowFlag(i) = r.Flag
                    If r.Counter > -1 Then
                        For j = 0 To r.Counter
                            If r.CommandType(j) = 3 Then
                                retval.NewScreen = r.CommandData(j)
                                Return retval
                            ElseIf r.CommandType(j) = 5 Then
                                retval.OpenPopUp = True
                                retval.NewScreen = r.CommandData(j)
                                Return retval
                            ElseIf r.CommandType(j) = 6 Then
                                retval.ClosePopUp = True
                                retval.NewScreen = 0
                                Return retval
                            End If
                        Next
                    End If
                    retval.flag = r.Flag
                    Return retval
                End If
            Next
            ' A click outside every window returns a False flag.
            retval.flag = False
            Return retval
        Else
            Return retval
        End If
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowsApplication1.ScreenReturnClass
        Dim i As Integer
        Dim j As Integer
        Dim r As New WindowReturnClass

        Dim retval As New ScreenReturnClass

        If Me.WindowCounter > -1 Then
            ' Windows are visited from the highest index down. Each one receives the key unless a
            ' type 3 command returns first; other command types are ignored here.
            For i = Me.WindowCounter To 0 Step -1

                r = Me.WindowList(i).HandleKeyPress(nr, False)
                ' A window's flag is only raised here, never cleared.
                If Me.WindowFlag(i) = False Then Me.WindowFlag(i) = r.Flag

                If r.Counter > -1 Then
                    If r.Counter > -1 Then
                        For j = 0 To r.Counter

                            If r.CommandType(j) = 3 Then
                                retval.NewScreen = r.CommandData(j)
                                Return retval
                            End If
                        Next
                    End If
                End If

            Next
            ' After a full pass, the flag is True whether or not any window reacted.
            retval.flag = True
            Return retval
        Else
            Return retval
        End If

    End Function

End Class
