' Hosts the whole game in one form: the constructor reads windows.txt for DPI and window-size
' settings and starts Timer1, whose first tick runs Startup (mod choice) and then FinishUp (serial
' and add-on checks, display mode, sound, Direct2D options, first screen), which sets StartupPhase
' to 2. After that, paint, mouse-button, mouse-move, key and timer events are passed to the
' current screen object held in Screeny, with form coordinates turned into game coordinates when
' doubleSize is on. Each handler gets back a ScreenReturnClass that can ask for a repaint, a
' switch to a numbered screen class, or opening or closing a popup; the screen under an open popup
' waits in StoredScreeny. The Buisy flag is the shared guard that stops these handlers from
' running inside one another, and events that arrive while it is set are dropped or diverted.
Imports irrklang
Imports System.IO
Imports System.Runtime.InteropServices
Public Class Form1

    ' Declarations
    Public Const ENUM_CURRENT_SETTINGS As Integer = -1 'enum current display device
    ''' <summary>
    ''' Flags for ChangeDisplaySettings. FinishUp passes CDS_FULLSCREEN, which makes the mode change
    ''' temporary rather than stored in the registry, so Windows restores the desktop mode when the
    ''' process ends.
    ''' </summary>
    Public Const CDS_UPDATEREGISTRY As Integer = &H1
    Public Const CDS_TEST As Integer = &H2
    Public Const CDS_FULLSCREEN As Integer = &H4
    Public Declare Auto Function GetSystemMetrics Lib "user32" (ByVal nIndex As Int32) As Int32

    ''' <summary>
    ''' Opts the process out of Windows DPI virtualization, so the form works in physical pixels and
    ''' Windows does not stretch its bitmap. The constructor calls it unless windows.txt sets
    ''' dpi_by_windows=on.
    ''' </summary>
    Public Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean

    ''' <summary>
    ''' Return codes of ChangeDisplaySettings. FinishUp accepts the requested fullscreen mode only
    ''' when the result equals DISP_CHANGE_SUCCESSFUL.
    ''' </summary>
    Public Const DISP_CHANGE_SUCCESSFUL As Integer = 0
    Public Const DISP_CHANGE_RESTART As Integer = 1
    Public Const DISP_CHANGE_FAILED As Integer = -1

#Region "steam_api64.dll_restart"
    Declare Auto Function SteamAPI_RestartAppIfNecessary Lib "steam_api64.dll" (ByVal appId As Integer) As Integer
#End Region


    Private TempKeyTest As Integer = 0


    ''' <summary>
    ''' The single GameClass instance, created in FinishUp and also published as TGame. It is
    ''' Nothing until then, which is why Timer1_Tick checks it before reading turn data.
    ''' </summary>
    Private Game As GameClass
    ''' <summary>
    ''' The screen that currently receives input and paints the form. It is replaced whenever a
    ''' handler returns NewScreen greater than 0, and swapped back from StoredScreeny when a popup
    ''' closes.
    ''' </summary>
    Public Screeny As ScreenClass
    ''' <summary>
    ''' Holds the screen that was active when a popup opened, so the popup can be disposed and this
    ''' screen resumed when ClosePopUp is returned.
    ''' </summary>
    Public StoredScreeny As ScreenClass

    ''' <summary>
    ''' Set on a left press and cleared on release. It is mirrored into DrawMod.MouseClicked, which
    ''' MouseLeave also clears.
    ''' </summary>
    Public MouseClicked As Boolean
    Private MouseTime As Date
    Public FullScreen As Boolean
    Public RightMousePressed As Boolean
    ''' <summary>
    ''' Last cursor position in game coordinates, already scaled by doubleModX/Y. The timer passes
    ''' it to HandleTooltip and HandleTimerWheel because ticks carry no mouse position.
    ''' </summary>
    Public LastMouseX As Integer
    Public LastMouseY As Integer
    Public LastMouseOverX As Integer
    Public LastMouseOverY As Integer
    ''' <summary>
    ''' Cursor position recorded when the tooltip text last changed during a tick that led to a
    ''' repaint.
    ''' </summary>
    Public LastTipX As Integer
    Public LastTipY As Integer
    Public LastTipText As String
    ''' <summary>
    ''' Where the current tooltip text was first seen. MouseMove hides the tooltip once the cursor
    ''' is 20 or more pixels away from this point on either axis.
    ''' </summary>
    Public LastTipTextX As Integer
    Public LastTipTextY As Integer

    Private StartupPhase As Integer '0 nothing, 1= startup, 2= normal
    ''' <summary>
    ''' Re-entrancy guard shared by every handler that calls into Screeny. A handler sets it, does
    ''' its work and clears it, and any handler that finds it set returns at once (MouseUp diverts
    ''' to HandleBLOCKEDMouseUp instead). Every early exit that reaches Screeny code must clear it,
    ''' or all later input and ticks are ignored.
    ''' </summary>
    Public Buisy As Boolean
    ''' <summary>
    ''' True only while OnPaint is inside PaintScreeny, so other code can tell a paint-driven call
    ''' from a direct one.
    ''' </summary>
    Public onPaintCallInProgress As Boolean
    Private CollectCount As Integer
    ''' <summary>
    ''' Counts timer ticks since the mouse last moved. MouseMove resets it to 0, and the timer shows
    ''' the tooltip once it passes 6.
    ''' </summary>
    Private CheckMouseMove As Integer

    ''' <summary>
    ''' When True, the game draws at its own resolution and the result is scaled onto the form.
    ''' Mouse and clip coordinates are multiplied by doubleModX/doubleModY to map form pixels to
    ''' game pixels.
    ''' </summary>
    Public doubleSize As Boolean = False
    ''' <summary>
    ''' Form-to-game scale factors, used only when doubleSize is on. For example, with 2 a click at
    ''' form pixel (100,50) becomes game pixel (200,100).
    ''' </summary>
    Public doubleModX As Single
    Public doubleModY As Single
    ''' <summary>
    ''' Set only around the tooltip-only repaint in Timer1_Tick. Screeny.Paint receives it so it can
    ''' redraw just the tooltip.
    ''' </summary>
    Private tempOnlyToolTip As Boolean = False

    ''' <summary>
    ''' True when SetProcessDPIAware was called. FinishUp forces DoubleSize off when this is False,
    ''' because Windows then does the scaling itself.
    ''' </summary>
    Public startedWithDPIaware As Boolean = False

    ''' <summary>
    ''' True when windows.txt sets windowed_mode=on. It selects a fixed-size bordered window of
    ''' windowsFormWidth x windowsFormHeight instead of fullscreen, and makes mouse handlers use
    ''' client coordinates without a monitor offset.
    ''' </summary>
    Public windowsTxtFormPlease As Boolean = False
    ''' <summary>
    ''' Window size from windows.txt, raised to at least 1024 x 768 while parsing. FinishUp uses it
    ''' as the game's ScreenWidth/ScreenHeight in windowed mode.
    ''' </summary>
    Public windowsFormWidth As Integer
    Public windowsFormHeight As Integer


    ''' <summary>
    ''' Sets culture and reads the DPI and window settings from windows.txt. This must happen before
    ''' InitializeComponent, because DPI awareness has to be declared before the window exists.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' set Thread culture

        Dim cultureInfo As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")


        ' Making en-US the default for new threads as well as this one means conversions such as
        ' the implicit string-to-Integer reads of windows.txt use the same number format on every
        ' machine.
        System.Globalization.CultureInfo.DefaultThreadCurrentCulture = cultureInfo
        System.Globalization.CultureInfo.DefaultThreadCurrentUICulture = cultureInfo

        System.Threading.Thread.CurrentThread.CurrentCulture = cultureInfo
        System.Threading.Thread.CurrentThread.CurrentUICulture = cultureInfo


        Dim temper As Boolean
        ' With no windows.txt the process always asks to be DPI-aware and starts in fullscreen
        ' mode.
        If Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "windows.txt") Then

            Try

                temper = SetProcessDPIAware()
                ' The flag records that the call was made without throwing, not the Boolean the
                ' call returns.
                startedWithDPIaware = True
            Catch
            End Try

        Else
            Try
                ' Reads key=value lines. Unknown keys are ignored, and a later line for the same
                ' key overrides an earlier one.
                Using sr As IO.StreamReader = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "windows.txt")
                Do While sr.EndOfStream = False
                    Dim newline As String
                    newline = sr.ReadLine
                    Dim switcher() As String
                    Dim setting As String
                    ' "windowed_mode_w=1600" splits into ("windowed_mode_w","1600"). A recognized
                    ' key with no "=" has no second element and throws, which ends parsing through
                    ' the Catch below.
                    switcher = newline.Split(New Char() {"="c})
                    If switcher(0) = "dpi_by_windows" Then
                        setting = switcher(1)
                        If setting = "on" Then
                            ' "on" leaves DPI scaling to Windows. Any other value, including a
                            ' blank one, makes the process DPI-aware.
                            startedWithDPIaware = False
                        Else
                            temper = SetProcessDPIAware()
                            startedWithDPIaware = True
                        End If
                    End If
                    If switcher(0) = "windowed_mode" Then
                        setting = switcher(1)
                        If setting = "on" Then
                            windowsTxtFormPlease = True
                        Else
                            windowsTxtFormPlease = False
                        End If

                    End If
                    If switcher(0) = "windowed_mode_w" Then
                        ' The value converts implicitly to Integer, so non-numeric text throws
                        ' into the Catch. For example, 800 is raised to 1024 here, while 1600 is
                        ' kept.
                        windowsFormWidth = switcher(1)
                        If windowsFormWidth < 1024 Then
                            windowsFormWidth = 1024
                        End If
                    End If
                    If switcher(0) = "windowed_mode_h" Then
                        windowsFormHeight = switcher(1)
                        If windowsFormHeight < 768 Then
                            windowsFormHeight = 768
                        End If
                    End If

                Loop
                End Using
            Catch
                ' Any error stops reading at that line. Settings already parsed from earlier lines
                ' stay in effect.
                MsgBox("Error trying to read windows.txt file.")
            End Try
        End If

        InitializeComponent()
        ' Timer1 drives startup: its first tick calls Startup, so the form finishes constructing
        ' and shows before the mod dialog and checks run.
        Timer1.Enabled = True




    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The wait cursor stays until FinishUp resets it to the default.
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
    End Sub
#Region "Startup"
    ''' <summary>
    ''' Picks the mod file and then always calls FinishUp exactly once, whichever branch is taken.
    ''' ModFile is a relative path later resolved against the program folder.
    ''' </summary>
    Public Sub Startup()
        Me.Text = "Shadow Empire : Planetary Conquest"
        Me.Icon = New Icon(AppDomain.CurrentDomain.BaseDirectory & "se1.ico")

        Dim txt As String = ""
        Try
            ' Clears the previous run's server log. A failure such as a locked file is ignored.
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "logs/ServerLog.txt") = True Then
                File.Delete(AppDomain.CurrentDomain.BaseDirectory & "logs/ServerLog.txt")
            End If
        Catch ex As Exception

        End Try


        Dim mods() As FileInfo
        Dim dinfo As DirectoryInfo
        Dim errored As Boolean
        Dim fstream As StreamReader
        Dim cDefaultMod As String
        Dim tListener As String
        Dim tCounter As Integer
        ' If the mods folder is missing or unreadable, errored makes startup fall back to
        ' defaultmod.txt without asking.
        Try
            dinfo = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory & "mods/")
            mods = dinfo.GetFiles("*.txt")
            errored = False
        Catch
            errored = True
        End Try


        If errored = False Then

            If mods.Length > 0 Then


                ' The first line of each mod file serves as its display name in the selection
                ' prompt, starting with defaultmod.txt as entry 0.
                fstream = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "defaultmod.txt")
                cDefaultMod = fstream.ReadLine
                fstream.Close()


                ' With two mod files the prompt reads "0] <default name>", "1] <first mod name>",
                ' "2] <second mod name>", one per line, numbered in the order GetFiles returned
                ' them.
                tListener = "0] " & cDefaultMod & ControlChars.NewLine
                tCounter = 0
                For Each tempO As FileInfo In mods
                    tCounter = tCounter + 1
                    fstream = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "mods/" & tempO.Name)
                    cDefaultMod = fstream.ReadLine
                    fstream.Close()
                    tListener = tListener & Trim(Str(tCounter)) & "] " & cDefaultMod & ControlChars.NewLine
                Next

                ' Val turns the typed text into a number, so Cancel, an empty answer or text
                ' without leading digits gives 0, and the default mod is used. With three mods,
                ' typing 2 selects mods(1), while 0 or 4 falls back to the default.
                tCounter = Val(InputBox(tListener, "Shadow Empire : Planetary Conquest : Select Mod"))
                If tCounter > 0 And tCounter <= mods.Length Then
                    ModFile = "mods/" & mods(tCounter - 1).Name
                    FinishUp()
                Else
                    ModFile = "defaultmod.txt"
                    FinishUp()
                End If


            Else
                ModFile = "defaultmod.txt"
                FinishUp()
            End If


        Else
            ModFile = "defaultmod.txt"
            FinishUp()
        End If

    End Sub
#End Region


    ''' <summary>
    ''' Runs the rest of startup in a fixed order. It creates Game, checks the serial and add-on
    ''' keys, picks the window or display mode, sets ScreenWidth/Height, optionally switches to
    ''' double size, starts sound, reads the Direct2D options, then creates and paints the first
    ''' screen. StartupPhase becomes 2 only at the end, so paint and input handlers stay idle until
    ''' Screeny exists.
    ''' </summary>
    Public Sub FinishUp()

        Dim tempGF As Graphics
        ' DPIx/DPIy are taken from the form's own window. If the process is DPI-aware, a 150%
        ' display reports 144 here rather than 96.
        tempGF = Graphics.FromHwnd(Me.Handle)
        DPIx = tempGF.DpiX
        DPIy = tempGF.DpiY


        Game = New GameClass(Me)
        TGame = Game
        ' Without DPI awareness, Windows already scales the window, so the game's own double-size
        ' scaling is switched off for this run.
        If startedWithDPIaware = False Then
            TGame.EditObj.DoubleSize = False
        End If
        doubleSize = TGame.EditObj.DoubleSize

        Dim regError As Integer = 0
        Dim tEmail As String
        Dim tSerial As String
        Dim CompanionReg As String
        Dim t6 As String
        Dim RepublicaSerial As String
        Dim tREG As IO.StreamReader
        Try
            'CheckSerialKey
            tREG = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "serialreg.txt")
            Try
                tEmail = tREG.ReadLine
                tSerial = tREG.ReadLine
                ' Keeps only the text after the first "=". For "Serial=AB12" InStr returns 7, and
                ' Mid from position 8 yields "AB12". A line without "=" is used whole.
                If InStr(tSerial, "=") > 0 Then
                    tSerial = Mid(tSerial, InStr(tSerial, "=") + 1)
                End If

                CompanionReg = tREG.ReadLine
                ' Whichever of the third and fourth lines carries each prefix fills CompanionReg
                ' or RepublicaSerial. Missing lines leave these variables empty or Nothing.
                If InStr(CompanionReg, "OceaniaSerial=") > 0 Then
                    CompanionReg = Mid(CompanionReg, InStr(CompanionReg, "=") + 1)
                End If
                If InStr(CompanionReg, "RepublicaSerial=") > 0 Then
                    RepublicaSerial = Mid(CompanionReg, InStr(CompanionReg, "=") + 1)
                End If

                t6 = tREG.ReadLine
                If InStr(t6, "RepublicaSerial=") > 0 Then
                    RepublicaSerial = Mid(t6, InStr(t6, "=") + 1)
                End If
                If InStr(t6, "OceaniaSerial=") > 0 Then
                    CompanionReg = Mid(t6, InStr(t6, "=") + 1)
                End If
            Catch
                tEmail = ""
                tSerial = ""
                CompanionReg = ""
                t6 = ""
                RepublicaSerial = ""
                ' regError codes: 11 means the file opened but reading failed, 12 means it could
                ' not be opened, 1 and 2 mean the registry key was missing or unreadable, 21 means
                ' a value is Nothing and 22 means a value is empty. The code is shown in the
                ' failure message.
                regError = 11
            End Try
            tREG.Close()
        Catch
            tEmail = ""
            tSerial = ""
            CompanionReg = ""
            t6 = ""
            RepublicaSerial = ""
            regError = 12
        End Try
        Dim registrysearchret As String = ""
        Dim authorized As Integer = 0
        ' Reads the stored serial from the "authorized" value under the program's key in
        ' HKEY_LOCAL_MACHINE\Software. The whole key path is opened again for GetValue after the
        ' existence check.
        If regError <= 0 Then
            Dim RegistryValue As Object
            Dim success As Integer = 0
            Try

                RegistryValue = My.Computer.Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("SyteRen").OpenSubKey("Shadow Empire")

                registrysearchret = ""
                If IsNothing(RegistryValue) = False Then
                    registrysearchret = My.Computer.Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("SyteRen").OpenSubKey("Shadow Empire").GetValue("authorized")
                Else
                    success = 1
                End If
            Catch
                success = 2
            End Try
            ' If the 64-bit view has no key or throws, the same key is tried under Wow6432Node,
            ' where a 32-bit installer would have written it.
            If success > 0 Then
                Try

                    RegistryValue = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node").OpenSubKey("SyteRen").OpenSubKey("Shadow Empire")
                    registrysearchret = ""
                    If IsNothing(RegistryValue) = False Then
                        registrysearchret = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node").OpenSubKey("SyteRen").OpenSubKey("Shadow Empire").GetValue("authorized")
                    Else
                        regError = 1
                    End If
                Catch
                    regError = 2
                End Try

            End If

            ' The comparison ignores case and surrounding spaces, so " ab12 " in the file matches
            ' "AB12" in the registry. On a match the serial is also kept as PbemSerial.
            If Trim(LCase(tSerial)) = Trim(LCase(registrysearchret)) Then
                authorized = 1
                Game.EditObj.PbemSerial = registrysearchret
            End If
        End If
        ' This check runs after the comparison and can override it: a missing or empty serial on
        ' either side always counts as unauthorized, so two empty values never pass.
        If IsNothing(tSerial) Or IsNothing(registrysearchret) Then
            regError = 21
            authorized = 0
        Else
            If tSerial = "" Or registrysearchret = "" Then
                regError = 22
                authorized = 0
            End If
        End If
        ' Without a matching serial the message shows regError and End stops the process
        ' immediately; no further startup runs.
        If authorized = 0 Then

            MsgBox("No valid serial found. Bluefield Studio error-code: " & regError.ToString & " .Please go to www.publisher.example/helpdesk/ if you need assistance. ", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
            End
        End If

        '*****************************************************************************
        '*****************************************************************************
        '*****************************************************************************
        registrysearchret = ""
        ' The same lookup is repeated for the "Oceania" value against CompanionReg. A failure here
        ' only withholds the add-on and does not stop the game.
        regError = 0
        authorized = 0

        If regError <= 0 Then
            Dim RegistryValue As Object
            Dim success As Integer = 0
            Try

                RegistryValue = My.Computer.Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("SyteRen").OpenSubKey("Shadow Empire")
                registrysearchret = ""
                If IsNothing(RegistryValue) = False Then
                    registrysearchret = My.Computer.Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("SyteRen").OpenSubKey("Shadow Empire").GetValue("Oceania")
                Else
                    success = 1
                End If
            Catch
                success = 2
            End Try

            If success > 0 Then
                Try

                    RegistryValue = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node").OpenSubKey("SyteRen").OpenSubKey("Shadow Empire")
                    registrysearchret = ""
                    If IsNothing(RegistryValue) = False Then
                        registrysearchret = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node").OpenSubKey("SyteRen").OpenSubKey("Shadow Empire").GetValue("Oceania")
                    Else
                        regError = 1
                    End If
                Catch
                    regError = 2
                End Try

            End If
            ' Same case-insensitive, trimmed comparison as the main serial, again overruled below
            ' when either side is Nothing or empty.
            If Trim(LCase(CompanionReg)) = Trim(LCase(registrysearchret)) Then
                authorized = 1
            End If
        End If

        If IsNothing(CompanionReg) Or IsNothing(registrysearchret) Then
            regError = 21
            authorized = 0
        Else
            If CompanionReg = "" Or registrysearchret = "" Then
                regError = 22
                authorized = 0
            End If
        End If


        ' A matching companion key registers add-on 2 with the game.
        If authorized = 1 Then
            Game.AddDLC(2)
        End If


        ' Third lookup, for the "Republica" value against RepublicaSerial. A match registers
        ' add-on 3.
        registrysearchret = ""
        regError = 0
        authorized = 0
        If regError <= 0 Then
            Dim RegistryValue As Object
            Dim success As Integer = 0
            Try

                RegistryValue = My.Computer.Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("SyteRen").OpenSubKey("Shadow Empire")
                registrysearchret = ""
                If IsNothing(RegistryValue) = False Then
                    registrysearchret = My.Computer.Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("SyteRen").OpenSubKey("Shadow Empire").GetValue("Republica")
                Else
                    success = 1
                End If
            Catch
                success = 2
            End Try

            If success > 0 Then
                Try

                    RegistryValue = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node").OpenSubKey("SyteRen").OpenSubKey("Shadow Empire")
                    registrysearchret = ""
                    If IsNothing(RegistryValue) = False Then
                        registrysearchret = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node").OpenSubKey("SyteRen").OpenSubKey("Shadow Empire").GetValue("Republica")
                    Else
                        regError = 1
                    End If
                Catch
                    regError = 2
                End Try

            End If
            If Trim(LCase(RepublicaSerial)) = Trim(LCase(registrysearchret)) Then
                authorized = 1
            End If
        End If

        If IsNothing(RepublicaSerial) Or IsNothing(registrysearchret) Then
            regError = 21
            authorized = 0
        Else
            If RepublicaSerial = "" Or registrysearchret = "" Then
                regError = 22
                authorized = 0
            End If
        End If


        If authorized = 1 Then
            Game.AddDLC(3)
        End If

        ' Add-on 3 takes precedence over add-on 2 for the replacement background. Only add-on 3
        ' also swaps the regime frame image.
        If Game.CheckDLCpresent(3) = True Then
            Game.BACKGROUND1BRADATRO2 = BitmapStore.ReloadFile(Game.BACKGROUND1BRADATRO2, "shadow/politics/backgroundmarc2.png", True, False, False, False)
            Game.SE1_REGIMEFRAME2 = BitmapStore.ReloadFile(Game.SE1_REGIMEFRAME2, "shadow/politics/regimeframe2.png", True, False, False, False)
        ElseIf Game.CheckDLCpresent(2) = True Then
            Game.BACKGROUND1BRADATRO2 = BitmapStore.ReloadFile(Game.BACKGROUND1BRADATRO2, "shadow/navyassets/backgroundmarc2.png", True, False, False, False)

        End If

        Game.EditObj.ShownWelcome = False

        Game.FormRef = Me
        TGame = Game

        ' Working area of the form's monitor, meaning the screen minus the taskbar. It is used
        ' only as the initial size in the fallback fullscreen path.
        Dim tempRect As Rectangle = Screen.FromControl(Me).WorkingArea
        ' Windowed mode from windows.txt: fixed window of the configured size, bordered, not
        ' fullscreen.
        If windowsTxtFormPlease = True Then
            Me.Width = windowsFormWidth
            Me.Height = windowsFormHeight
            If Game.Data.Product >= 7 Then
                If Game.EditObj.DoubleSizePercentage <= 100 Then

                Else
                    ' Checks that the window still yields at least 1280 x 768 game pixels at the
                    ' saved zoom. For example, width 1600 at 150% gives 1600*100/150 = 1067, which
                    ' is below 1280, so zoom drops to 100%, double size is turned off and
                    ' editobj.txt is saved.
                    If CType(Me.Width * 100 / Game.EditObj.DoubleSizePercentage, Integer) < 1280 Then
                        Game.EditObj.DoubleSizePercentage = 100
                        Game.EditObj.DoubleSize = False
                        Game.EditObj.Save(Game.AppPath & "editobj.txt")
                    End If
                    If CType(Me.Height * 100 / Game.EditObj.DoubleSizePercentage, Integer) < 768 Then
                        Game.EditObj.DoubleSizePercentage = 100
                        Game.EditObj.DoubleSize = False
                        Game.EditObj.Save(Game.AppPath & "editobj.txt")
                    End If
                End If

            End If
            Me.BackColor = Drawing.Color.Black
            Me.Visible = True

            ' The startup label is removed once the game takes over the form, in every
            ' display-mode branch.
            Label1.Dispose()
            FullScreen = False
            Me.FormBorderStyle = FormBorderStyle.FixedSingle


            Me.Refresh()
        Else

            ' do fullscreen mode by default

            Dim trying As Boolean = False


            ' A resolution override of at least 1280 x 768 in the saved settings (products 6 and
            ' later) makes the game try switching the monitor itself to that mode.
            If (Game.Data.Product >= 6 And Game.EditObj.overruleScreenResWidth >= 1280 And Game.EditObj.overruleScreenResHeight >= 768) Then
                Dim dm2 As New DEVMODE1
                dm2.dmSize = Marshal.SizeOf(dm2)

                ' if there was a current display device setting
                If 0 <> EnumDisplaySettings(Nothing, 0, dm2) Then

                    ' The startup screen size is recorded before the mode change, so it reflects
                    ' the desktop resolution.
                    Game.StartupScreenWidth = Screen.PrimaryScreen.Bounds.Width
                    Game.StartupScreenHeight = Screen.PrimaryScreen.Bounds.Height

                    ' populate required members
                    dm2.dmDeviceName = New [String](New [Char](32) {})
                    dm2.dmFormName = New [String](New [Char](32) {})
                    dm2.dmSize = CShort(Marshal.SizeOf(dm2))

                    ' these are the only two actually necessary to change
                    dm2.dmPelsWidth = Game.EditObj.overruleScreenResWidth
                    dm2.dmPelsHeight = Game.EditObj.overruleScreenResHeight


                    Dim ReturnCode As Integer
                    Try
                        ' Colour depth and refresh rate are copied from the current mode
                        ' (ENUM_CURRENT_SETTINGS) so that only width and height differ from what
                        ' the monitor runs now. If reading them throws, the values from mode 0 are
                        ' kept.
                        Dim dm3 As New DEVMODE1
                        EnumDisplaySettings(Nothing, ENUM_CURRENT_SETTINGS, dm3)

                        dm2.dmBitsPerPel = dm3.dmBitsPerPel
                        dm2.dmDisplayFrequency = dm3.dmDisplayFrequency
                    Catch

                    End Try
                    ' A result other than DISP_CHANGE_SUCCESSFUL, including DISP_CHANGE_RESTART,
                    ' leaves trying False so the borderless fallback below is used.
                    ReturnCode = ChangeDisplaySettings(dm2, CDS_FULLSCREEN)
                    ReturnCode = ReturnCode
                    ' if the screen mode has been changed successfully
                    If (DISP_CHANGE_SUCCESSFUL = ReturnCode) Then
                        trying = True
                    End If

                    If trying Then
                        Me.Width = dm2.dmPelsWidth
                        Me.Height = dm2.dmPelsHeight
                        Me.Location = New Point(0, 0)
                        Me.BackColor = Drawing.Color.Black
                        Me.Visible = True

                        Label1.Dispose()
                        FullScreen = True
                    End If

                End If

            End If
            ' Fallback fullscreen: the form covers the primary screen's full bounds at the current
            ' desktop resolution. The working-area size set first is overwritten by the Bounds
            ' assignment.
            If trying = False Then


                Game.StartupScreenWidth = Screen.PrimaryScreen.Bounds.Width
                Game.StartupScreenHeight = Screen.PrimaryScreen.Bounds.Height
                Me.Width = tempRect.Width
                Me.Height = tempRect.Height
                Me.Location = New Point(0, 0)
                Me.Bounds = Screen.PrimaryScreen.Bounds
                Me.BackColor = Drawing.Color.Black
                Me.Visible = True

                Label1.Dispose()
                FullScreen = True

            End If
        End If


        ' In windowed mode the game size is the configured size; in fullscreen it is the form's
        ' size after the mode setup above. RealScreenWidth/Height keep these values.
        If FullScreen = False Then
            Game.ScreenWidth = windowsFormWidth
            Game.ScreenHeight = windowsFormHeight
        Else
            Game.ScreenHeight = Me.Height
            Game.ScreenWidth = Me.Width
        End If

        Game.RealScreenWidth = Game.ScreenWidth
        Game.RealScreenHeight = Game.ScreenHeight


        ''''''''''''''''''''''''' triggers double-screen mode automatic
        If Game.ScreenWidth = Game.RealScreenWidth And Game.ScreenHeight = Game.RealScreenHeight Then
            If FullScreen = True Then
                If Game.EditObj.AutoDpiCheckDone = False And Game.EditObj.DoubleSize = False Then
                    ' On a first fullscreen run at 3840 x 2160 or more with even dimensions, 200%
                    ' double size is switched on and saved. AutoDpiCheckDone stops this from
                    ' re-enabling it after the player turns it off.
                    If Game.ScreenWidth >= 3840 And Game.ScreenHeight >= 2160 Then
                        If Game.ScreenWidth Mod 2 = 0 Then
                            If Game.ScreenHeight Mod 2 = 0 Then
                                Game.EditObj.DoubleSize = True
                                Game.EditObj.DoubleSizePercentage = 200
                                Game.EditObj.AutoDpiCheckDone = True
                                Game.EditObj.Save(Game.AppPath & "editobj.txt")
                                Me.doubleSize = True
                            End If
                        End If
                    End If



                End If

            End If
        End If

        ' Only a warning: startup continues below 1280 x 768.
        If Game.ScreenWidth < 1280 Or Game.ScreenHeight < 768 Then
            MsgBox("The minimum screen resolution your desktop needs to have is 1280x768.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
        End If
        If doubleSize = True Then

            ' With double size on, HandyFunctionsObj.SwitchResolution is given the form before any
            ' screen is created.
            Game.HandyFunctionsObj.SwitchResolution(Me)
        End If


        ' Sound starts only after the display setup, and before the first screen is created.
        InitSound(Me)

        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "direct2d.txt") = False Then
            Game.useD2D = False
            Game.useD2D_Cinematic = False
            Game.useD2D_ExtraScalingOps = False
        Else

            Dim sr As IO.StreamReader = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "direct2d.txt")

            If sr.EndOfStream = False Then

                Dim t As String
                t = sr.ReadLine

                Dim t2 As String

                Dim t3 As String
                t3 = "false"

                If sr.EndOfStream = False Then
                    Try

                        t2 = sr.ReadLine


                    Catch ex As Exception
                        t2 = "false"

                    End Try
                    If sr.EndOfStream = False Then
                        Try

                            t3 = sr.ReadLine


                        Catch ex As Exception
                            t3 = "false"

                        End Try

                    Else
                        t3 = "false"
                    End If
                Else
                    t2 = "false"
                End If
                sr.Close()

                If t = "true" Then
                    Game.useD2D = True
                    If Game.SuperAdminRights = True Then
                        Game.useD2D_Cinematic = True
                    End If
                    Game.useD2D_Cinematic = True
                    If t2 = "false" Then
                        Game.useD2D_Cinematic = False
                    End If

                    If t3 = "true" Then
                        Game.useD2D_ExtraScalingOps = True
                    End If

                    ' The Direct2D helper is created only when Direct2D is enabled. PaintScreeny
                    ' checks it for Nothing on its non-doubled full-frame path.
                    Game.PridaniaD2D = New PridaniaD2dClass(Game)
                End If
            Else
                ' An empty file leaves Direct2D off.
                sr.Close()
                Game.useD2D = False
            End If

        End If
        ' The mod's intro type picks the first screen: 0 gives FirstScreenClass, 2 gives the
        ' cinematic intro (the Direct2D version when cinematics are enabled), and any other value
        ' gives FirstScreenClass2.
        If DrawMod.TGame.ModIntroType = 0 Then
            Screeny = New FirstScreenClass(Game, Me)
        ElseIf DrawMod.TGame.ModIntroType = 2 Then


            If Game.useD2D_Cinematic Then
                Screeny = New CinematicsScreenClass_D2D(Game, Me)

            Else

                Screeny = New CinematicsScreenClass(Game, Me)
            End If


        Else

            Screeny = New FirstScreenClass2(Game, Me, True)
        End If

        PaintScreeny()
        ' Auto-scaling is turned off so the form does not resize itself for font or DPI changes
        ' after the size was set above.
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.None
        Timer1.Enabled = True
        ' From here on the paint, input and timer handlers stop returning early, and
        ' OnPaintBackground stops erasing the background.
        StartupPhase = 2
        Me.Cursor = System.Windows.Forms.Cursors.Default
        If IsNothing(tempGF) = False Then
            tempGF.Dispose()
            tempGF = Nothing
        End If
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' Once the game draws, Windows would otherwise fill the form with BackColor before each
        ' paint, and that fill would show between the erase and the copy of the screen bitmap.
        If StartupPhase < 2 Then

            MyBase.OnPaintBackground(e)
        Else
            'Do nothing
        End If
    End Sub


    ''' <summary>
    ''' Estimates memory in thousands of bytes: 32 bits per pixel over 8 bits per byte, divided by
    ''' 1000. A 1920 x 1080 form gives 32*1920*1080/8000 = 8294, and the current screen's own figure
    ''' is added to that.
    ''' </summary>
    Public Function GetMemorySize() As Integer

        Const bpp As Integer = 32
        GetMemorySize = CType(bpp * Me.Width * Me.Height / 8000, Integer)


        GetMemorySize = GetMemorySize + Screeny.GetMemorySize

    End Function

    ''' <summary>
    ''' Draws a centred message box straight onto the window, outside the normal screen painting.
    ''' The background is placed 185 pixels left of and 106 pixels above the screen centre, and the
    ''' text is centred on x+185. At 1920 x 1080 the box starts at (775,434), the first line is
    ''' centred at (960,500) and the second at (960,550).
    ''' </summary>
    Public Sub SuperImposeMessage(ByVal texty As String, ByVal texty2 As String)
        Dim x As Integer
        Dim y As Integer
        x = CType(Game.RealScreenWidth / 2 - 185, Integer)
        y = CType(Game.RealScreenHeight / 2 - 106, Integer)
        Dim graphics1 As Graphics
        graphics1 = Graphics.FromHwnd(Me.Handle)
        DrawSimple(graphics1, BitmapStore.GetBitmap(Game.SE1_SUPERIMPOSEBACKGROUND, 0), x, y)

        ' Strings of 0 or 1 characters are not drawn. Each line is drawn twice, in brown one pixel
        ' down and right and then in white, which gives a drop shadow.
        If texty.Length > 1 Then
            DrawTextColouredConsoleCenter(graphics1, texty, Game.BradatroFont3, x + 185 + 1, y + 66 + 1, Game.seColBrown)
            DrawTextColouredConsoleCenter(graphics1, texty, Game.BradatroFont3, x + 185, y + 66, Game.seColWhite)
        End If
        If texty2.Length > 1 Then

            DrawTextColouredConsoleCenter(graphics1, texty2, Game.BradatroFont4, x + 185 + 1, y + 66 + 50 + 1, Game.seColBrown)
            DrawTextColouredConsoleCenter(graphics1, texty2, Game.BradatroFont4, x + 185, y + 66 + 50, Game.seColWhite)
        End If

        graphics1.Dispose()
        graphics1 = Nothing

        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Repaints only the invalidated region by passing its clip rectangle to PaintScreeny. Any
    ''' exception during the repaint is swallowed so that Buisy and onPaintCallInProgress are always
    ''' reset.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If StartupPhase < 2 Then
            Exit Sub
        End If
        If Buisy = True Then Exit Sub
        If OnlyTimerCall() Then
            Exit Sub
        End If
        Buisy = True
        onPaintCallInProgress = True
        Try
            If Screeny IsNot Nothing Then



                If e.ClipRectangle.Width > 0 And e.ClipRectangle.Height > 0 Then
                    If doubleSize = True Then
                        ' The clip rectangle is in form pixels and is scaled into game pixels.
                        ' With a factor of 2, (10,10,100,50) becomes (20,20,200,100).
                        PaintScreeny(New Rectangle(e.ClipRectangle.X * doubleModX, e.ClipRectangle.Y * doubleModY, e.ClipRectangle.Width * doubleModX, e.ClipRectangle.Height * doubleModY))

                    Else

                        PaintScreeny(e.ClipRectangle)
                    End If
                End If
            End If
        Catch
        End Try
        onPaintCallInProgress = False


        Buisy = False
    End Sub
    ''' <summary>
    ''' ANSI entry point. DEVMODE1 must match the ANSI DEVMODE layout, and dmSize must be set before
    ''' the call.
    ''' </summary>
    Public Declare Function ChangeDisplaySettings Lib "user32" _
        Alias "ChangeDisplaySettingsA" (ByRef lpDevMode As DEVMODE1, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' The device name is passed as an Integer, so Nothing goes in as 0 (a null pointer), which
    ''' selects the display the calling thread runs on. Mode number -1 reads the current settings,
    ''' and 0 or more enumerates the supported modes.
    ''' </summary>
    Public Declare Function EnumDisplaySettings Lib "user32" _
        Alias "EnumDisplaySettingsA" (ByVal lpszDeviceName As Integer, ByVal iModeNum As Integer, ByRef lpDevMode As DEVMODE1) As Boolean

    ''' <summary>
    ''' Left and right presses are passed to Screeny.HandleMouseClick with button state 1 or 2;
    ''' other buttons are ignored.
    ''' </summary>
    Private Sub Form1_Mousedown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If StartupPhase < 2 Then
            Exit Sub
        End If

        If e.Button <> Windows.Forms.MouseButtons.Left And e.Button <> Windows.Forms.MouseButtons.Right Then Exit Sub
        If Buisy = True Then Exit Sub
        If OnlyTimerCall() Then
            Exit Sub

        End If
        Buisy = True

        ' A click restarts background music that was muted when the form lost focus, but not while
        ' the editor is open.
        If SoundMod.NOSOUND = True Then
            If IsNothing(Game) = False Then
                If IsNothing(Game.EditObj) = False Then
                    If Game.EditObj.InEditor = False Then
                        SoundMod.NOSOUND = False

                        SoundMod.RestartLastBackground(Game.EditObj)
                    End If

                End If
            End If
        End If
        Dim WhichButtonState As Integer
        If e.Button = Windows.Forms.MouseButtons.Left Then
            WhichButtonState = 1

            MouseTime = Now
            MouseClicked = True
            DrawMod.MouseClicked = True
            RightMousePressed = False
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            WhichButtonState = 2

            MouseClicked = False
            DrawMod.MouseClicked = False
            RightMousePressed = True
        End If
        Dim tempX As Integer
        Dim tempY As Integer
        ' In windows.txt windowed mode, client coordinates are used as they are. Otherwise the
        ' monitor's origin is subtracted, and that is 0 on the primary screen.
        If windowsTxtFormPlease = True Then
            tempX = e.X
            tempY = e.Y
        Else
            tempX = e.X - Screen.FromControl(Me).Bounds.X
            tempY = e.Y - Screen.FromControl(Me).Bounds.Y
        End If
        ' Form pixels become game pixels. The result is truncated to Integer, so at a factor of
        ' 1.5 form x 101 gives 151.5, which rounds to 152.
        If doubleSize = True Then
            tempX = tempX * doubleModX
            tempY = tempY * doubleModY
        End If

        LastMouseX = tempX
        LastMouseY = tempY
        Dim RetClass As ScreenReturnClass


        RetClass = Screeny.HandleMouseClick(tempX, tempY, WhichButtonState)
        If RetClass.NewScreen > 0 Then
            ' On a popup, the current screen stays alive in StoredScreeny. If a screen is already
            ' stored, it is kept, so the base screen survives nested popups. Without a popup the
            ' current screen is disposed before its replacement is built.
            If RetClass.OpenPopUp = True Then
                If IsNothing(StoredScreeny) Then
                    StoredScreeny = Screeny
                End If
            Else
                Screeny.Dispose()

                Screeny = Nothing
            End If

            ' Screen code 1 leads to the intro screen, so for mods with a non-zero intro type it
            ' is redirected to code 12 (FirstScreenClass2).
            If RetClass.NewScreen = 1 And Not (DrawMod.TGame.ModIntroType = 0) Then
                RetClass.NewScreen = 12
            End If
            ' Maps each screen code to a new screen class. The same table is repeated in MouseUp,
            ' KeyDown, KeyUp and Timer1_Tick, so a new code must be added to all five. A code with
            ' no branch leaves Screeny as Nothing, or as the popup's base screen when OpenPopUp
            ' was set.
            If RetClass.NewScreen = 24 Then
                Screeny = New ManagementScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 12 Then
                Screeny = New FirstScreenClass2(Game, Me, True)
            End If
            If RetClass.NewScreen = 13 Then
                Screeny = New GameLoopScreenClass2(Game, Me, True)
            End If
            If RetClass.NewScreen = 14 Then
                Screeny = New MessagePopUpScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 16 Then
                Screeny = New HistoryScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 15 Then
                Screeny = New SFScreenClass2(Game, Me, True)
            End If
            If RetClass.NewScreen = 11 Then
                Screeny = New PlayScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 22 Then
                Screeny = New DynamicCinematicsScreenClass(Game, Me)
            End If

            If RetClass.NewScreen = 17 Then
                Screeny = New SimpleEditScreenClass(Game, Me)
            End If

            If RetClass.NewScreen = 25 Then
                Screeny = New SS_ScreenClass(Game, Me)
            End If

            If RetClass.NewScreen = 18 Then
                Screeny = New SimpleTroopTypeScreenClass(Game, Me)
            End If

            If RetClass.NewScreen = 19 Then
                Screeny = New SimpleHisScreenClass(Game, Me)
            End If

            If RetClass.NewScreen = 20 Then
                Screeny = New SimpleOfficerScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 21 Then
                Screeny = New SimpleMapScreenClass(Game, Me)
            End If

            If RetClass.NewScreen = 23 Then
                Screeny = New RandomScreenClass2(Game, Me)
            End If

            If RetClass.NewScreen = 3 Then
                Screeny = New PlayScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 2 Then
                Screeny = New MainEditScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 1 Then
                Screeny = New FirstScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 4 Then
                Screeny = New GameLoopScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 5 Then
                Screeny = New CombatScreenClass(Game)
            End If
            If RetClass.NewScreen = 6 Then
                Screeny = New HistoryScreenClass(Game)
            End If
            If RetClass.NewScreen = 7 Then
                Screeny = New EventScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 8 Then
                Screeny = New SFScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 9 Then
                Screeny = New StatsScreenClass(Game)
            End If
            If RetClass.NewScreen = 10 Then
                Screeny = New MessagePopUpScreenClass(Game, Me)
            End If

            ' The new screen is painted in full, and the flag is cleared so that the repaint below
            ' does not happen a second time.
            PaintScreeny()
            RetClass.flag = False
        ElseIf RetClass.ClosePopUp = True Then

            ' Closing a popup disposes it and resumes the stored screen. Map popup mode and the
            ' temporary coordinate list are reset before the callback runs.
            Screeny.Dispose()


            Screeny = Nothing
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.MapPopupMode = False
            Game.EditObj.TempCoordList = New CoordList


            ' MyDelegate is the callback the popup's opener stored on EditObj. It must be set
            ' whenever a popup can close, because it is invoked without a Nothing check.
            Game.EditObj.MyDelegate.Invoke()
            ' Unlike the popup-close paths in the other handlers, this one also invokes
            ' MyDelegateMap for products 7 and later when it is set.
            If Game.Data.Product >= 7 Then
                If IsNothing(Game.EditObj.MyDelegateMap) = False Then
                    Game.EditObj.MyDelegateMap.Invoke()
                End If


            End If
            Screeny.FlagAllIncludingRefresh()
            PaintScreeny()

            ' Buisy is cleared first so the immediate timer tick is not rejected. The tick lets
            ' the resumed screen process timer work without waiting for the next interval.
            Buisy = False
            Timer1_Tick(sender, e)
            Exit Sub

        End If

        If RetClass.flag = True Then
            PaintScreeny()
        End If

        ' Buisy is still True while DoEvents runs, so clicks and moves that arrive here are
        ' dropped. A mouse-up goes to HandleBLOCKEDMouseUp instead. Once a click closed the form,
        ' DoEvents would take the quit message that closing it posted, and the loop would go on.
        If Not IsDisposed Then System.Windows.Forms.Application.DoEvents()
        Buisy = False
    End Sub

    ''' <summary>
    ''' A release while a click is still being handled is not dropped: it is passed to
    ''' HandleBLOCKEDMouseUp, with exceptions swallowed, so the screen can still see a release that
    ''' arrived during the click. Otherwise the release goes through HandleMouseUp with the same
    ''' screen-switch logic as a press.
    ''' </summary>
    Private Sub Form1_Mouseup(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp

        If e.Button <> Windows.Forms.MouseButtons.Left And e.Button <> Windows.Forms.MouseButtons.Right Then Exit Sub
        If StartupPhase < 2 Then
            Exit Sub
        End If

        Dim WhichButtonState As Integer = 0

        If Buisy = True Then
            Dim tempX As Integer
            Dim tempY As Integer
            If windowsTxtFormPlease = True Then
                tempX = e.X
                tempY = e.Y
            Else
                tempX = e.X - Screen.FromControl(Me).Bounds.X
                tempY = e.Y - Screen.FromControl(Me).Bounds.Y
            End If
            If doubleSize = True Then
                tempX = tempX * doubleModX
                tempY = tempY * doubleModY
            End If


            If IsNothing(Screeny) = False Then



                Try
                    Screeny.HandleBLOCKEDMouseUp(tempX, tempY, e.Button)
                Catch
                    e = e
                End Try
            Else
                Exit Sub
            End If

            Exit Sub

        Else
            ' The release clears the left-click flags for either button. RightMousePressed is
            ' cleared only by a right release.
            Buisy = True
            MouseClicked = False
            DrawMod.MouseClicked = False

            If e.Button = Windows.Forms.MouseButtons.Right Then
                RightMousePressed = False
            End If

            Dim tempX As Integer
            Dim tempY As Integer
            If windowsTxtFormPlease = True Then
                tempX = e.X
                tempY = e.Y
            Else
                tempX = e.X - Screen.FromControl(Me).Bounds.X
                tempY = e.Y - Screen.FromControl(Me).Bounds.Y
            End If
            If doubleSize = True Then
                tempX = tempX * doubleModX
                tempY = tempY * doubleModY
            End If
            LastMouseX = tempX
            LastMouseY = tempY
            Dim RetClass As ScreenReturnClass
            ' Screeny receives the raw MouseButtons value here, unlike HandleMouseClick, which
            ' gets 1 or 2.
            RetClass = Screeny.HandleMouseUp(tempX, tempY, e.Button)

            If RetClass.NewScreen > 0 Then
                If RetClass.OpenPopUp = True Then
                    If IsNothing(StoredScreeny) Then
                        StoredScreeny = Screeny
                    End If
                Else
                    Screeny.Dispose()
                    Screeny = Nothing
                End If
                If RetClass.NewScreen = 1 And Not (DrawMod.TGame.ModIntroType = 0) Then
                    RetClass.NewScreen = 12
                End If
                If RetClass.NewScreen = 24 Then
                    Screeny = New ManagementScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 12 Then
                    Screeny = New FirstScreenClass2(Game, Me, True)
                End If
                If RetClass.NewScreen = 13 Then
                    Screeny = New GameLoopScreenClass2(Game, Me, True)
                End If
                If RetClass.NewScreen = 14 Then
                    Screeny = New MessagePopUpScreenClass2(Game, Me)
                End If
                If RetClass.NewScreen = 16 Then
                    Screeny = New HistoryScreenClass2(Game, Me)
                End If
                If RetClass.NewScreen = 15 Then
                    Screeny = New SFScreenClass2(Game, Me, True)
                End If
                If RetClass.NewScreen = 11 Then
                    Screeny = New PlayScreenClass2(Game, Me)
                End If
                If RetClass.NewScreen = 17 Then
                    Screeny = New SimpleEditScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 25 Then
                    Screeny = New SS_ScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 18 Then
                    Screeny = New SimpleTroopTypeScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 19 Then
                    Screeny = New SimpleHisScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 20 Then
                    Screeny = New SimpleOfficerScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 21 Then
                    Screeny = New SimpleMapScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 22 Then
                    Screeny = New DynamicCinematicsScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 23 Then
                    Screeny = New RandomScreenClass2(Game, Me)
                End If

                If RetClass.NewScreen = 3 Then
                    Screeny = New PlayScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 2 Then
                    Screeny = New MainEditScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 1 Then
                    Screeny = New FirstScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 4 Then
                    Screeny = New GameLoopScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 5 Then
                    Screeny = New CombatScreenClass(Game)
                End If
                If RetClass.NewScreen = 6 Then
                    Screeny = New HistoryScreenClass(Game)
                End If
                If RetClass.NewScreen = 7 Then
                    Screeny = New EventScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 8 Then
                    Screeny = New SFScreenClass(Game, Me)
                End If
                If RetClass.NewScreen = 9 Then
                    Screeny = New StatsScreenClass(Game)
                End If
                If RetClass.NewScreen = 10 Then
                    Screeny = New MessagePopUpScreenClass(Game, Me)
                End If
                PaintScreeny()
                RetClass.flag = False
            ElseIf RetClass.ClosePopUp = True Then


                Screeny.Dispose()


                Screeny = Nothing

                Screeny = StoredScreeny
                StoredScreeny = Nothing
                Game.EditObj.MapPopupMode = False
                Game.EditObj.TempCoordList = New CoordList


                Game.EditObj.MyDelegate.Invoke()
                Screeny.FlagAllIncludingRefresh()
                PaintScreeny()

                Buisy = False

                ' Runs a tick right away, as in MouseDown, after releasing Buisy.
                Timer1_Tick(sender, e)
                Exit Sub

            End If

            If RetClass.flag = True Then
                PaintScreeny()
            End If

            Buisy = False
        End If

    End Sub

    ''' <summary>
    ''' Leaving the form clears only DrawMod.MouseClicked. The form's own MouseClicked stays set
    ''' until a mouse-up.
    ''' </summary>
    Private Sub Form1_mouseleave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        If StartupPhase < 2 Then
            Exit Sub
        End If
        DrawMod.MouseClicked = False
    End Sub

    ''' <summary>
    ''' Tooltip bookkeeping runs on every move, even while another handler is busy. The move itself
    ''' reaches Screeny.HandleMouseMove only when Buisy is clear, and the cursor clip for
    ''' mouseScreenLock is updated after that.
    ''' </summary>
    Private Sub Form1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ' Any movement restarts the tooltip delay that Timer1_Tick counts.
        CheckMouseMove = 0

        Dim tempX As Integer
        Dim tempY As Integer
        If windowsTxtFormPlease = True Then
            tempX = e.X
            tempY = e.Y
        Else
            tempX = e.X - Screen.FromControl(Me).Bounds.X
            tempY = e.Y - Screen.FromControl(Me).Bounds.Y
        End If
        If doubleSize = True Then
            tempX = tempX * doubleModX
            tempY = tempY * doubleModY
        End If

        If StartupPhase < 2 Then
            Exit Sub
        End If

        If IsNothing(LastTipText) Then
            LastTipText = ""
        End If
        If IsNothing(Game.EditObj.TipText) Then
            Game.EditObj.TipText = ""
        End If
        ' If the tip text changed while a tooltip was visible, the tooltip is hidden and the new
        ' text's position is recorded. Otherwise it is hidden once the previous cursor position is
        ' 20 or more pixels from where the tip was recorded; for example, a tip at (100,100) with
        ' the cursor at (125,100) is hidden. The check is skipped while the recorded position is
        ' (0,0).
        If LastTipText <> Game.EditObj.TipText And Game.EditObj.MouseOverVisible = True Then
            CheckMouseMove = 0
            Game.EditObj.MouseOverVisible = False
            LastTipText = Game.EditObj.TipText
            LastTipTextX = tempX
            LastTipTextY = tempY
        ElseIf (Math.Abs(LastTipTextX - LastMouseX) < 20 And Math.Abs(LastTipTextY - LastMouseY) < 20) = False And (LastTipTextX > 0 Or LastTipTextY > 0) Then
            Game.EditObj.MouseOverVisible = False
            CheckMouseMove = 0


            LastTipTextX = tempX
            LastTipTextY = tempY
        End If

        If Buisy = True Then Exit Sub
        If OnlyTimerCall() Then
            Exit Sub

        End If
        Buisy = True
        ' MouseOverX/Y are reset to -1 so that only HandleMouseMove's own update marks a hovered
        ' position.
        Game.EditObj.MouseOverX = -1
        Game.EditObj.MouseOverY = -1
        LastMouseX = tempX
        LastMouseY = tempY
        Dim RetClass As ScreenReturnClass


        RetClass = Screeny.HandleMouseMove(tempX, tempY)

        If RetClass.flag = True Then

            PaintScreeny()
        End If

        Buisy = False



        ' While mouseScreenLock is on, the cursor is confined to the form's bounds when the form
        ' has focus. The clip is cleared on focus loss unless it already equals the primary
        ' screen's bounds. The Clip property is assigned only when it differs, to avoid repeated
        ' calls on every move.
        If Game.EditObj.mouseScreenLock Then
            currentlyInMouseLock = True
            If hasFocus = True And Not (System.Windows.Forms.Cursor.Clip.X = Me.Bounds.X And System.Windows.Forms.Cursor.Clip.Y = Me.Bounds.Y And Me.Bounds.Width = System.Windows.Forms.Cursor.Clip.Width And Me.Bounds.Height = System.Windows.Forms.Cursor.Clip.Height) Then
                System.Windows.Forms.Cursor.Clip = Me.Bounds
            ElseIf IsNothing(System.Windows.Forms.Cursor.Clip) = False Then
                If hasFocus <> True And Not (System.Windows.Forms.Cursor.Clip.X = Screen.PrimaryScreen.Bounds.X And System.Windows.Forms.Cursor.Clip.Y = Screen.PrimaryScreen.Bounds.Y And Screen.PrimaryScreen.Bounds.Width = System.Windows.Forms.Cursor.Clip.Width And Screen.PrimaryScreen.Bounds.Height = System.Windows.Forms.Cursor.Clip.Height) Then
                    System.Windows.Forms.Cursor.Clip = System.Drawing.Rectangle.Empty
                End If
            End If
        Else
            ' When the lock is switched off, the clip is released once. currentlyInMouseLock
            ' starts True, so the first move after startup also clears any existing clip.
            If currentlyInMouseLock = True Then
                currentlyInMouseLock = False
                If IsNothing(System.Windows.Forms.Cursor.Clip) = False Then
                    System.Windows.Forms.Cursor.Clip = System.Drawing.Rectangle.Empty

                End If
            End If


        End If
    End Sub

    ''' <summary>
    ''' Builds typed text in EditObj.TextInputString without calling Screeny, and without the Buisy
    ''' guard. Accepted characters are digits, ASCII letters, codes 128 to 165, backspace, space,
    ''' and @ _ . - !. Every other character is dropped.
    ''' </summary>
    Private Sub Form1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' Marking every key press handled stops Windows from beeping or passing the character to
        ' child controls.
        e.Handled = True
        If StartupPhase < 2 Then

            Exit Sub
        End If
        Dim Found As Boolean = False


        If e.KeyChar >= CChar("0") And e.KeyChar <= CChar("9") Then
            Found = True
        End If

        If e.KeyChar >= CChar("A") And e.KeyChar <= CChar("Z") Then
            Found = True
        End If

        If e.KeyChar >= CChar("a") And e.KeyChar <= CChar("z") Then
            Found = True
        End If

        If e.KeyChar >= ChrW(128) And e.KeyChar <= ChrW(165) Then
            Found = True

        End If
        ' Backspace is appended as character 8 like any other accepted key; it is not applied
        ' here.
        If e.KeyChar = CChar("" & Chr(8)) Or e.KeyChar = CChar(" ") Then
            Found = True
        End If
        If e.KeyChar = CChar("@") Or e.KeyChar = CChar("_") Then
            Found = True
        End If
        If e.KeyChar = CChar(".") Or e.KeyChar = CChar(".") Then
            Found = True
        End If
        If e.KeyChar = CChar("-") Or e.KeyChar = CChar("!") Then
            Found = True
        End If
        If Found = True Then
            Game.EditObj.TextInputString = Game.EditObj.TextInputString & e.KeyChar
        End If

    End Sub

    ''' <summary>
    ''' Passes the key code to Screeny.HandleKeyPress. Screen switches and popup handling follow the
    ''' same rules as MouseDown.
    ''' </summary>
    Private Sub Form1_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        If StartupPhase < 2 Then
            Exit Sub
        End If

        If Buisy = True Then Exit Sub
        If OnlyTimerCall() Then
            Exit Sub

        End If
        Buisy = True
        TempKeyTest = TempKeyTest + 1
        If TempKeyTest = 2 Then
            TempKeyTest = TempKeyTest
        End If

        Dim RetClass As ScreenReturnClass

        ' KeyValue is the virtual-key code, not the typed character, so Shift+A and A both arrive
        ' as 65.
        RetClass = Screeny.HandleKeyPress((Val(e.KeyValue)))
        If RetClass.NewScreen > 0 Then
            If RetClass.OpenPopUp = True Then
                If IsNothing(StoredScreeny) Then
                    StoredScreeny = Screeny
                End If
            Else
                Screeny.Dispose()

                Screeny = Nothing
            End If

            If RetClass.NewScreen = 1 And Not (DrawMod.TGame.ModIntroType = 0) Then
                RetClass.NewScreen = 12
            End If
            If RetClass.NewScreen = 24 Then
                Screeny = New ManagementScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 12 Then
                Screeny = New FirstScreenClass2(Game, Me, True)
            End If
            If RetClass.NewScreen = 13 Then
                Screeny = New GameLoopScreenClass2(Game, Me, True)
            End If
            If RetClass.NewScreen = 14 Then
                Screeny = New MessagePopUpScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 16 Then
                Screeny = New HistoryScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 15 Then
                Screeny = New SFScreenClass2(Game, Me, True)
            End If
            If RetClass.NewScreen = 11 Then
                Screeny = New PlayScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 17 Then
                Screeny = New SimpleEditScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 25 Then
                Screeny = New SS_ScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 18 Then
                Screeny = New SimpleTroopTypeScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 19 Then
                Screeny = New SimpleHisScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 20 Then
                Screeny = New SimpleOfficerScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 21 Then
                Screeny = New SimpleMapScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 22 Then
                Screeny = New DynamicCinematicsScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 23 Then
                Screeny = New RandomScreenClass2(Game, Me)
            End If

            If RetClass.NewScreen = 3 Then
                Screeny = New PlayScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 2 Then
                Screeny = New MainEditScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 1 Then
                Screeny = New FirstScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 4 Then
                Screeny = New GameLoopScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 5 Then
                Screeny = New CombatScreenClass(Game)
            End If
            If RetClass.NewScreen = 6 Then
                Screeny = New HistoryScreenClass(Game)
            End If
            If RetClass.NewScreen = 7 Then
                Screeny = New EventScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 8 Then
                Screeny = New SFScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 9 Then
                Screeny = New StatsScreenClass(Game)
            End If
            If RetClass.NewScreen = 10 Then
                Screeny = New MessagePopUpScreenClass(Game, Me)
            End If

            PaintScreeny()
            RetClass.flag = False
        ElseIf RetClass.ClosePopUp = True Then

            Screeny.Dispose()


            Screeny = Nothing

            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.MapPopupMode = False
            Game.EditObj.TempCoordList = New CoordList


            Game.EditObj.MyDelegate.Invoke()
            Screeny.FlagAllIncludingRefresh()
            PaintScreeny()

            Buisy = False
            Timer1_Tick(sender, e)
            Exit Sub

        End If

        If RetClass.flag = True Then
            PaintScreeny()
        End If

        Buisy = False
    End Sub

    ''' <summary>
    ''' Passes key releases to Screeny.HandleKeyup, with the same screen-switch and popup rules as
    ''' KeyDown.
    ''' </summary>
    Private Sub Form1_Keyup(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        If StartupPhase < 2 Then
            Exit Sub
        End If

        If Buisy = True Then Exit Sub
        If OnlyTimerCall() Then

            Exit Sub
        End If

        Buisy = True
        Dim RetClass As ScreenReturnClass

        RetClass = Screeny.HandleKeyup((Val(e.KeyValue)))
        If RetClass.NewScreen > 0 Then
            If RetClass.OpenPopUp = True Then
                If IsNothing(StoredScreeny) Then
                    StoredScreeny = Screeny
                End If
            Else
                Screeny.Dispose()

                Screeny = Nothing
            End If

            If RetClass.NewScreen = 1 And Not (DrawMod.TGame.ModIntroType = 0) Then
                RetClass.NewScreen = 12
            End If

            If RetClass.NewScreen = 24 Then
                Screeny = New ManagementScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 12 Then
                Screeny = New FirstScreenClass2(Game, Me, True)
            End If
            If RetClass.NewScreen = 13 Then
                Screeny = New GameLoopScreenClass2(Game, Me, True)
            End If
            If RetClass.NewScreen = 14 Then
                Screeny = New MessagePopUpScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 16 Then
                Screeny = New HistoryScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 15 Then
                Screeny = New SFScreenClass2(Game, Me, True)
            End If
            If RetClass.NewScreen = 11 Then
                Screeny = New PlayScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 17 Then
                Screeny = New SimpleEditScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 25 Then
                Screeny = New SS_ScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 18 Then
                Screeny = New SimpleTroopTypeScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 19 Then
                Screeny = New SimpleHisScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 20 Then
                Screeny = New SimpleOfficerScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 21 Then
                Screeny = New SimpleMapScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 22 Then
                Screeny = New DynamicCinematicsScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 23 Then
                Screeny = New RandomScreenClass2(Game, Me)
            End If


            If RetClass.NewScreen = 3 Then
                Screeny = New PlayScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 2 Then
                Screeny = New MainEditScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 1 Then
                Screeny = New FirstScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 4 Then
                Screeny = New GameLoopScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 5 Then
                Screeny = New CombatScreenClass(Game)
            End If
            If RetClass.NewScreen = 6 Then
                Screeny = New HistoryScreenClass(Game)
            End If
            If RetClass.NewScreen = 7 Then
                Screeny = New EventScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 8 Then
                Screeny = New SFScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 9 Then
                Screeny = New StatsScreenClass(Game)
            End If
            If RetClass.NewScreen = 10 Then
                Screeny = New MessagePopUpScreenClass(Game, Me)
            End If

            PaintScreeny()
            RetClass.flag = False
        ElseIf RetClass.ClosePopUp = True Then

            Screeny.Dispose()


            Screeny = Nothing

            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.MapPopupMode = False
            Game.EditObj.TempCoordList = New CoordList


            Game.EditObj.MyDelegate.Invoke()
            Screeny.FlagAllIncludingRefresh()
            PaintScreeny()

            Buisy = False
            Timer1_Tick(sender, e)
            Exit Sub

        End If

        If RetClass.flag = True Then
            PaintScreeny()
        End If

        Buisy = False
    End Sub



    ''' <summary>
    ''' Lets other code ask the current screen to rebuild its content and repaint. It does nothing
    ''' before startup finishes or while another handler holds Buisy.
    ''' </summary>
    Public Sub DoRefresh()

        If StartupPhase < 2 Then
            Exit Sub
        End If

        If Buisy = True Then Exit Sub
        If OnlyTimerCall() Then
            Exit Sub

        End If
        Buisy = True

        Screeny.DoRefresh()
        PaintScreeny()
        Buisy = False

    End Sub

    Public Function OnlyTimerCall()

        Return (False)


    End Function

    ''' <summary>
    ''' Builds a signed notch count in EditObj.MouseWheel for screens to read. Each event counts as
    ''' one notch whatever its Delta, and changing direction starts again from 0: a count of 3
    ''' followed by a downward turn becomes -1. Wheel events while Buisy is set are lost.
    ''' </summary>
    Private Sub Form1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseWheel

        If StartupPhase < 2 Then
            Exit Sub
        End If

        If Buisy = True Then Exit Sub
        If e.Delta > 0 Then
            If Game.EditObj.MouseWheel < 0 Then Game.EditObj.MouseWheel = 0


            Game.EditObj.MouseWheel = Game.EditObj.MouseWheel + 1
        ElseIf e.Delta < 0 Then
            If Game.EditObj.MouseWheel > 0 Then Game.EditObj.MouseWheel = 0
            Game.EditObj.MouseWheel = Game.EditObj.MouseWheel - 1
        End If


    End Sub

    ''' <summary>
    ''' The game's heartbeat. Before startup it keeps the form sized and runs Startup once. After
    ''' startup it counts down the wheel delay, drives the tooltip delay and the pulsing alpha,
    ''' detects edge scrolling, and runs the screen's timer work, then applies any screen switch or
    ''' repaint the screen asks for.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The interval is reset to 50 ms on every tick, so the slower and faster intervals chosen
        ' below last for one tick at a time.
        Timer1.Interval = 50
        debugPoint2 = 1
        debugPoint3 = 1
        If Not IsNothing(Game) Then
            If Not IsNothing(Game.Data) Then
                If Game.Data.Turn > -1 Then
                    If Game.Data.DontShowAIMove Then
                        ' The regime index is checked against RegimeCounter before RegimeObj is
                        ' read. While an AI regime moves and its moves are hidden, ticks slow to 1
                        ' second.
                        If Game.Data.RegimeCounter >= Game.Data.Turn Then
                            If Game.Data.RegimeObj(Game.Data.Turn).AI Then
                                Timer1.Interval = 1000
                            End If
                        End If

                    End If
                End If
            End If
        End If
        ' Until startup completes, the form is kept over the whole primary screen, maximized in
        ' fullscreen mode.
        If StartupPhase < 2 Then

            If FullScreen = True Then
                Me.WindowState = FormWindowState.Maximized
            End If
            Me.Bounds = Screen.PrimaryScreen.Bounds
        End If
        debugPoint2 = 2
        debugPoint3 = 2
        ' Phase 1 is set before Startup runs. The mod selection box runs its own message loop, so
        ' ticks keep arriving during it, and phase 1 makes them return instead of calling Startup
        ' again.
        If StartupPhase = 0 Then

            StartupPhase = 1
            Startup()
            Exit Sub
        End If

        If StartupPhase < 2 Then

            Exit Sub
        End If
        CollectCount = CollectCount + 1

        ' The wheel delay counts down once per tick and stops at 0, even on ticks skipped because
        ' Buisy is set.
        Game.EditObj.MouseWheelWait = Game.EditObj.MouseWheelWait - 1
        If Game.EditObj.MouseWheelWait < 0 Then Game.EditObj.MouseWheelWait = 0
        debugPoint2 = 3
        debugPoint3 = 3
        If Buisy = True Then Exit Sub
        Buisy = True

        lastTimerTime = Now
        debugPoint2 = 4
        debugPoint3 = 4
        dssTimer(Game.EditObj)
        ' The tooltip appears once about 7 ticks pass without mouse movement, which is roughly 350
        ' ms at the 50 ms interval.
        If Game.EditObj.MouseOverVisible = False And Game.EditObj.ShowMouseOver = True Then
            CheckMouseMove = CheckMouseMove + 1
            If CheckMouseMove > 6 Then
                Game.EditObj.MouseOverVisible = True
            End If
        End If

        debugPoint2 = 5
        debugPoint3 = 5
        Dim LastTipTextTempString As String = Game.EditObj.TipText

        ' The tip text from before HandleTooltip is kept, so a change made during this tick can
        ' trigger the tooltip repaint further down.
        Screeny.HandleTooltip(LastMouseX, LastMouseY, False)
        If Not IsNothing(Game.EditObj.TipText) Then
            If Game.EditObj.TipText <> LastTipText Then
                LastTipText = Game.EditObj.TipText
                LastTipTextX = LastMouseX
                LastTipTextY = LastMouseY
            End If
        End If


        ' CounterAlpha pulses between 127 and 255 in steps of 32. Rising it goes 159, 191, 223,
        ' 255, then clamps at 255 and turns; falling it goes 223, 191, 159, 127 and turns again.
        ' One cycle is 9 ticks, about 450 ms.
        If Game.EditObj.CounterAlpha2 < 1 Then

            If Game.EditObj.CounterAlpha < 128 Then
                Game.EditObj.CounterAlpha = 127
            End If
            Game.EditObj.CounterAlpha = Game.EditObj.CounterAlpha + 32
            If Game.EditObj.CounterAlpha > 255 Then
                Game.EditObj.CounterAlpha = 255
                Game.EditObj.CounterAlpha2 = 1
            End If
        Else
            Game.EditObj.CounterAlpha = Game.EditObj.CounterAlpha - 32
            If Game.EditObj.CounterAlpha < 128 Then
                Game.EditObj.CounterAlpha = 127
                Game.EditObj.CounterAlpha2 = 0
            End If
        End If

        Dim tempX As Integer
        Dim tempY As Integer
        ' Cursor position relative to the form's top-left corner. The edge-scroll checks below
        ' compare it with the game size.
        If FullScreen = True Then
            tempX = Cursor.Position.X - Me.Bounds.X
            tempY = Cursor.Position.Y - Me.Bounds.Y
        Else
            'this located both at topleft corner
            tempX = Cursor.Position.X - Me.Bounds.X
            tempY = Cursor.Position.Y - Me.Bounds.Y

        End If
        debugPoint2 = 6
        debugPoint3 = 6

        ' Edge scrolling works only in fullscreen, with focus, when not disabled in preferences.
        ' With double size, the edge band is as many game pixels wide as the integer scale factor,
        ' so one form pixel still reaches it.
        If FullScreen = True And hasFocus = True And Game.EditObj.prefsEdgeScrollDisable = False Then

            Dim tempedgeBigger As Integer = 1
            If doubleSize = True Then
                tempX = tempX * doubleModX
                tempY = tempY * doubleModY
                If doubleModX >= 2 Then
                    tempedgeBigger = doubleModX
                End If
            End If

            If FullScreen = True Then

                Game.EditObj.ScrollDir = 0
                ' The bottom 310 game pixels (90 when GuiDown is set) are excluded from left and
                ' right scrolling, leaving that band for the interface.
                Dim tempHeight As Integer = 310
                If Game.EditObj.GuiDown = True Then
                    tempHeight = 90
                End If
                ' Later checks override earlier ones: 1 means top, 2 right, 3 bottom and 4 left.
                ' At 1920 x 1080 with the interface up, the right edge scrolls only when x is 1919
                ' or more and y is below 770, and a top-left corner above that band gives 4.
                If tempX >= Game.ScreenWidth - tempedgeBigger And tempY < Game.ScreenHeight - tempHeight Then
                    Game.EditObj.ScrollDir = 2
                End If
                If tempY >= Game.ScreenHeight - tempedgeBigger Then
                    Game.EditObj.ScrollDir = 3
                End If
                If tempY <= 1 Then
                    Game.EditObj.ScrollDir = 1
                End If

                If tempX <= 1 And tempY < Game.ScreenHeight - tempHeight Then
                    Game.EditObj.ScrollDir = 4
                End If
            Else
                Game.EditObj.ScrollDir = 0
                If tempX >= Game.ScreenWidth - tempedgeBigger Then
                    Game.EditObj.ScrollDir = 2
                End If
                If tempY >= Game.ScreenHeight - tempedgeBigger Then
                    Game.EditObj.ScrollDir = 3
                End If
                If tempY <= 1 Then
                    Game.EditObj.ScrollDir = 1
                End If
                If tempX <= 1 Then
                    Game.EditObj.ScrollDir = 4
                End If
            End If
        Else
            Game.EditObj.ScrollDir = 0


        End If

        Dim RetClass As ScreenReturnClass


        ' HandleTimerWheel runs first. The screen's general timer work runs only when it reports
        ' nothing to redraw.
        RetClass = Screeny.HandleTimerWheel(LastMouseX, LastMouseY)
        debugPoint2 = 7
        debugPoint3 = 7
        If RetClass.flag = False Then
            If Game.EditObj.ScrollDir > 0 Then

                ' While scrolling, the next tick comes after 1 ms, or 15 ms for products 6 and
                ' later, so the map moves smoothly. The next tick's first line restores 50 ms.
                Timer1.Interval = 1
                If Game.Data.Product >= 6 Then
                    Timer1.Interval = 15
                End If

            End If

            lastTimerTime_DebugPoint1 = Now
            debugPoint2 = 8
            debugPoint3 = 8
            RetClass = Screeny.HandleTimer()
            debugPoint2 = 9
            debugPoint3 = 9
        End If

        ' A tip text that changed this tick triggers a repaint when no screen change is pending.
        ' Empire-style screens repaint only the tooltip layer; other screens are fully flagged and
        ' redrawn.
        If RetClass.NewScreen <= 0 And RetClass.ClosePopUp = False Then
            'and no screen change
            If LastTipTextTempString <> Game.EditObj.TipText Then

                LastTipX = LastMouseX
                LastTipY = LastMouseY
                If Game.EmpireStyle Then
                    tempOnlyToolTip = True
                    PaintScreeny()
                    tempOnlyToolTip = False
                Else

                    Screeny.FlagAll()
                    RetClass.flag = True
                End If
            End If
        End If

        If RetClass.NewScreen > 0 Then
            If RetClass.OpenPopUp = True Then
                ' Unlike the input handlers, a popup opened from the timer always replaces
                ' StoredScreeny, even if one is already stored.
                StoredScreeny = Screeny
            Else
                Screeny.Dispose()
                Screeny = Nothing
            End If
            If RetClass.NewScreen = 1 And Not (DrawMod.TGame.ModIntroType = 0) Then
                RetClass.NewScreen = 12
            End If

            If RetClass.NewScreen = 24 Then

                Screeny = New ManagementScreenClass(Game, Me)
            End If

            If RetClass.NewScreen = 12 Then
                Screeny = New FirstScreenClass2(Game, Me, True)
            End If
            If RetClass.NewScreen = 13 Then
                Screeny = New GameLoopScreenClass2(Game, Me, True)
            End If
            If RetClass.NewScreen = 14 Then
                Screeny = New MessagePopUpScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 16 Then
                Screeny = New HistoryScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 15 Then
                Screeny = New SFScreenClass2(Game, Me, True)
            End If
            If RetClass.NewScreen = 11 Then
                Screeny = New PlayScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 17 Then
                Screeny = New SimpleEditScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 25 Then
                Screeny = New SS_ScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 18 Then
                Screeny = New SimpleTroopTypeScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 19 Then
                Screeny = New SimpleHisScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 20 Then
                Screeny = New SimpleOfficerScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 21 Then
                Screeny = New SimpleMapScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 22 Then

                Screeny = New DynamicCinematicsScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 23 Then

                Screeny = New RandomScreenClass2(Game, Me)
            End If
            If RetClass.NewScreen = 3 Then
                Screeny = New PlayScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 2 Then
                Screeny = New MainEditScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 1 Then
                Screeny = New FirstScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 4 Then
                Screeny = New GameLoopScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 5 Then
                Screeny = New CombatScreenClass(Game)
            End If
            If RetClass.NewScreen = 6 Then
                Screeny = New HistoryScreenClass(Game)
            End If
            If RetClass.NewScreen = 7 Then
                Screeny = New EventScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 8 Then
                Screeny = New SFScreenClass(Game, Me)
            End If
            If RetClass.NewScreen = 9 Then
                Screeny = New StatsScreenClass(Game)
            End If
            If RetClass.NewScreen = 10 Then
                Screeny = New MessagePopUpScreenClass(Game, Me)
            End If

            PaintScreeny()
            RetClass.flag = False
        ElseIf RetClass.ClosePopUp = True Then

            Screeny.Dispose()


            Screeny = Nothing

            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.MapPopupMode = False
            Game.EditObj.TempCoordList = New CoordList


            Game.EditObj.MyDelegate.Invoke()
            Screeny.FlagAllIncludingRefresh()
            PaintScreeny()

            Buisy = False
            Timer1_Tick(sender, e)
            Exit Sub

        End If

        If RetClass.flag = True Then
            PaintScreeny()
        End If

        Buisy = False
    End Sub

    ''' <summary>
    ''' Repaints the whole frame. The rectangle is in game pixels: form size times the scale factors
    ''' with double size, the windows.txt size in windowed mode, otherwise the form size. Painting
    ''' is skipped while the form lacks focus if noDrawNoFocus is set.
    ''' </summary>
    Public Sub PaintScreeny()
        If hasFocus = False And Game.noDrawNoFocus = True Then
            Exit Sub
        End If
        If doubleSize = True Then
            PaintScreeny(New Rectangle(0, 0, Me.Width * doubleModX, Me.Height * doubleModY))

        Else
            If windowsTxtFormPlease = True And FullScreen = False Then
                PaintScreeny(New Rectangle(0, 0, windowsFormWidth, windowsFormHeight))
            Else
                PaintScreeny(New Rectangle(0, 0, Me.Width, Me.Height))
            End If

        End If
    End Sub
    ''' <summary>
    ''' hasFocus is updated before the startup check so painting decisions are right from the first
    ''' frame. Regaining focus restarts muted music, except in the editor, and repaints the screen.
    ''' </summary>
    Private Sub Form1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        hasFocus = True
        If StartupPhase < 2 Then

            Exit Sub
        End If
        If SoundMod.NOSOUND = True Then
            If IsNothing(Game) = False Then
                If IsNothing(Game.EditObj) = False Then
                    If Game.EditObj.InEditor = False Then
                        SoundMod.NOSOUND = False

                        SoundMod.RestartLastBackground(Game.EditObj)
                    End If
                End If
            End If
        End If
        If Buisy = True Then Exit Sub

        Buisy = True

        PaintScreeny()
        Buisy = False
    End Sub
    ''' <summary>
    ''' Starts True so the first paints are not skipped before any focus event arrives.
    ''' </summary>
    Dim hasFocus As Boolean = True
    Dim currentlyInMouseLock As Boolean = True
    Public clickInProgress As Boolean = False
    ''' <summary>
    ''' Off-screen buffer at the form's size for the GDI double-size path. It is reused between
    ''' frames and replaced only when the form size changes.
    ''' </summary>
    Private sbmp As Bitmap
    Public DebugL As SimpleStringList = New SimpleStringList
    Public lastTimerTime As Date
    Public lastTimerTime_DebugPoint1 As Date
    Public onlyTimerRun As Boolean = False
    ''' <summary>
    ''' Timer1_Tick sets these to rising step numbers as it runs, so their values show the last step
    ''' a tick reached.
    ''' </summary>
    Public debugPoint2 As Integer
    Public debugPoint3 As Integer
    Public debugPoint4 As Integer
    ''' <summary>
    ''' Losing focus mutes background music and event sounds by setting NOSOUND. Focus or a click
    ''' restores them. While EditObj.systemPopup is set, focus loss leaves sound playing.
    ''' </summary>
    Private Sub Form1_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
        hasFocus = False
        If StartupPhase < 2 Then

            Exit Sub
        End If
        If Game.EditObj.systemPopup = True Then
            Exit Sub
        End If

        If SoundMod.NOSOUND = False Then
            SoundMod.STopEventBackground()
            SoundMod.STopEventWave()
            SoundMod.NOSOUND = True
        End If

    End Sub

    ''' <summary>
    ''' Copies the current screen's bitmap to the window. rect is in game pixels. Screens without
    ''' their own bitmap are not painted here. The fast path runs when highGfxSpeedOn is set and the
    ''' form is not a windows.txt window; otherwise it draws through a Graphics object for the
    ''' window.
    ''' </summary>
    Public Sub PaintScreeny(ByVal rect As Rectangle)
        If Screeny.HasOwnBitmap = False Then
            Exit Sub
        End If
        If hasFocus = False And Game.noDrawNoFocus = True Then
            Exit Sub
        End If
        ' Fast path. With double size the whole frame is always rendered and scaled, whatever rect
        ' says. Without it, a partial rect is copied on its own and a full frame goes through
        ' Direct2D when available.
        If DrawMod.TGame.EditObj.highGfxSpeedOn = True And (FullScreen = True Or windowsTxtFormPlease = False) Then

            If doubleSize = True Then

                If Game.useD2D = True Then
                    Dim tempW = Screeny.Paint(tempOnlyToolTip)
                    ' Direct2D scales the game frame by DoubleSizePercentage straight onto the
                    ' form.
                    Game.PridaniaD2D.StretchOperation(Me, tempW, (DrawMod.TGame.EditObj.DoubleSizePercentage))

                Else
                    Dim tempW = Screeny.Paint(tempOnlyToolTip)
                    Dim BigNew As Boolean = False
                    If IsNothing(sbmp) Then
                        BigNew = True
                    Else
                        If sbmp.Width <> Me.Width Or sbmp.Height <> Me.Height Then
                            BigNew = True
                        End If

                    End If
                    ' The buffer is recreated only when missing or when the form size changed
                    ' since the last frame.
                    If BigNew = True Then
                        sbmp = New Bitmap(Me.Width, Me.Height, Imaging.PixelFormat.Format32bppPArgb)
                    End If

                    ' At exactly 200% with even frame dimensions, pixels are doubled line by line.
                    ' A 1920 x 1080 frame fills 3840 x 2160. Other zooms, or odd sizes, use GDI
                    ' scaling.
                    If DrawMod.TGame.EditObj.DoubleSizePercentage = 200 And (tempW.Width Mod 2 = 0 And tempW.Height Mod 2 = 0) Then
                        'Stretches the graphics
                        CopyPerLine_DOUBLE(tempW, sbmp, 0, 0, tempW.Width, tempW.Height, 0, 0)

                    Else
                        Dim g = Graphics.FromImage(sbmp)

                        ' SourceCopy overwrites buffer pixels instead of blending with the
                        ' previous frame. Bilinear scaling is used, or high-quality bicubic at
                        ' 75%.
                        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                        g.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
                        g.SmoothingMode = Drawing2D.SmoothingMode.None
                        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                        g.InterpolationMode = Drawing2D.InterpolationMode.Bilinear
                        If DrawMod.TGame.EditObj.DoubleSizePercentage = 75 Then
                            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        End If
                        DrawSimplePart2(g, tempW, New Rectangle(0, 0, tempW.Width, tempW.Height), New Rectangle(0, 0, Me.Width, Me.Height))
                        g.Dispose()
                    End If


                    CopyToForm2(sbmp, Me)
                End If


            Else
                ' A region smaller than the whole form is copied on its own, so repainting a clip
                ' area does not copy the whole frame.
                If rect.X <> 0 Or rect.Y <> 0 Or rect.Width <> Me.Width Or rect.Height <> Me.Height Then
                    CopyToForm2rect(Screeny.Paint(tempOnlyToolTip), Me, rect)
                Else
                    If TGame.useD2D = True Then
                        If IsNothing(Game.PridaniaD2D) = False Then
                            Game.PridaniaD2D.StretchOperation(Me, Screeny.Paint(tempOnlyToolTip), 100)
                        Else
                            CopyToForm2(Screeny.Paint(tempOnlyToolTip), Me)
                        End If

                    Else

                        CopyToForm2(Screeny.Paint(tempOnlyToolTip), Me)


                    End If

                End If
            End If

        Else
            'NOT  DrawMod.TGame.EditObj.highGfxSpeedOn  'use the different method...

            Dim g As Graphics
            ' Slower path, used when highGfxSpeedOn is off or the form is a windows.txt window. It
            ' draws through a Graphics object for the window and disposes it at the end.
            g = Graphics.FromHwnd(Me.Handle)

            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
            g.SmoothingMode = Drawing2D.SmoothingMode.None
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
            If doubleSize = True Then
                g.InterpolationMode = Drawing2D.InterpolationMode.Bilinear
                ' The source rect is in game pixels and the destination is that rect divided by
                ' the scale factors. With a factor of 2, (0,0,3840,2160) is drawn into
                ' (0,0,1920,1080).
                DrawSimplePart2(g, Screeny.Paint(tempOnlyToolTip), rect, New Rectangle(rect.X / doubleModX, rect.Y / doubleModY, rect.Width / doubleModX, rect.Height / doubleModY))
            Else
                g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                If rect.X <> 0 Or rect.Y <> 0 Or rect.Width <> Me.Width Or rect.Height <> Me.Height Then
                    DrawSimplePart(g, Screeny.Paint(tempOnlyToolTip), rect)
                Else
                    ' This branch is reached with highGfxSpeedOn set only for windows.txt windows,
                    ' and these still get the fast full-frame copy.
                    If DrawMod.TGame.EditObj.highGfxSpeedOn = True Then


                        CopyToForm2(Screeny.Paint(tempOnlyToolTip), Me)

                    Else

                        DrawSimple(g, Screeny.Paint(tempOnlyToolTip), 0, 0)
                    End If
                End If
            End If
            g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceOver
            g.Dispose()
            g = Nothing
        End If

    End Sub

    Private Sub Form1_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

    End Sub
End Class
