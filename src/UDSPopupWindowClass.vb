''' <summary>
''' What the event of a hex produced (pop-up 21): the page it set with SetUDSpopupText
''' (EditObj.UDSpopupText), drawn by UDSPartClass. As on the story pages
''' (DynamicCinematicsScreenClass), a button of the page runs the event its value names; the page
''' that event sets is shown next, and without one the pop-up closes. CLOSE or Esc closes it.
''' </summary>
Public Class UDSPopupWindowClass
    Inherits WindowClass

    Dim udsId As Integer
    Dim closeId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 800, 600, 8)
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics

        RemoveAllSubParts()
        NewBackGroundAndClearAll(800, 600)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 800, 600)
        g.Dispose()
        ' The page is read once, as the story pages read it.
        udsId = AddSubPart(New UDSPartClass(game, 760, 500, game.EditObj.UDSpopupText, OwnBitmap, 20, 20, False, False, True), 20, 20, 760, 500, 1)
        game.EditObj.UDSpopupText = ""
        closeId = AddSubPart(New TextButtonPartClass("CLOSE", 200, "Click to return.", OwnBitmap, 300, 545, False, False, 40, , game.BradatroFont4), 300, 545, 200, 40, 1)
    End Sub

    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim wr As New WindowReturnClass
        If nr = 27 Then
            wr.AddCommand(6, 0)
            wr.SetFlag(True)
        End If
        Return wr
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i, value As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                If SubPartID(i) = udsId Then
                    value = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                    SubPartFlag(i) = True
                    If value > 0 Then
                        game.EventRelatedObj.DoCheckSpecificEvent(value, 0, 0, 0, 0, 0, 0, 0, 0, False)
                        If game.EditObj.UDSpopupText.Length > 0 Then
                            View()
                        Else
                            wr.AddCommand(6, 0)
                        End If
                    End If
                ElseIf SubPartID(i) = closeId Then
                    wr.AddCommand(6, 0)
                End If
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
