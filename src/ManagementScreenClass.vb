''' <summary>
''' The management screen (screen 24), opened from the vidcom tabs with EditObj.se1_ManagementMode
''' set. No file tells of its content: the plain screen of EventScreenClass with its title, whose
''' way back ends the management mode and leads to the map (11). Under it BLUEPRINTS (mouse region
''' 53) opens the blueprint designer (pop-up 53) and POLITICS (54) the political system overview
''' (pop-up 54).
''' </summary>
Public Class ManagementScreenClass
    Inherits EventScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tformref, "MANAGEMENT", "BACK")
        Dim g As Graphics
        Dim but As TextButtonPartClass
        Dim x As Integer
        Dim y As Integer

        x = CInt((Game.ScreenWidth - 200) / 2)
        y = CInt((Game.ScreenHeight - 200) / 2) + 220
        g = Graphics.FromImage(OwnBackground)
        but = New TextButtonPartClass("BLUEPRINTS", 200, "Click to design the blueprints of the model types.", OwnBackground, x - 110, y)
        DrawSimple(g, but.Paint(), x - 110, y)
        AddMouse(New Rectangle(x - 110, y, 200, 35), "", "Click to design the blueprints of the model types.", 53)
        but = New TextButtonPartClass("POLITICS", 200, "Click to see the political system.", OwnBackground, x + 110, y)
        DrawSimple(g, but.Paint(), x + 110, y)
        AddMouse(New Rectangle(x + 110, y, 200, 35), "", "Click to see the political system.", 54)
        g.Dispose()
    End Sub

    Public Overrides Function Back() As Integer
        Game.EditObj.se1_ManagementMode = False
        Return 11
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sr As ScreenReturnClass
        Dim i As Integer

        For i = 0 To MouseCounter
            If MouseData(i) > 0 And MouseRect(i).Contains(x, y) Then
                Game.EditObj.PopupValue = MouseData(i)
                ' The pop-up then refreshes this screen when it closes, and no map's callback runs.
                Game.EditObj.MyDelegate = Nothing
                Game.EditObj.MyDelegateMap = Nothing
                sr = New ScreenReturnClass
                sr.OpenPopUp = True
                sr.NewScreen = 14
                Return sr
            End If
        Next
        Return MyBase.HandleMouseClick(x, y, b)
    End Function
End Class
