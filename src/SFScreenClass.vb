''' <summary>
''' Hosts one centred 1024×768 window and passes timer, mouse and key events to it, turning window
''' commands into screen commands. Each constructor picks the window from the edit object's order
''' type and the campaign room. Each handler walks the window list, records each window's flag in
''' WindowFlag, and stops at the first command that changes screens. Command type 3 sets NewScreen
''' from the command data. Types 5 and 6 open or close a popup; only the timer and click handlers
''' act on them.
''' </summary>
Public Class SFScreenClass
    Inherits ScreenClass
    ''' <summary>
    ''' Index that AddWindow returns for the one window this screen adds.
    ''' </summary>
    Private wtop As Integer
    Sub New(ByRef tGame As GameClass, tformref As Form1)
        MyBase.New(tGame, tGame.BACKGROUND1BRADATRO, tformref)


        ' Or evaluates both sides, and any campaign room above -1 picks this branch whatever the
        ' order type. For example, OrderType 47 with CampaignRoom 0 gets a research window, not
        ' the model designer.
        If Game.EditObj.OrderType = 23 Or Game.Data.CampaignRoom > -1 Then
            If Game.Data.CampaignRoom > -1 Then
                ' Placed 12 pixels left of the centred position used below: with width 1920, 960 -
                ' 500 = 460, against (1920 - 1024) / 2 = 448.
                wtop = AddWindow(New OldResearchWindowClass(tGame, 0), Game.ScreenWidth / 2 - 500, Game.ScreenHeight / 2 - 375, 1024, 768)
            Else
                wtop = AddWindow(New OldResearchWindowClass(tGame), Game.ScreenWidth / 2 - 500, Game.ScreenHeight / 2 - 375, 1024, 768)
            End If

        ElseIf Game.EditObj.OrderType = 47 Then
            wtop = AddWindow(New ModelDesignerWindowClass(tGame), (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)
        Else
            wtop = AddWindow(New SFWindowClass(tGame), (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)
        End If

    End Sub
    ''' <summary>
    ''' The Boolean is not read. It only selects this overload, which uses the third background and
    ''' the play research window.
    ''' </summary>
    Sub New(ByRef tGame As GameClass, tformref As Form1, Bradatro As Boolean)
        MyBase.New(tGame, tGame.BACKGROUND3BRADATRO, tformref)


        ' Int floors the centred offset: width 1366 gives (1366 - 1024) / 2 = 171.
        Dim CenterX As Integer = Int((tGame.ScreenWidth - 1024) / 2)
        Dim CenterY As Integer = Int((tGame.ScreenHeight - 768) / 2)
        If Game.EditObj.OrderType = 23 Or Game.Data.CampaignRoom > -1 Then
            If Game.Data.CampaignRoom > -1 Then

                ' RuleVar(839) = 1 selects the constructor overload that takes a Boolean. Any
                ' other value selects the one that takes 0.
                If Game.Data.RuleVar(839) = 1 Then
                    wtop = AddWindow(New PlayResearchWindowClass(tGame, True), CenterX, CenterY, 1024, 768)
                Else
                    wtop = AddWindow(New PlayResearchWindowClass(tGame, 0), CenterX, CenterY, 1024, 768)
                End If
            Else
                wtop = AddWindow(New PlayResearchWindowClass(tGame), CenterX, CenterY, 1024, 768)
            End If

        ElseIf Game.EditObj.OrderType = 47 Then
            ' These two branches repeat the first constructor and do not use CenterX and CenterY.
            wtop = AddWindow(New ModelDesignerWindowClass(tGame), (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)
        Else
            wtop = AddWindow(New SFWindowClass(tGame), (Game.ScreenWidth - 1024) / 2, (Game.ScreenHeight - 768) / 2, 1024, 768)
        End If
    End Sub
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim x, i As Integer
        Dim SWC As New ScreenReturnClass

        If WindowCounter > -1 Then
            For x = 0 To WindowCounter
                ' Every window is polled in list order until one returns a screen or popup
                ' command. Any windows after it are skipped on that tick.
                Dim WRC As WindowReturnClass = WindowList(x).handleTimer
                WindowFlag(x) = WRC.Flag
                If WRC.Flag Then
                    If WRC.Counter > -1 Then
                        For i = 0 To WRC.Counter
                            If WRC.CommandType(i) = 3 Then
                                SWC.NewScreen = WRC.CommandData(i)
                                Return SWC
                            End If
                            If WRC.CommandType(i) = 5 Then
                                'open popup
                                SWC.OpenPopUp = True
                                SWC.NewScreen = WRC.CommandData(i)
                                Return SWC
                            End If
                            If WRC.CommandType(i) = 6 Then
                                'close popup
                                SWC.ClosePopUp = True
                                SWC.NewScreen = 0
                                Return SWC
                            End If
                        Next i
                    End If
                    ' SWC.flag is only ever set to True here, so one flagging window is enough to
                    ' flag the whole result.
                    If WRC.Flag Then
                        SWC.flag = WRC.Flag
                    End If
                End If
            Next x
            Return SWC
        Else
            Return SWC
        End If


    End Function
    Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As ScreenReturnClass


        Dim i As Integer, c As Integer
        Dim SWC As New ScreenReturnClass


        ' Hit zones for the title bar in the top 25 pixels, with strict bounds. At width 1920,
        ' minimize takes x 1869 to 1891 and exit takes x 1893 to 1915.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If MsgBox("Are you sure you want to exit your current game?", vbYesNo, "Shadow Empire : Planetary Conquest") = vbYes Then
                ' Before returning screen 1, the game data is replaced and the edit object is
                ' reloaded from editobj.txt in the app path.
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                SWC.NewScreen = 1
                Return SWC
            End If

        End If
        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                ' Only the first window in list order that contains the point gets the click, with
                ' coordinates made window-relative. The strict comparisons leave out the window's
                ' edge pixels.
                If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                    Dim WRC As WindowReturnClass = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                    WindowFlag(i) = WRC.Flag
                    If WRC.Counter > -1 Then
                        For c = 0 To WRC.Counter
                            If WRC.CommandType(c) = 3 Then
                                SWC.NewScreen = WRC.CommandData(c)
                                Return SWC
                            ElseIf WRC.CommandType(c) = 5 Then
                                'open popup
                                SWC.OpenPopUp = True
                                SWC.NewScreen = WRC.CommandData(c)
                                Return SWC
                            ElseIf WRC.CommandType(c) = 6 Then
                                'close popup
                                SWC.ClosePopUp = True
                                SWC.NewScreen = 0
                                Return SWC
                            End If
                        Next
                    End If
                    ' A window that was hit returns its own flag, even with no commands. If the
                    ' click hits no window, the flag is False.
                    SWC.flag = WRC.Flag
                    Return SWC
                End If
            Next
            SWC.flag = False
            Return SWC
        Else
            Return SWC
        End If

    End Function

    Public Overrides Function HandleKeyPress(nr As Integer) As ScreenReturnClass
        Dim i, c As Integer
        Dim WRC As New WindowReturnClass
        Dim SWC As New ScreenReturnClass
        If WindowCounter > -1 Then
            ' Each window gets the key, from last to first, unless one returns a type 3 command.
            ' Popup commands are ignored here.
            For i = WindowCounter To 0 Step -1
                WRC = WindowList(i).HandleKeyPress(nr, False)
                ' A flag that is already set stays set, so an earlier change is not cleared by a
                ' later key.
                If WindowFlag(i) = False Then WindowFlag(i) = WRC.Flag
                If WRC.Counter > -1 Then
                    If WRC.Counter > -1 Then
                        For c = 0 To WRC.Counter
                            If WRC.CommandType(c) = 3 Then
                                SWC.NewScreen = WRC.CommandData(c)
                                Return SWC
                            End If
                        Next
                    End If
                End If
            Next
            ' Whenever at least one window exists and no screen change happened, the result is
            ' flagged.
            SWC.flag = True
            Return SWC
        Else
            Return SWC
        End If
    End Function

End Class
