''' <summary>
''' Shows a full-screen minimap inside a single MiniMapPartClass subpart, leaving minwidth pixels
''' free on the right and minheight pixels free at the bottom. DoRefresh repaints that part and then
''' copies its bitmap. A click is passed to the map, adds two commands to the result, and then
''' replaces the map part with a new one whose hidden argument depends on the mouse button.
''' </summary>
Public Class BigMiniMapWindowClass
    Inherits WindowClass

    Dim MapId As Integer
    Dim minheight As Integer
    Dim minwidth As Integer
    Dim hidden As Boolean

    ''' <summary>
    ''' With the default minwidth of 200, a 1920 by 1080 screen gives a 1720 by 1080 window.
    ''' </summary>
    Sub New(ByRef tGame As GameClass, Optional ByVal tminheight As Integer = 0, Optional ByVal tminwidth As Integer = 200)
        MyBase.New(tGame, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, -1, -1, False,, True)
        minheight = tminheight
        minwidth = tminwidth
        hidden = False
        MapId = AddSubPart(New MiniMapPartClass(tGame, True, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight), 0, 0, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight)
    End Sub

    Public Overrides Sub DoRefresh()
        ' SubpartNr turns the stored id into the list index. The part is painted before its bitmap
        ' is copied.
        SubPartList(SubpartNr(MapId)).Paint()
        PaintCurrentBitmap(MapId)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ReturnValue As New WindowReturnClass
        Dim j As Integer
        Dim i As Integer
        Dim tox As Integer
        Dim toy As Integer
        Dim tat As OrderResult
        Dim newo As Integer

        tat = New OrderResult

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        Select Case SubPartID(i)
                            Case MapId
                                tox = game.SelectX
                                toy = game.SelectY
                                ' The click is passed to the map in local coordinates, always as
                                ' button 1.
                                j = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                ReturnValue.AddCommand(4, 39)
                                ReturnValue.AddCommand(4, 53)
                                ' Button 2 rebuilds the map with hidden set to False, and button 1
                                ' rebuilds it with hidden set to True. The old part is removed
                                ' before the new id is stored in MapId, so later refreshes and
                                ' clicks use the replacement.
                                If b = 2 Then
                                    'minimized or not?
                                    hidden = False
                                    If MapId > 0 Then RemoveSubPart(MapId)
                                    MapId = AddSubPart(New MiniMapPartClass(DrawMod.TGame, hidden, DrawMod.TGame.ScreenWidth - minwidth, DrawMod.TGame.ScreenHeight - minheight), 0, 0, DrawMod.TGame.ScreenWidth - minwidth, DrawMod.TGame.ScreenHeight - minheight)
                                End If
                                If b = 1 Then
                                    If hidden = False Then
                                        hidden = True
                                    End If
                                    If MapId > 0 Then RemoveSubPart(MapId)
                                    MapId = AddSubPart(New MiniMapPartClass(DrawMod.TGame, hidden, DrawMod.TGame.ScreenWidth - minwidth, DrawMod.TGame.ScreenHeight - minheight), 0, 0, DrawMod.TGame.ScreenWidth - minwidth, DrawMod.TGame.ScreenHeight - minheight)
                                End If

                                ReturnValue.SetFlag(True)
                                Return ReturnValue
                        End Select
                    End If
                End If
            Next i
            ReturnValue.SetFlag(False)
            Return ReturnValue
        End If
        ReturnValue.SetFlag(False)
        Return ReturnValue
    End Function

End Class
