Imports System.Reflection
Imports System.Windows.Forms
Imports System.Threading

Public Class StartTests

    <Fact>
    Public Sub GameBehindTheLicenceCheckHasItsParts()
        Dim g As GameClass = TestGame.MakeGame()
        Assert.NotNull(g.Data)
        Assert.NotNull(g.EditObj)
        Assert.NotNull(g.HandyFunctionsObj)
        Assert.NotNull(g.EventRelatedObj)
        Assert.NotNull(g.ProcessingObj)
        ' MakeGame also puts the game into DrawMod.TGame, the module field the rest of the game
        ' shares; Same checks it is this very object, not an equal one.
        Assert.Same(g, DrawMod.TGame)
    End Sub

    <Fact>
    Public Sub SavedPreferencesKeepTheScreenSettingsTheStartReads()
        Dim file As String = Path.Combine(Path.GetTempPath(), "tstart_editobj.txt")
        Dim e As New EditClass(Nothing)
        Dim e2 As EditClass
        e.DoubleSize = True
        e.DoubleSizePercentage = 150
        e.AutoDpiCheckDone = True
        e.overruleScreenResWidth = 1600
        e.overruleScreenResHeight = 900
        ' The password holds the '=' of the file's key=value lines and a trailing space; reading
        ' it back equal shows neither splits nor trims the value.
        e.PbemPassword = "a=b "
        Try
            e.Save(file)
            e2 = New EditClass(file)
            Assert.True(e2.DoubleSize)
            Assert.Equal(150, e2.DoubleSizePercentage)
            Assert.True(e2.AutoDpiCheckDone)
            Assert.Equal(1600, e2.overruleScreenResWidth)
            Assert.Equal(900, e2.overruleScreenResHeight)
            Assert.Equal("a=b ", e2.PbemPassword)
            ' FinishUp divides by the percentage: a 0 read from the file becomes 100.
            IO.File.WriteAllText(file, "DoubleSizePercentage=0" & vbCrLf & "DoubleSize=True")
            ' A file holding only these two keys still loads, and DoubleSize, on the line after
            ' the percentage, is still read, so the 0 correction does not cut the reading short.
            e2 = New EditClass(file)
            Assert.Equal(100, e2.DoubleSizePercentage)
            Assert.True(e2.DoubleSize)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' A screen that asks Form1 for screen Code when the mouse button comes up.
    ''' </summary>
    Private Class ScreenAskingFor
        Inherits ScreenClass
        Public Code As Integer

        Public Sub New(ByVal g As GameClass, ByVal f As Form1, ByVal tCode As Integer)
            MyBase.New(g, -1, f)
            Code = tCode
        End Sub

        ''' <summary>
        ''' Ignores position and button and answers with NewScreen set to Code, so the next mouse-up
        ''' Form1 passes to this screen makes Form1 build the screen for that code.
        ''' </summary>
        Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
            Dim sr As New ScreenReturnClass
            sr.NewScreen = Code
            Return sr
        End Function
    End Class

    <Fact>
    Public Sub EveryScreenCodeOpensItsScreen()
        ' Each code a screen may return in NewScreen, from 1 to 25, with the exact type Form1 must
        ' then make; code 1's entry holds only while ModIntroType is 0.
        Dim table As New Dictionary(Of Integer, Type) From {
            {1, GetType(FirstScreenClass)}, {2, GetType(MainEditScreenClass)}, {3, GetType(PlayScreenClass)},
            {4, GetType(GameLoopScreenClass)}, {5, GetType(CombatScreenClass)}, {6, GetType(HistoryScreenClass)},
            {7, GetType(EventScreenClass)}, {8, GetType(SFScreenClass)}, {9, GetType(StatsScreenClass)},
            {10, GetType(MessagePopUpScreenClass)}, {11, GetType(PlayScreenClass2)}, {12, GetType(FirstScreenClass2)},
            {13, GetType(GameLoopScreenClass2)}, {14, GetType(MessagePopUpScreenClass2)}, {15, GetType(SFScreenClass2)},
            {16, GetType(HistoryScreenClass2)}, {17, GetType(SimpleEditScreenClass)}, {18, GetType(SimpleTroopTypeScreenClass)},
            {19, GetType(SimpleHisScreenClass)}, {20, GetType(SimpleOfficerScreenClass)}, {21, GetType(SimpleMapScreenClass)},
            {22, GetType(DynamicCinematicsScreenClass)}, {23, GetType(RandomScreenClass2)}, {24, GetType(ManagementScreenClass)},
            {25, GetType(SS_ScreenClass)}}
        Dim g As GameClass
        Dim f As Form1
        Dim target As New Coordinate
        Dim cine As StringListClass
        Dim c As Integer
        Dim faults As New List(Of String)

        ' A game in progress (SEScenario's war of two regimes, with the DC2 AI LoadGameNow makes)
        ' and what the screens that need more show: a battle started on the map (5) and a
        ' cinematics list of one page (22).
        g = SEScenario.MakeWar(10, 10)
        f = g.FormRef
        g.DC2AIObj = New DC2AIClass(g)
        g.EditObj.TempUnitList = New UnitList
        g.EditObj.TempUnitList.add(SEScenario.AddTroops(g, 0, 4, 5, 0, 10), -1, -1, -1)
        SEScenario.AddTroops(g, 1, 5, 5, 0, 10)
        target.x = 5
        target.y = 5
        g.TempCombat = New CombatClass(g, False)
        ' Init must report OK here, so a battle that cannot be set up stops the test at this point
        ' instead of surfacing later as a code 5 fault.
        Assert.True(g.TempCombat.Init(target, 1, g.EditObj.TempUnitList, 2, False, False, False).OK)
        g.Data.AddStringList()
        cine = g.Data.StringListObj(g.Data.StringListCounter)
        For c = 0 To 10
            cine.AddCol(c, "")
        Next
        cine.AddRowWithData("1", "0", "", "0")
        ' The list has columns 0 to 10 and one row; RuleVar 971 holds its ID, which points the
        ' cinematics screen at it.
        g.Data.RuleVar(971) = cine.ID

        ' Code 1 is the classic first screen when the mod asks for it.
        g.ModIntroType = 0
        StartedForm(f)
        For Each kv As KeyValuePair(Of Integer, Type) In table
            ' A fresh asking screen for every code, so each switch starts from the same screen
            ' rather than from whatever the previous code opened.
            f.Screeny = New ScreenAskingFor(g, f, kv.Key)
            Try
                ' The mouse-up goes through Raise, a reflection call, so an exception inside
                ' Form1's handler arrives wrapped in TargetInvocationException and is caught below
                ' with its inner exception.
                MouseUp(f, 10, 10)
                If IsNothing(f.Screeny) Then
                    faults.Add(kv.Key & ": no screen")
                ElseIf Not f.Screeny.GetType() Is kv.Value Then
                    faults.Add(kv.Key & ": " & f.Screeny.GetType().Name)
                End If
            Catch ex As TargetInvocationException
                faults.Add(kv.Key & ": " & ex.InnerException.GetType().Name & " " & ex.InnerException.StackTrace)
            End Try
            ' Buisy is reset after every code, including one that threw, so a value left by one
            ' switch does not carry into the next.
            SetField(f, "Buisy", False)
        Next
        Assert.True(faults.Count = 0, String.Join(vbLf, faults))
        ' Any other intro type opens the newer first screen for code 1.
        g.ModIntroType = 2
        f.Screeny = New ScreenAskingFor(g, f, 1)
        MouseUp(f, 10, 10)
        Assert.IsType(Of FirstScreenClass2)(f.Screeny)
    End Sub

    '--- helpers: drive Form1 as Windows Forms does, behind the start --------------------------

    ''' <summary>
    ''' A form's start timer would run Startup (the mod choice and the licence check) at the next
    ''' DoEvents on this thread, which DataClass calls (TestGame stops it for its own form).
    ''' </summary>
    Friend Shared Sub StopTimer(ByVal f As Form1)
        ' Timer1 is a non-public instance property of Form1, reached through reflection as
        ' TestGame.MakeGame does; the Stop must come before any DoEvents on this thread.
        CType(GetType(Form1).GetProperty("Timer1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), System.Windows.Forms.Timer).Stop()
    End Sub

    Friend Shared Sub SetField(ByVal f As Form1, ByVal name As String, ByVal value As Object)
        ' GetField searches Form1's public and non-public instance fields; for a name it does not
        ' find it returns Nothing, and SetValue then throws NullReferenceException.
        GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).SetValue(f, value)
    End Sub

    ''' <summary>
    ''' The form as FinishUp leaves it in windowed mode: input accepted, client coordinates used as
    ''' they are.
    ''' </summary>
    Friend Shared Sub StartedForm(ByVal f As Form1)
        SetField(f, "StartupPhase", 2)
        f.windowsTxtFormPlease = True
        f.windowsFormWidth = f.Width
        f.windowsFormHeight = f.Height
    End Sub

    Friend Shared Sub Raise(ByVal f As Form1, ByVal onEvent As String, ByVal args As EventArgs)
        ' Finds the non-public instance method declared on Control that takes one argument of
        ' args' runtime type, such as OnMouseUp(MouseEventArgs), and invokes it on f; the call is
        ' virtual, so Form1's override runs, and an exception from it comes back wrapped in
        ' TargetInvocationException.
        GetType(Control).GetMethod(onEvent, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Type() {args.GetType()}, Nothing).Invoke(f, New Object() {args})
    End Sub

    Friend Shared Sub MouseUp(ByVal f As Form1, ByVal x As Integer, ByVal y As Integer)
        Raise(f, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    Friend Shared Sub MouseDown(ByVal f As Form1, ByVal x As Integer, ByVal y As Integer)
        Raise(f, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    Private Shared ReadOnly Base As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Makes a Form1 on a thread of its own with windows.txt holding text, closing every message
    ''' box it shows (counted in boxes). The thread of its own pumps only this form's messages.
    ''' </summary>
    Private Function FormWithWindowsTxt(ByVal text As String, ByRef boxes As Integer) As Form1
        Dim f As Form1 = Nothing
        Dim shown As Integer = 0
        Dim failure As Exception = Nothing
        Dim t As Thread
        ' windows.txt must exist before the thread starts, because Form1.New is what reads it.
        IO.File.WriteAllText(Base & "windows.txt", text)
        Try
            t = New Thread(Sub()
                               ' The closer timer is made on the new thread, so its ticks run from
                               ' that thread's message loop, the one still pumping while a message
                               ' box is up during Form1.New.
                               Dim closer As New System.Windows.Forms.Timer
                               closer.Interval = 100
                               AddHandler closer.Tick, Sub()
                                                           Dim frm As Form
                                                           For Each frm In Application.OpenForms.Cast(Of Form).ToList()
                                                               ' Application.OpenForms lists forms of every thread;
                                                               ' only forms whose type is named MessageBoxForm and
                                                               ' that belong to this thread (InvokeRequired False)
                                                               ' are counted and closed, so Close needs no
                                                               ' cross-thread call.
                                                               If frm.GetType().Name = "MessageBoxForm" And Not frm.InvokeRequired Then
                                                                   shown += 1
                                                                   frm.Close()
                                                               End If
                                                           Next
                                                       End Sub
                               closer.Start()
                               Try
                                   ' An exception from the constructor is kept in failure and
                                   ' thrown again on the test thread after Join, since one
                                   ' escaping this thread would end the process instead of failing
                                   ' the test.
                                   f = New Form1()
                               Catch ex As Exception
                                   failure = ex
                               End Try
                               closer.Stop()
                           End Sub)
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            ' Join waits at most 60000 ms and returns False if the thread has not ended, which
            ' fails the test with this message.
            Assert.True(t.Join(60000), "Form1.New did not return")
        Finally
            IO.File.Delete(Base & "windows.txt")
        End Try
        If Not IsNothing(failure) Then Throw failure
        ' No game behind it: its Dispose must not run from the finalizer.
        GC.SuppressFinalize(f)
        boxes = shown
        Return f
    End Function

    <Fact>
    Public Sub WindowsTxtAsksForAWindowOfAtLeast1024By768()
        Dim boxes As Integer
        ' Worked case: 800 x 600 is asked for and 1024 x 768 is kept, so each side below the
        ' minimum is raised to it; all four lines are valid, so no box appears.
        Dim f As Form1 = FormWithWindowsTxt("windowed_mode=on" & vbCrLf & "windowed_mode_w=800" & vbCrLf & "windowed_mode_h=600" & vbCrLf & "dpi_by_windows=on" & vbCrLf, boxes)
        Assert.Equal(0, boxes)
        Assert.True(f.windowsTxtFormPlease)
        Assert.True(f.Moveable)
        Assert.Equal(1024, f.windowsFormWidth)
        Assert.Equal(768, f.windowsFormHeight)
        Assert.False(f.startedWithDPIaware)
    End Sub

    <Fact>
    Public Sub BadWindowsTxtLineShowsTheMessageAndKeepsTheLinesBeforeIt()
        Dim boxes As Integer
        ' The second line's value is not a number: one box shows, width 1600 from the line before
        ' stays, height stays 0, and windowed_mode=on after the bad line never takes effect, so
        ' reading stops at the bad line.
        Dim f As Form1 = FormWithWindowsTxt("windowed_mode_w=1600" & vbCrLf & "windowed_mode_h=tall" & vbCrLf & "windowed_mode=on" & vbCrLf, boxes)
        Assert.Equal(1, boxes)
        Assert.Equal(1600, f.windowsFormWidth)
        Assert.Equal(0, f.windowsFormHeight)
        Assert.False(f.windowsTxtFormPlease)
        Assert.False(f.Moveable)
    End Sub

    <Fact>
    Public Sub GameTakesItsSettingsFromTheChosenModFile()
        Dim g As GameClass
        Dim f As New Form1()
        ' The game folder as GameClass takes it (with its separator).
        Dim dir As String = Base.TrimEnd("/"c, "\"c) & "/"
        ' This form comes from New Form1 directly, not from MakeGame, so its start timer is
        ' stopped by hand before anything pumps messages.
        StopTimer(f)
        IO.Directory.CreateDirectory(dir & "mods")
        ' The lines hold a title, a numeric key, a key and value with spaces around them, a line
        ' without '=', a folder key and an unknown key; the asserts show the spaces trimmed and
        ' the odd lines ignored.
        IO.File.WriteAllText(dir & "mods/tstart_mod.txt", "Test mod=with a title" & vbCrLf & "ModIntroType=2" & vbCrLf & " modopeningsoundtrack = intro.ogg" & vbCrLf & "no setting here" & vbCrLf & "ModScenarioDir=myscenarios" & vbCrLf & "Other=5" & vbCrLf)
        Try
            DrawMod.ModFile = "mods/tstart_mod.txt"
            g = New GameClass(f)
            SetField(f, "Game", g)
            Assert.Equal(2, g.ModIntroType)
            Assert.Equal("intro.ogg", g.ModOpeningSoundtrack)
            Assert.Equal("myscenarios", g.ModScenarioDir)
            DrawMod.ModFile = "mods/none_such.txt"
            ' A mod file that does not exist still yields a game, with ModIntroType 0 and an empty
            ' scenario folder.
            g = New GameClass(f)
            SetField(f, "Game", g)
            Assert.Equal(0, g.ModIntroType)
            Assert.Equal("", g.ModScenarioDir)
        Finally
            DrawMod.ModFile = "defaultmod.txt"
            IO.File.Delete(dir & "mods/tstart_mod.txt")
            If IO.Directory.GetFileSystemEntries(dir & "mods").Length = 0 Then IO.Directory.Delete(dir & "mods")
        End Try
    End Sub

    '--- sound ----------------------------------------------------------------------------------

    Private Function SoundFile(ByVal name As String) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), name)
        IO.File.WriteAllBytes(file, New Byte() {0, 1, 2, 3})
        Return file
    End Function

    ''' <summary>
    ''' A fresh sound device, after any Form1 left unreferenced has been finalized (its Dispose ends
    ''' the sound).
    ''' </summary>
    Private Function FreshEngine(ByVal f As Form1) As irrKlang.ISoundEngine
        GC.Collect()
        GC.WaitForPendingFinalizers()
        SoundMod.NOSOUND = False
        SoundMod.InitSound(f)
        ' Engine is SoundMod's private shared field, read by reflection so the test asks the same
        ' engine that SoundMod plays on.
        Return GetType(SoundMod).GetField("Engine", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
    End Function

    <Fact>
    Public Sub RestartLastBackgroundPlaysTheSameMusicAgain()
        Dim g As GameClass = TestGame.MakeGame()
        Dim engine As irrKlang.ISoundEngine = FreshEngine(g.FormRef)
        Dim song As String = SoundFile("tstart_song.ogg")
        Try
            SoundMod.PlayEventBackground(song, g.EditObj)
            Assert.True(engine.IsCurrentlyPlaying(song))
            SoundMod.STopEventBackground()
            Assert.False(engine.IsCurrentlyPlaying(song))
            ' Music switched off: nothing comes back.
            g.EditObj.IntroSoundOn = False
            ' RestartLastBackground checks IntroSoundOn: off, the last background stays silent;
            ' on, the same file plays again even after STopEventBackground, so the last
            ' background's path outlives the stop.
            SoundMod.RestartLastBackground(g.EditObj)
            Assert.False(engine.IsCurrentlyPlaying(song))
            g.EditObj.IntroSoundOn = True
            SoundMod.RestartLastBackground(g.EditObj)
            Assert.True(engine.IsCurrentlyPlaying(song))
        Finally
            SoundMod.STopEventBackground()
            IO.File.Delete(song)
        End Try
    End Sub

    <Fact>
    Public Sub LosingFocusSilencesTheGameAndFocusBringsTheLastMusicBack()
        Dim g As GameClass = TestGame.MakeGame()
        Dim f As Form1 = g.FormRef
        Dim engine As irrKlang.ISoundEngine = FreshEngine(f)
        Dim song As String = SoundFile("tstart_song.ogg")
        Dim song2 As String = SoundFile("tstart_song2.ogg")
        Dim voice As String = SoundFile("tstart_voice.wav")
        Try
            StartedForm(f)
            f.Screeny = New ScreenClass(g, -1, f)
            g.EditObj.SoundOn = True
            SoundMod.PlayEventBackground(song, g.EditObj)
            SoundMod.PlayEventWave(voice, g.EditObj)
            ' A system pop-up taking the focus keeps the sound.
            g.EditObj.systemPopup = True
            Raise(f, "OnLostFocus", EventArgs.Empty)
            Assert.True(engine.IsCurrentlyPlaying(song))
            g.EditObj.systemPopup = False
            Raise(f, "OnLostFocus", EventArgs.Empty)
            Assert.True(SoundMod.NOSOUND)
            Assert.False(engine.IsCurrentlyPlaying(song))
            Assert.False(engine.IsCurrentlyPlaying(voice))
            ' Music asked for while away starts only when the focus is back.
            SoundMod.PlayEventBackground(song2, g.EditObj)
            Assert.False(engine.IsCurrentlyPlaying(song2))
            Raise(f, "OnGotFocus", EventArgs.Empty)
            Assert.False(SoundMod.NOSOUND)
            Assert.True(engine.IsCurrentlyPlaying(song2))
            Assert.False(engine.IsCurrentlyPlaying(song))
        Finally
            ' NOSOUND is reset in Finally so a failed assertion does not leave the later tests
            ' without sound.
            SoundMod.NOSOUND = False
            SoundMod.STopEventBackground()
            IO.File.Delete(song)
            IO.File.Delete(song2)
            IO.File.Delete(voice)
        End Try
    End Sub

End Class
