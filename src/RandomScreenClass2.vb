''' <summary>
''' The random screen (screen 23), reached from the menu for a scenario whose RuleVar(442) names the
''' random screen event. The event is run once on opening; its script makes the random planet and its
''' report pages. Then the plain screen of EventScreenClass shows the title: CONTINUE (or Space) leads
''' to the scenario's set-up, Escape back to the menu (both screen 12).
''' </summary>
Public Class RandomScreenClass2
    Inherits EventScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tformref, "RANDOM PLANET", "CONTINUE")
        If Game.Data.RuleVar(442) > 0 Then
            Game.FormRef.Cursor = Cursors.WaitCursor
            Game.EventRelatedObj.DoCheckSpecificEvent(CInt(Game.Data.RuleVar(442)), 0, 0, 0, 0, 0, 0, 0, 0, False)
            Game.FormRef.Cursor = Cursors.Default
        End If
    End Sub

    Public Overrides Function Back() As Integer
        Game.EditObj.ShowInitialMenu = (Game.EditObj.AnswerChosen = 2)
        Return 12
    End Function
End Class
