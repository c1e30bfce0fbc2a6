''' <summary>
''' The preferences panel of the classic play screen (1024 by 200 in the bottom slot, code 45): one
''' button per preference of EditObj, showing and switching it (the sound volume in steps of 10).
''' Every change is saved to editobj.txt at once. A change of Layout rebuilds the side panels and
''' the map (remove 2 and 3, add 18 and 12); the others redraw the map.
''' </summary>
Public Class PrefsWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' View sets this to 13, so the 14 preference buttons use PrefId(0) to PrefId(13) out of the 20
    ''' slots.
    ''' </summary>
    Dim PrefCounter As Integer
    ''' <summary>
    ''' PrefId(k) holds the sub-part id of the button for preference k, which lets HandleMouseClick
    ''' map a clicked part back to k.
    ''' </summary>
    Dim PrefId(19) As Integer
    Dim volDownId As Integer
    Dim volUpId As Integer
    Dim closeId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' The name and current value of preference nr (0 to PrefCounter).
    ''' </summary>
    Private Function PrefName(ByVal nr As Integer, ByRef tOn As Boolean) As String
        ' PrefName and SwitchPref must use the same numbering. View labels button k with
        ' PrefName(k), and a click on that button calls SwitchPref(k).
        Select Case nr
            Case 0
                tOn = game.EditObj.SoundOn
                Return "Sound effects"
            Case 1
                tOn = game.EditObj.IntroSoundOn
                Return "Music"
            Case 2
                tOn = game.EditObj.ShowMouseOver
                Return "Mouse-over info"
            Case 3
                tOn = game.EditObj.AutoCombat
                Return "Auto combat"
            Case 4
                tOn = game.EditObj.CombatTextual
                Return "Textual combat"
            Case 5
                tOn = game.EditObj.CombatNumbers
                Return "Combat numbers"
            Case 6
                tOn = game.EditObj.FullCounter
                Return "Full counters"
            Case 7
                tOn = game.EditObj.HideAS
                Return "Hide AS"
            Case 8
                tOn = game.EditObj.PrefMinimalistCounter
                Return "Minimalist counters"
            Case 9
                tOn = game.EditObj.prefsEdgeScrollDisable
                Return "No edge scrolling"
            Case 10
                tOn = game.EditObj.useLeftRightClickMode
                Return "Left/right click mode"
            Case 11
                tOn = game.EditObj.dontShowAImoves
                Return "Hide AI moves"
            Case 12
                tOn = game.EditObj.showAdvice
                Return "Show advice"
            Case 13
                ' Layout is a number. The button shows On only for Layout 1, and any other value
                ' shows as Off.
                tOn = game.EditObj.Layout = 1
                Return "Two side panels"
        End Select
        ' Any nr outside 0 to 13 gives an empty name and Off.
        tOn = False
        Return ""
    End Function

    Private Sub SwitchPref(ByVal nr As Integer)
        Select Case nr
            Case 0
                game.EditObj.SoundOn = Not game.EditObj.SoundOn
            Case 1
                game.EditObj.IntroSoundOn = Not game.EditObj.IntroSoundOn
            Case 2
                game.EditObj.ShowMouseOver = Not game.EditObj.ShowMouseOver
            Case 3
                game.EditObj.AutoCombat = Not game.EditObj.AutoCombat
            Case 4
                game.EditObj.CombatTextual = Not game.EditObj.CombatTextual
            Case 5
                game.EditObj.CombatNumbers = Not game.EditObj.CombatNumbers
            Case 6
                game.EditObj.FullCounter = Not game.EditObj.FullCounter
            Case 7
                game.EditObj.HideAS = Not game.EditObj.HideAS
            Case 8
                game.EditObj.PrefMinimalistCounter = Not game.EditObj.PrefMinimalistCounter
            Case 9
                game.EditObj.prefsEdgeScrollDisable = Not game.EditObj.prefsEdgeScrollDisable
            Case 10
                game.EditObj.useLeftRightClickMode = Not game.EditObj.useLeftRightClickMode
            Case 11
                game.EditObj.dontShowAImoves = Not game.EditObj.dontShowAImoves
            Case 12
                game.EditObj.showAdvice = Not game.EditObj.showAdvice
            Case 13
                ' Any Layout other than 1 becomes 1, and 1 becomes 0.
                If game.EditObj.Layout = 1 Then
                    game.EditObj.Layout = 0
                Else
                    game.EditObj.Layout = 1
                End If
        End Select
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        Dim s As String
        Dim tOn As Boolean

        ' Each call rebuilds all buttons, so after a switch the labels re-read the current
        ' settings and every id is assigned anew.
        RemoveAllSubParts()
        NewBackGroundAndClearAll(1024, 200)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 200)
        DrawTextColouredBradatro(g, "Preferences", game.BradatroFont3, 20, 10, Color.White, True)
        DrawTextColouredBradatro(g, "Volume: " & Trim(Str(game.EditObj.Volume2)) & "%", game.BradatroFont4, 820, 46, Color.White)
        ' The frame, title and volume text go into the background copy before any button is added.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        PrefCounter = 13
        ' Buttons sit four per row, 195 pixels apart, with 36 pixels between rows. For preference
        ' 13, x = 20 + (13 Mod 4) * 195 = 215 and y = 40 + Int(3.25) * 36 = 148, the fourth row.
        For i = 0 To PrefCounter
            x = 20 + (i Mod 4) * 195
            y = 40 + Int(i / 4) * 36
            s = PrefName(i, tOn)
            If tOn Then
                s = s & ": On"
            Else
                s = s & ": Off"
            End If
            PrefId(i) = AddSubPart(New TextButtonPartClass(s, 185, "", OwnBitmap, x, y, False, tOn, 30, 12, game.BradatroFont4), x, y, 185, 30, 1)
        Next i
        ' This argument is Volume2 <= 0 here and Volume2 >= 100 for the plus button, the same
        ' limits that HandleMouseClick clamps to.
        volDownId = AddSubPart(New TextButtonPartClass("-", 80, "Lower the volume.", OwnBitmap, 820, 70, game.EditObj.Volume2 <= 0, False, 28, 13, game.BradatroFont4), 820, 70, 80, 28, 1)
        volUpId = AddSubPart(New TextButtonPartClass("+", 80, "Raise the volume.", OwnBitmap, 910, 70, game.EditObj.Volume2 >= 100, False, 28, 13, game.BradatroFont4), 910, 70, 80, 28, 1)
        closeId = AddSubPart(New TextButtonPartClass("Close", 170, "", OwnBitmap, 820, 150, False, False, 30, 13, game.BradatroFont4), 820, 150, 170, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim k As Integer

        For i = 0 To SubPartCounter
            ' Any click inside a part is reported as handled, even when the part matches none of
            ' the ids checked below.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                ' Close changes no setting, so it saves nothing and only returns its three
                ' commands.
                If SubPartID(i) = closeId Then
                    wr.AddCommand(1, 5)
                    wr.AddCommand(2, 20)
                    wr.AddCommand(4, 44)
                    Return wr
                End If
                If SubPartID(i) = volDownId Or SubPartID(i) = volUpId Then
                    If SubPartID(i) = volDownId Then
                        ' The volume moves in steps of 10 and is clamped to 0 to 100. At 95, plus
                        ' gives Min(100, 105) = 100, and minus gives 85.
                        game.EditObj.Volume2 = Math.Max(0, game.EditObj.Volume2 - 10)
                    Else
                        game.EditObj.Volume2 = Math.Min(100, game.EditObj.Volume2 + 10)
                    End If
                    game.EditObj.Save(game.AppPath & "editobj.txt")
                    ' The redraw updates the volume text. A volume change sends no command back to
                    ' the caller.
                    View()
                    Return wr
                End If
                ' Matches the clicked part id against the stored id of each preference button.
                For k = 0 To PrefCounter
                    If PrefId(k) = SubPartID(i) Then
                        SwitchPref(k)
                        game.EditObj.Save(game.AppPath & "editobj.txt")
                        ' The panel is redrawn before the commands are added, so its labels
                        ' already show the new value when the caller gets them.
                        View()
                        If k = 13 Then
                            wr.AddCommand(1, 2)
                            wr.AddCommand(1, 3)
                            wr.AddCommand(2, 18)
                            wr.AddCommand(2, 12)
                        Else
                            wr.AddCommand(4, 12)
                        End If
                        Return wr
                    End If
                Next k
                ' A click on a part that is none of these buttons is still returned as handled,
                ' with no commands.
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
