' The tests share the game's module state (TGame, BitmapStore), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds what Form1.FinishUp builds after the licence check: the form, the game (TGame) and its
''' parts, so a test starts behind the check as the program would.
''' </summary>
Public Module TestGame

    Public Function MakeGame() As GameClass
        Dim f As New Form1()
        Dim g As GameClass
        ' The form's start timer would run Startup and FinishUp (the licence check) from the tests'
        ' message loop: the tests begin behind that check instead.
        CType(GetType(Form1).GetProperty("Timer1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), System.Windows.Forms.Timer).Enabled = False
        DrawMod.ModFile = "defaultmod.txt"
        DrawMod.DPIx = 96
        DrawMod.DPIy = 96
        g = New GameClass(f)
        DrawMod.TGame = g
        g.FormRef = f
        ' FinishUp keeps the game in the form's own field too; the form's Dispose reads it.
        GetType(Form1).GetField("Game", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(f, g)
        Return g
    End Function

End Module
