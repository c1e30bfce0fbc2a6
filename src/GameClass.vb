Imports System.IO
Imports System.Drawing.Text

''' <summary>
''' The game: the scenario data, the interface state and the parts that work on them, the mod
''' settings, the fonts, colours and system sprites every screen draws with, and the screen size.
''' Form1.FinishUp makes one with New GameClass(Me); DrawMod.TGame points at it.
''' </summary>
Public Class GameClass
    Public Data As DataClass
    Public EditObj As EditClass
    Public HandyFunctionsObj As HandyFunctionsClass
    Public EventRelatedObj As EventRelatedClass
    Public ProcessingObj As ProcessingClass
    Public CustomBitmapObj As CustomBitmapClass
    Public NewAIObj As NewAIClass
    ''' <summary>
    ''' The DC2 AI; its callers make it when they first need it.
    ''' </summary>
    Public DC2AIObj As DC2AIClass
    ''' <summary>
    ''' The battle being fought; made by whoever starts one.
    ''' </summary>
    Public TempCombat As CombatClass
    Public pbem3 As Pbem3Class
    ''' <summary>
    ''' The Direct2D back end, made by Form1.FinishUp when direct2d.txt asks for it.
    ''' </summary>
    Public PridaniaD2D As PridaniaD2dClass
    Public FormRef As Form1
    ''' <summary>
    ''' The AI of scenarios with Data.UseAI = 0. That AI is not part of this program, so this stays
    ''' Nothing.
    ''' </summary>
    Public AIObj As Object
    Public aiThread As System.Threading.Thread

    ''' <summary>
    ''' The game folder, with a trailing separator; files are read as AppPath &amp; "sound/x.wav".
    ''' </summary>
    Public AppPath As String
    ''' <summary>
    ''' The folder the save dialogs start in.
    ''' </summary>
    Public AppPath_SAVEGAMES As String

    ''' <summary>
    ''' From the mod file: 0 classic first screen, 2 cinematics, other values FirstScreenClass2.
    ''' </summary>
    Public ModIntroType As Integer = 0
    ''' <summary>
    ''' From the mod file: the intro music, a file in sound/.
    ''' </summary>
    Public ModOpeningSoundtrack As String = ""
    ''' <summary>
    ''' From the mod file: the folder (relative to AppPath) scenarios are loaded from, "" for
    ''' scenarios\.
    ''' </summary>
    Public ModScenarioDir As String = ""

    Public ScreenWidth As Integer = 1280
    Public ScreenHeight As Integer = 768
    ''' <summary>
    ''' The size of the form; ScreenWidth and ScreenHeight are smaller when the picture is scaled.
    ''' </summary>
    Public RealScreenWidth As Integer = 1280
    Public RealScreenHeight As Integer = 768
    ''' <summary>
    ''' The desktop size before any display mode change.
    ''' </summary>
    Public StartupScreenWidth As Integer
    Public StartupScreenHeight As Integer
    ''' <summary>
    ''' The hex selected on the map and the hex in the map window's top left corner.
    ''' </summary>
    Public SelectX As Integer = -1
    Public SelectY As Integer = -1
    Public CornerX As Integer = 0
    Public CornerY As Integer = 0

    Public useD2D As Boolean = False
    Public useD2D_Cinematic As Boolean = False
    Public useD2D_ExtraScalingOps As Boolean = False
    Public allowNewGfx As Boolean = True
    Public allowNewGfxPortrait As Boolean = True
    Public allowNewGfxVidcom As Boolean = True
    Public AllowHeightMap As Boolean = True
    ''' <summary>
    ''' Tooltip changes repaint only the tooltip at once.
    ''' </summary>
    Public EmpireStyle As Boolean = True
    ''' <summary>
    ''' Nothing is painted while the form has no focus.
    ''' </summary>
    Public noDrawNoFocus As Boolean = False
    Public IsWin10 As Boolean
    Public EditorBlock As Boolean = False
    Public EditorBlockSimple As Boolean = False
    Public MultiplayerLimit As Boolean = False
    Public SuperAdminRights As Boolean = False
    Public UserTestMode As Boolean = False
    Public UserDebugger As Boolean = False
    Public UserDebugAct1 As Integer = 0
    Public UserDebugAct4 As Integer = 0
    Public UserDebugAct5 As Integer = 0
    Public Steam_playerId As ULong = 0
    Public se1Running As Boolean = False
    Public AIRunning As Boolean = False
    Public AIThreadRunning As Boolean = False
    Public delegateRunning As Boolean = False
    Public delegateHigherHQ As Integer = 0

    ''' <summary>
    ''' Installed font families; CustomBitmapClass makes its standard fonts from Families(1).
    ''' </summary>
    Public FontCol As FontCollection
    ''' <summary>
    ''' Fonts made by AddDynFont; DynFontCounter is the last index, -1 when there is none.
    ''' </summary>
    Public DynFont(0) As Font
    Public DynFontCounter As Integer = -1
    Private DynFontKey(0) As String

    Public BradatroFont1 As Font
    Public BradatroFont2 As Font
    Public BradatroFont3 As Font
    Public BradatroFont4 As Font
    Public BradatroFont4b As Font
    Public BradatroFont4c As Font
    Public BradatroFont5 As Font
    Public BradatroFont6 As Font
    Public BradatroFont7 As Font
    Public BradatroFont8 As Font
    Public BradatroFont8b As Font
    Public BradatroFont8c As Font
    Public BradatroFont9 As Font
    Public BradatroFont10 As Font
    Public BradatroFont11 As Font
    Public BradatroFont11b As Font
    Public BradatroFont13 As Font
    Public BradatroFont14 As Font
    Public BradatroFont16 As Font
    Public PridaniaFont1 As Font
    Public PridaniaFont2 As Font
    Public PridaniaFont3 As Font
    Public PridaniaFont6 As Font
    Public shadowFontConsole As Font
    Public shadowFontConsole2 As Font
    Public shadowFontConsole3 As Font
    Public se1TypeWriterSmall As Font
    Public se1TypeWriterMedium As Font
    Public se1TypeWriterBig As Font
    Public se1TypeWriterBig2 As Font
    Public se1TypeWriterBig3 As Font
    Public introFont1 As Font
    Public introFont2 As Font
    Public symbolFont1 As Font

    Public seColWhite As Color
    Public seColGray As Color
    Public seColRed As Color
    Public seColGreen As Color
    Public seColBlue As Color
    Public seColYellow As Color
    Public seColBrown As Color
    Public seColTW As Color
    Public PridaniaColor1 As Color
    Public PridaniaColor1Shade As Color
    Public PridaniaColor2 As Color
    Public PridaniaColor2Shade As Color
    Public PridaniaColor3 As Color
    Public PridaniaColor4 As Color
    Public PridaniaColor5 As Color
    Public PridaniaColor8 As Color
    Public BradatroCol1 As Color
    Public BradatroCol2 As Color
    Public BradatroCol3 As Color
    Public BradatroCol4 As Color
    Public GameCol2 As Color
    Public viccolor7 As Color

    ''' <summary>
    ''' Hex-side shapes: SPRITE64(side1, ..., side6) with each side 0 or 1 gives the shape number
    ''' 0 to 63, drawn from column SHEETX and row SHEETY of an 8 by 8 sheet.
    ''' </summary>
    Public SPRITE64(1, 1, 1, 1, 1, 1) As Integer
    Public SHEETX(63) As Integer
    Public SHEETY(63) As Integer
    ''' <summary>
    ''' Sprite ids of the NATO counter symbols by number (graphics/systemgraphics/nato/&lt;n&gt;.png).
    ''' </summary>
    Public NATO(0) As Integer

    ''' <summary>
    ''' Card frames, drawn directly.
    ''' </summary>
    Public CARD1 As Bitmap
    Public CARD2 As Bitmap
    Public CARD3 As Bitmap
    Public CARD4 As Bitmap
    Public CARD5 As Bitmap

    ' Sprite ids (BitmapStore) of the system graphics.
    Public ACTIONFRAME As Integer
    Public BACKBUTTON As Integer
    Public OKBALL As Integer
    Public BUTTONLEFT As Integer
    Public BUTTONLEFT2 As Integer
    Public BUTTONRIGHT As Integer
    Public BUTTONRIGHT2 As Integer
    Public BUTTONLONG As Integer
    Public BUTTONLONGHIGH As Integer
    Public BUTTONFLAGGED As Integer
    Public BUTTONUNFLAGGED As Integer
    Public BUTTONSTEVE1 As Integer
    Public BUTTONSTEVE1b As Integer
    Public VSLIDER As Integer
    Public LISTUP As Integer
    Public LISTDOWN As Integer
    Public LISTBLOCK As Integer
    Public LISTBACK As Integer
    Public SMALLCHAR1 As Integer
    Public SMALLCHAR2 As Integer
    Public UDSSMALLRADIO As Integer
    Public UDSSMALLRADIO2 As Integer
    Public UDSSMALLRADIOHIGH As Integer
    Public UDSSMALLRADIO2HIGH As Integer
    Public COMBATICONS As Integer
    Public EXPLOSION As Integer
    Public WHITEHEX As Integer
    Public DEFAULTCOUNTER As Integer
    Public DEFAULTCOUNTERBIG As Integer
    Public LINESFRAME As Integer
    Public PAPERBACK1 As Integer
    Public PAPERBACK2 As Integer
    Public PAPERBACK3 As Integer
    Public MGSPLASH As Integer
    Public VRSPLASH As Integer
    Public LOGOFLATTINY As Integer
    Public HEIGHTMAP_SHADOW1 As Integer
    Public HEIGHTMAP_SHADOW2 As Integer
    Public HEIGHTMAP_SHADOW3 As Integer
    Public HEIGHTMAP_LINE1 As Integer
    Public HEIGHTMAP_LINE2 As Integer
    Public HEIGHTMAP_LINE3 As Integer
    Public HEIGHTMAP_TRANS_SHADOW As Integer
    Public HEIGHTMAP_TRANS_LINE As Integer
    Public HEIGHTMAP_BEACH As Integer
    Public BACKGROUND1BRADATRO As Integer
    Public BACKGROUND1BRADATRO2 As Integer
    Public BACKGROUND2BRADATRO As Integer
    Public BACKGROUND3BRADATRO As Integer
    Public MARCTOPBAR As Integer
    Public MARCBOTBAR As Integer
    Public MARCARROW As Integer
    Public MARCCARD1A As Integer
    Public MARCCARD1B As Integer
    Public MARCCARD1C As Integer
    Public MARCCARD2A As Integer
    Public MARCCARD2B As Integer
    Public MARCCARD2C As Integer
    Public MARCCARD3A As Integer
    Public MARCCARD3B As Integer
    Public MARCCARD3C As Integer
    Public MARCCARD4A As Integer
    Public MARCCARD4B As Integer
    Public MARCCARD4C As Integer
    Public MARCCARD5A As Integer
    Public MARCCARD5B As Integer
    Public MARCCARD5C As Integer
    Public MARCCARD6A As Integer
    Public MARCCARD6B As Integer
    Public MARCCARD6C As Integer
    Public SE1_ASSETBACKGROUND As Integer
    Public SE1_ASSETBORDER As Integer
    Public SE1_ASSETBORDERHIGH As Integer
    Public SE1_ASSETBORDERCORNER As Integer
    Public SE1_COMBATBAR1 As Integer
    Public SE1_COMBATBAR2 As Integer
    Public SE1_COMBATBLOCK1 As Integer
    Public SE1_COMBATBLOCK1B As Integer
    Public SE1_COMBATBLOCK2 As Integer
    Public SE1_COMBATBLOCK2B As Integer
    Public SE1_COMBATBLOCK3 As Integer
    Public SE1_COMBAT_DEAD As Integer
    Public SE1_COMBAT_RETREATED As Integer
    Public SE1_COMBAT_RETREATING As Integer
    Public SE1_COMBAT_SURRENDER As Integer
    Public SE1_COMPLEXFRAME As Integer
    Public SE1_ICONS As Integer
    Public SE1_ICONHIGHLIGHT As Integer
    Public SE1_PAPERCLIP As Integer
    Public SE1_PORTRAITPAPER As Integer
    Public SE1_PORTRAITPAPER2 As Integer
    Public SE1_PORTRAITBACKGROUND As Integer
    Public SE1_PORTRAITBACKGROUNDFACTIONLEADER As Integer
    Public SE1_REGIMEFRAME2 As Integer
    Public SE1_RESOURCEBAR_BOTTOM As Integer
    Public SE1_RESOURCEBAR_LEFT As Integer
    Public SE1_RESOURCEBAR_TAB As Integer
    Public SE1_SIDEBARHEADER As Integer
    Public SE1_SUPERIMPOSEBACKGROUND As Integer

    ''' <summary>
    ''' Expansions found by Form1.FinishUp's checks (AddDLC).
    ''' </summary>
    Private DLCPresent(9) As Boolean

    Public Sub New(ByVal tformref As Form1)
        Dim sr As StreamReader
        Dim line As String
        Dim p As Integer
        Dim key As String
        Dim value As String
        Dim i As Integer
        Dim n As Integer
        Dim a, b, c, d, e, f As Integer
        Dim fi As FileInfo
        Dim natoDir As DirectoryInfo
        Dim fBradatro As String
        Dim fPridania As String
        Dim fConsole As String
        Dim fIntro As String
        Dim fSymbol As String

        ' Set first: the parts made below reach the game through DrawMod.TGame.
        DrawMod.TGame = Me
        FormRef = tformref
        AppPath = AppDomain.CurrentDomain.BaseDirectory
        ' A host may give the folder without its trailing separator (a test runner does).
        If Not AppPath.EndsWith("/") And Not AppPath.EndsWith("\") Then AppPath = AppPath & Path.DirectorySeparatorChar
        AppPath_SAVEGAMES = AppPath & "savedgames"
        Try
            If Not Directory.Exists(AppPath_SAVEGAMES) Then Directory.CreateDirectory(AppPath_SAVEGAMES)
        Catch
        End Try
        IsWin10 = (Environment.OSVersion.Platform = PlatformID.Win32NT And Environment.OSVersion.Version.Major >= 10)

        ' The mod file (DrawMod.ModFile, relative to AppPath: defaultmod.txt or mods/<name>.txt).
        ' Line 1 is the mod's title, shown by Form1's mod choice. Every later line is key=value;
        ' keys are matched without regard to case, unknown keys and lines without "=" are skipped:
        '   ModIntroType=<n>            first screen: 0 classic, 2 cinematics, other FirstScreenClass2
        '   ModOpeningSoundtrack=<file> intro music, a file in sound/ ("" for none)
        '   ModScenarioDir=<folder>     folder scenario loads use, relative to AppPath ("" for scenarios)
        ' A missing or unreadable file leaves the defaults.
        Try
            If File.Exists(AppPath & ModFile) Then
                sr = File.OpenText(AppPath & ModFile)
                If sr.EndOfStream = False Then line = sr.ReadLine
                Do While sr.EndOfStream = False
                    line = sr.ReadLine
                    p = InStr(line, "=")
                    If p > 1 Then
                        key = LCase(Trim(Mid(line, 1, p - 1)))
                        value = Trim(Mid(line, p + 1))
                        Select Case key
                            Case "modintrotype" : ModIntroType = CInt(Val(value))
                            Case "modopeningsoundtrack" : ModOpeningSoundtrack = value
                            Case "modscenariodir" : ModScenarioDir = value
                        End Select
                    End If
                Loop
                sr.Close()
            End If
        Catch
        End Try

        ' Fonts. The game's own font files are not shipped: these are families of the machine, and
        ' a family that is not installed falls back to the default one.
        fBradatro = "DejaVu Sans Condensed"
        fPridania = "DejaVu Serif"
        fConsole = "DejaVu Sans Mono"
        fIntro = "DejaVu Serif"
        fSymbol = "DejaVu Sans"
        FontCol = New InstalledFontCollection
        ' PDFsharp finds no fonts of its own off Windows (ExecWritePDF); its package's fail-safe
        ' resolver then gives it the fonts it ships.
        If IsNothing(PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver) Then PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver
        BradatroFont1 = New Font(fBradatro, 20, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont2 = New Font(fBradatro, 18, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont3 = New Font(fBradatro, 13, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont4 = New Font(fBradatro, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont4b = New Font(fBradatro, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont4c = New Font(fBradatro, 10, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont5 = New Font(fBradatro, 10, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont6 = New Font(fBradatro, 14, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont7 = New Font(fBradatro, 10, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont8 = New Font(fBradatro, 13, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont8b = New Font(fBradatro, 13, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont8c = New Font(fBradatro, 11, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont9 = New Font(fBradatro, 10, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont10 = New Font(fBradatro, 11, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont11 = New Font(fBradatro, 9, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont11b = New Font(fBradatro, 11, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont13 = New Font(fBradatro, 10, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont14 = New Font(fBradatro, 12, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont16 = New Font(fBradatro, 14, FontStyle.Bold, GraphicsUnit.Pixel)
        PridaniaFont1 = New Font(fPridania, 20, FontStyle.Bold, GraphicsUnit.Pixel)
        PridaniaFont2 = New Font(fPridania, 16, FontStyle.Regular, GraphicsUnit.Pixel)
        PridaniaFont3 = New Font(fPridania, 14, FontStyle.Regular, GraphicsUnit.Pixel)
        PridaniaFont6 = New Font(fPridania, 12, FontStyle.Bold, GraphicsUnit.Pixel)
        shadowFontConsole = New Font(fConsole, 14, FontStyle.Bold, GraphicsUnit.Pixel)
        shadowFontConsole2 = New Font(fConsole, 15, FontStyle.Regular, GraphicsUnit.Pixel)
        shadowFontConsole3 = New Font(fConsole, 8, FontStyle.Regular, GraphicsUnit.Pixel)
        se1TypeWriterSmall = New Font(fConsole, 11, FontStyle.Regular, GraphicsUnit.Pixel)
        se1TypeWriterMedium = New Font(fConsole, 14, FontStyle.Regular, GraphicsUnit.Pixel)
        se1TypeWriterBig = New Font(fConsole, 26, FontStyle.Bold, GraphicsUnit.Pixel)
        se1TypeWriterBig2 = New Font(fConsole, 22, FontStyle.Bold, GraphicsUnit.Pixel)
        se1TypeWriterBig3 = New Font(fConsole, 18, FontStyle.Bold, GraphicsUnit.Pixel)
        introFont1 = New Font(fIntro, 30, FontStyle.Bold, GraphicsUnit.Pixel)
        introFont2 = New Font(fIntro, 20, FontStyle.Regular, GraphicsUnit.Pixel)
        symbolFont1 = New Font(fSymbol, 16, FontStyle.Regular, GraphicsUnit.Pixel)

        seColWhite = Color.FromArgb(255, 240, 238, 230)
        seColGray = Color.FromArgb(255, 150, 150, 150)
        seColRed = Color.FromArgb(255, 200, 70, 60)
        seColGreen = Color.FromArgb(255, 90, 170, 80)
        seColBlue = Color.FromArgb(255, 80, 140, 210)
        seColYellow = Color.FromArgb(255, 220, 190, 60)
        seColBrown = Color.FromArgb(255, 160, 120, 80)
        seColTW = Color.FromArgb(255, 40, 35, 30)
        PridaniaColor1 = Color.FromArgb(255, 230, 220, 190)
        PridaniaColor1Shade = Color.FromArgb(200, 20, 15, 10)
        PridaniaColor2 = Color.FromArgb(255, 250, 240, 210)
        PridaniaColor2Shade = Color.FromArgb(200, 0, 0, 0)
        PridaniaColor3 = Color.FromArgb(255, 190, 180, 160)
        PridaniaColor4 = Color.FromArgb(220, 30, 28, 25)
        PridaniaColor5 = Color.FromArgb(255, 45, 40, 35)
        PridaniaColor8 = Color.FromArgb(255, 200, 190, 170)
        BradatroCol1 = Color.FromArgb(255, 60, 55, 50)
        BradatroCol2 = Color.FromArgb(255, 30, 28, 25)
        BradatroCol3 = Color.FromArgb(255, 150, 130, 100)
        BradatroCol4 = Color.FromArgb(255, 120, 105, 85)
        GameCol2 = Color.FromArgb(255, 180, 160, 120)
        viccolor7 = Color.FromArgb(255, 200, 180, 140)

        For a = 0 To 1
            For b = 0 To 1
                For c = 0 To 1
                    For d = 0 To 1
                        For e = 0 To 1
                            For f = 0 To 1
                                SPRITE64(a, b, c, d, e, f) = a + 2 * b + 4 * c + 8 * d + 16 * e + 32 * f
                            Next
                        Next
                    Next
                Next
            Next
        Next
        For i = 0 To 63
            SHEETX(i) = i Mod 8
            SHEETY(i) = i \ 8
        Next

        ' System sprites, relative to graphics/ (a missing file is a blank placeholder). They are
        ' flagged as system sprites, so loading a scenario does not free them; the big ones are
        ' kept at the three map zoom levels.
        ACTIONFRAME = BitmapStore.AddFile("systemgraphics/actionframe.png", True)
        BACKBUTTON = BitmapStore.AddFile("systemgraphics/backbutton.png", True)
        OKBALL = BitmapStore.AddFile("systemgraphics/okball.png", True)
        BUTTONLEFT = BitmapStore.AddFile("systemgraphics/buttonleft.png", True)
        BUTTONLEFT2 = BitmapStore.AddFile("systemgraphics/buttonleft2.png", True)
        BUTTONRIGHT = BitmapStore.AddFile("systemgraphics/buttonright.png", True)
        BUTTONRIGHT2 = BitmapStore.AddFile("systemgraphics/buttonright2.png", True)
        BUTTONLONG = BitmapStore.AddFile("systemgraphics/buttonlong.png", True)
        BUTTONLONGHIGH = BitmapStore.AddFile("systemgraphics/buttonlonghigh.png", True)
        BUTTONFLAGGED = BitmapStore.AddFile("systemgraphics/buttonflagged.png", True)
        BUTTONUNFLAGGED = BitmapStore.AddFile("systemgraphics/buttonunflagged.png", True)
        BUTTONSTEVE1 = BitmapStore.AddFile("systemgraphics/buttonsteve1.png", True)
        BUTTONSTEVE1b = BitmapStore.AddFile("systemgraphics/buttonsteve1b.png", True)
        VSLIDER = BitmapStore.AddFile("systemgraphics/vslider.png", True)
        LISTUP = BitmapStore.AddFile("systemgraphics/listup.png", True)
        LISTDOWN = BitmapStore.AddFile("systemgraphics/listdown.png", True)
        LISTBLOCK = BitmapStore.AddFile("systemgraphics/listblock.png", True)
        LISTBACK = BitmapStore.AddFile("systemgraphics/listback.png", True)
        SMALLCHAR1 = BitmapStore.AddFile("systemgraphics/smallchar1.png", True)
        SMALLCHAR2 = BitmapStore.AddFile("systemgraphics/smallchar2.png", True)
        UDSSMALLRADIO = BitmapStore.AddFile("systemgraphics/udssmallradio.png", True)
        UDSSMALLRADIO2 = BitmapStore.AddFile("systemgraphics/udssmallradio2.png", True)
        UDSSMALLRADIOHIGH = BitmapStore.AddFile("systemgraphics/udssmallradiohigh.png", True)
        UDSSMALLRADIO2HIGH = BitmapStore.AddFile("systemgraphics/udssmallradio2high.png", True)
        COMBATICONS = BitmapStore.AddFile("systemgraphics/combaticons.png", True)
        EXPLOSION = BitmapStore.AddFile("systemgraphics/explosion.png", True, True)
        WHITEHEX = BitmapStore.AddFile("systemgraphics/whitehex.png", True, True)
        DEFAULTCOUNTER = BitmapStore.AddFile("systemgraphics/defaultcounter.png", True)
        DEFAULTCOUNTERBIG = BitmapStore.AddFile("systemgraphics/defaultcounterbig.png", True)
        LINESFRAME = BitmapStore.AddFile("systemgraphics/linesframe.png", True)
        PAPERBACK1 = BitmapStore.AddFile("systemgraphics/paperback1.png", True)
        PAPERBACK2 = BitmapStore.AddFile("systemgraphics/paperback2.png", True)
        PAPERBACK3 = BitmapStore.AddFile("systemgraphics/paperback3.png", True)
        MGSPLASH = BitmapStore.AddFile("systemgraphics/mgsplash.png", True)
        VRSPLASH = BitmapStore.AddFile("systemgraphics/vrsplash.png", True)
        LOGOFLATTINY = BitmapStore.AddFile("systemgraphics/logoflattiny.png", True)
        HEIGHTMAP_SHADOW1 = BitmapStore.AddFile("systemgraphics/heightmap_shadow1.png", True, True)
        HEIGHTMAP_SHADOW2 = BitmapStore.AddFile("systemgraphics/heightmap_shadow2.png", True, True)
        HEIGHTMAP_SHADOW3 = BitmapStore.AddFile("systemgraphics/heightmap_shadow3.png", True, True)
        HEIGHTMAP_LINE1 = BitmapStore.AddFile("systemgraphics/heightmap_line1.png", True, True)
        HEIGHTMAP_LINE2 = BitmapStore.AddFile("systemgraphics/heightmap_line2.png", True, True)
        HEIGHTMAP_LINE3 = BitmapStore.AddFile("systemgraphics/heightmap_line3.png", True, True)
        HEIGHTMAP_TRANS_SHADOW = BitmapStore.AddFile("systemgraphics/heightmap_trans_shadow.png", True, True)
        HEIGHTMAP_TRANS_LINE = BitmapStore.AddFile("systemgraphics/heightmap_trans_line.png", True, True)
        HEIGHTMAP_BEACH = BitmapStore.AddFile("systemgraphics/heightmap_beach.png", True, True)
        CARD1 = BitmapStore.GetBitmap(BitmapStore.AddFile("systemgraphics/card1.png", True))
        CARD2 = BitmapStore.GetBitmap(BitmapStore.AddFile("systemgraphics/card2.png", True))
        CARD3 = BitmapStore.GetBitmap(BitmapStore.AddFile("systemgraphics/card3.png", True))
        CARD4 = BitmapStore.GetBitmap(BitmapStore.AddFile("systemgraphics/card4.png", True))
        CARD5 = BitmapStore.GetBitmap(BitmapStore.AddFile("systemgraphics/card5.png", True))
        BACKGROUND1BRADATRO = BitmapStore.AddFile("shadow/backgroundmarc.png", True)
        BACKGROUND1BRADATRO2 = BitmapStore.AddFile("shadow/backgroundmarc2.png", True)
        BACKGROUND2BRADATRO = BitmapStore.AddFile("shadow/backgroundpaper.png", True)
        BACKGROUND3BRADATRO = BitmapStore.AddFile("shadow/backgroundmarc3.png", True)
        MARCTOPBAR = BitmapStore.AddFile("shadow/marctopbar.png", True)
        MARCBOTBAR = BitmapStore.AddFile("shadow/marcbotbar.png", True)
        MARCARROW = BitmapStore.AddFile("shadow/marcarrow.png", True)
        MARCCARD1A = BitmapStore.AddFile("shadow/cards/marccard1a.png", True)
        MARCCARD1B = BitmapStore.AddFile("shadow/cards/marccard1b.png", True)
        MARCCARD1C = BitmapStore.AddFile("shadow/cards/marccard1c.png", True)
        MARCCARD2A = BitmapStore.AddFile("shadow/cards/marccard2a.png", True)
        MARCCARD2B = BitmapStore.AddFile("shadow/cards/marccard2b.png", True)
        MARCCARD2C = BitmapStore.AddFile("shadow/cards/marccard2c.png", True)
        MARCCARD3A = BitmapStore.AddFile("shadow/cards/marccard3a.png", True)
        MARCCARD3B = BitmapStore.AddFile("shadow/cards/marccard3b.png", True)
        MARCCARD3C = BitmapStore.AddFile("shadow/cards/marccard3c.png", True)
        MARCCARD4A = BitmapStore.AddFile("shadow/cards/marccard4a.png", True)
        MARCCARD4B = BitmapStore.AddFile("shadow/cards/marccard4b.png", True)
        MARCCARD4C = BitmapStore.AddFile("shadow/cards/marccard4c.png", True)
        MARCCARD5A = BitmapStore.AddFile("shadow/cards/marccard5a.png", True)
        MARCCARD5B = BitmapStore.AddFile("shadow/cards/marccard5b.png", True)
        MARCCARD5C = BitmapStore.AddFile("shadow/cards/marccard5c.png", True)
        MARCCARD6A = BitmapStore.AddFile("shadow/cards/marccard6a.png", True)
        MARCCARD6B = BitmapStore.AddFile("shadow/cards/marccard6b.png", True)
        MARCCARD6C = BitmapStore.AddFile("shadow/cards/marccard6c.png", True)
        SE1_ASSETBACKGROUND = BitmapStore.AddFile("shadow/assetbackground.png", True)
        SE1_ASSETBORDER = BitmapStore.AddFile("shadow/assetborder.png", True)
        SE1_ASSETBORDERHIGH = BitmapStore.AddFile("shadow/assetborderhigh.png", True)
        SE1_ASSETBORDERCORNER = BitmapStore.AddFile("shadow/assetbordercorner.png", True)
        SE1_COMBATBAR1 = BitmapStore.AddFile("shadow/combat/combatbar1.png", True)
        SE1_COMBATBAR2 = BitmapStore.AddFile("shadow/combat/combatbar2.png", True)
        SE1_COMBATBLOCK1 = BitmapStore.AddFile("shadow/combat/combatblock1.png", True, True)
        SE1_COMBATBLOCK1B = BitmapStore.AddFile("shadow/combat/combatblock1b.png", True, True)
        SE1_COMBATBLOCK2 = BitmapStore.AddFile("shadow/combat/combatblock2.png", True, True)
        SE1_COMBATBLOCK2B = BitmapStore.AddFile("shadow/combat/combatblock2b.png", True, True)
        SE1_COMBATBLOCK3 = BitmapStore.AddFile("shadow/combat/combatblock3.png", True, True)
        SE1_COMBAT_DEAD = BitmapStore.AddFile("shadow/combat/dead.png", True, True)
        SE1_COMBAT_RETREATED = BitmapStore.AddFile("shadow/combat/retreated.png", True, True)
        SE1_COMBAT_RETREATING = BitmapStore.AddFile("shadow/combat/retreating.png", True, True)
        SE1_COMBAT_SURRENDER = BitmapStore.AddFile("shadow/combat/surrender.png", True, True)
        SE1_COMPLEXFRAME = BitmapStore.AddFile("shadow/complexframe.png", True)
        SE1_ICONS = BitmapStore.AddFile("shadow/icons.png", True)
        SE1_ICONHIGHLIGHT = BitmapStore.AddFile("shadow/iconhighlight.png", True)
        SE1_PAPERCLIP = BitmapStore.AddFile("shadow/paperclip.png", True)
        SE1_PORTRAITPAPER = BitmapStore.AddFile("shadow/portraitpaper.png", True)
        SE1_PORTRAITPAPER2 = BitmapStore.AddFile("shadow/portraitpaper2.png", True)
        SE1_PORTRAITBACKGROUND = BitmapStore.AddFile("shadow/portraitbackground.png", True)
        SE1_PORTRAITBACKGROUNDFACTIONLEADER = BitmapStore.AddFile("shadow/portraitbackgroundfactionleader.png", True)
        SE1_REGIMEFRAME2 = BitmapStore.AddFile("shadow/regimeframe2.png", True)
        SE1_RESOURCEBAR_BOTTOM = BitmapStore.AddFile("shadow/resourcebar_bottom.png", True)
        SE1_RESOURCEBAR_LEFT = BitmapStore.AddFile("shadow/resourcebar_left.png", True)
        SE1_RESOURCEBAR_TAB = BitmapStore.AddFile("shadow/resourcebar_tab.png", True)
        SE1_SIDEBARHEADER = BitmapStore.AddFile("shadow/sidebarheader.png", True)
        SE1_SUPERIMPOSEBACKGROUND = BitmapStore.AddFile("shadow/superimposebackground.png", True)

        ' The NATO symbols are numbered files; the highest number present sets the table size.
        n = 0
        Try
            natoDir = New DirectoryInfo(BitmapStore.GraphicsPath & "systemgraphics/nato/")
            If natoDir.Exists Then
                For Each fi In natoDir.GetFiles("*.png")
                    i = CInt(Val(Path.GetFileNameWithoutExtension(fi.Name)))
                    If i > n Then n = i
                Next
            End If
        Catch
        End Try
        ReDim NATO(n)
        For i = 0 To n
            NATO(i) = BitmapStore.AddFile("systemgraphics/nato/" & i.ToString & ".png", True)
        Next

        EditObj = New EditClass(AppPath & "editobj.txt")
        Data = New DataClass(25, 25, False)
        HandyFunctionsObj = New HandyFunctionsClass(Me)
        EventRelatedObj = New EventRelatedClass(Me)
        ProcessingObj = New ProcessingClass(Me)
        CustomBitmapObj = New CustomBitmapClass(Me)
        NewAIObj = New NewAIClass(Me)
        pbem3 = New Pbem3Class(Me)
    End Sub

    ''' <summary>
    ''' Marks expansion nr (2 or 3) as present.
    ''' </summary>
    Public Sub AddDLC(ByVal nr As Integer)
        If nr < 0 Or nr > DLCPresent.GetUpperBound(0) Then Exit Sub
        DLCPresent(nr) = True
    End Sub

    Public Function CheckDLCpresent(ByVal nr As Integer) As Boolean
        If nr < 0 Or nr > DLCPresent.GetUpperBound(0) Then Return False
        Return DLCPresent(nr)
    End Function

    ''' <summary>
    ''' The id of a DynFont for a font file name (such as "LMmono-Regular.ttf"), size and style
    ''' (0 regular, 1 bold, 2 italic, as FontStyle). The family is the file name without its
    ''' extension; one that is not installed falls back to the default family. tForPdf gives the
    ''' size in points (PDF pages), else in pixels. The same request gives the same id; -1 when the
    ''' font cannot be made.
    ''' </summary>
    Public Function AddDynFont(ByVal tFontName As String, ByVal tFontSize As Integer, ByVal tFontStyle As Integer, ByVal tForPdf As Boolean) As Integer
        Dim key As String
        Dim i As Integer
        Dim fnt As Font
        If IsNothing(tFontName) Then tFontName = ""
        If tFontSize < 1 Then tFontSize = 10
        key = LCase(tFontName) & "|" & tFontSize.ToString & "|" & tFontStyle.ToString & "|" & tForPdf.ToString
        For i = 0 To DynFontCounter
            If DynFontKey(i) = key Then Return i
        Next
        Try
            If tForPdf Then
                fnt = New Font(Path.GetFileNameWithoutExtension(tFontName), tFontSize, CType(tFontStyle, FontStyle), GraphicsUnit.Point)
            Else
                fnt = New Font(Path.GetFileNameWithoutExtension(tFontName), tFontSize, CType(tFontStyle, FontStyle), GraphicsUnit.Pixel)
            End If
        Catch
            Return -1
        End Try
        DynFontCounter = DynFontCounter + 1
        ReDim Preserve DynFont(DynFontCounter)
        ReDim Preserve DynFontKey(DynFontCounter)
        DynFont(DynFontCounter) = fnt
        DynFontKey(DynFontCounter) = key
        Return DynFontCounter
    End Function
End Class
