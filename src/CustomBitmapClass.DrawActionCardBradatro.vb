' Renders one action card as a bitmap at one of three sizes. It draws a frame image chosen by the
' card's colour scheme, then overlays the event or small graphic. Next it expands placeholder tags
' in the card text from game data. Finally it writes the title, cost and body text, or, at the
' smallest size, draws plain bars and an optional percent label. Option Strict Off lets results
' from Val and from width arithmetic on Single values be assigned straight to Integer variables;
' each such assignment rounds to the nearest integer.
Option Strict Off
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Math
Imports WindowsApplication1.DrawMod
Imports System.Net.Http
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WindowsApplication1.HandyFunctionsClass
Imports WindowsApplication1.OpenPopupClass
Imports WindowsApplication1.ConstantsRulesClass
Imports WindowsApplication1.AIClass
Imports WindowsApplication1.DataClass
Imports WindowsApplication1.Drawing2D
Imports WindowsApplication1.BitmapEffects2
Imports WindowsApplication1.AITaskFilterClasses
Imports WindowsApplication1.ValueFactorClasses
Imports WindowsApplication1.DataEnumsClasses
Imports WindowsApplication1.EventDelegatesClass
Imports WindowsApplication1.UserInterFaceClass

Partial Public Class CustomBitmapClass
#Region "Bradatro"

    ''' <summary>
    ''' nr indexes game.Data.ActionCardObj. A size of 1 gives a 190x266 card and 2 gives 105x147.
    ''' Any other value gives a 33x46 card, but only size 3 gets the bars, percent label and
    ''' shading; other values get just the frame and graphic. The caller receives a new bitmap each
    ''' call and owns it.
    ''' </summary>
    Public Function DrawActionCardBradatro(ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0) As Bitmap
        Dim bmp0 As Bitmap
        If size = 1 Then
            bmp0 = New Bitmap(190, 266, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        ElseIf size = 2 Then
            bmp0 = New Bitmap(105, 147, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        Else
            bmp0 = New Bitmap(33, 46, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        End If
        ' The resolution is set before Graphics.FromImage so that the graphics object, and with it
        ' MeasureString used for centring below, works at the program's DPI.
        bmp0.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim tmppic As Bitmap
        Dim g1 As Graphics = Graphics.FromImage(bmp0)

        Dim st As String
        Dim cnt, found, ipos, jpos As Integer
        Dim sold, snew, temp As String
        Dim Cardframecolor As Color

        ' Every branch yields white, so the title and the size-3 stripe are white for any colour
        ' scheme.
        If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
            Cardframecolor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
            Cardframecolor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
            Cardframecolor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
            Cardframecolor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
            Cardframecolor = Color.White
        Else
            Cardframecolor = Color.White
        End If

        ' The frame is drawn first at 0,0 so everything else lands on top of it. The A, B and C
        ' images match sizes 1, 2 and other. Scheme 0 or below maps to image 1, schemes 1 to 5 map
        ' to images 2 to 6, and any scheme above 5 falls back to image 5.
        If size = 1 Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD1A, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD2A, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD3A, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD4A, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD5A, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD6A, 0)
                DrawSimple(g1, tmppic, 0, 0)
            Else
                tmppic = BitmapStore.GetBitmap(game.MARCCARD5A, 0)
                DrawSimple(g1, tmppic, 0, 0)
            End If
        ElseIf size = 2 Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD1B, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD2B, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD3B, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD4B, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD5B, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD6B, 0)
                DrawSimple(g1, tmppic, 0, 0)
            Else
                tmppic = BitmapStore.GetBitmap(game.MARCCARD5B, 0)
                DrawSimple(g1, tmppic, 0, 0)
            End If
        Else
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD1C, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD2C, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD3C, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD4C, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD5C, 0)
                DrawSimple(g1, tmppic, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                tmppic = BitmapStore.GetBitmap(game.MARCCARD6C, 0)
                DrawSimple(g1, tmppic, 0, 0)
            Else
                tmppic = BitmapStore.GetBitmap(game.MARCCARD5C, 0)
                DrawSimple(g1, tmppic, 0, 0)
            End If
        End If

        'Event Graphic and small graphic
        If game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            ' This runs only when the card has an event picture. Sizes 1 and 2 scale that picture
            ' into a box at the card top. The small card prefers SmallGfx, then Nato, and only
            ' then the event picture, all scaled into the same 29x14 box.
            If size = 1 Then
                tmppic = BitmapStore.GetBitmap((game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr)), 0)
                DrawScaled(g1, tmppic, 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                tmppic = BitmapStore.GetBitmap((game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr)), 0)
                DrawScaled(g1, tmppic, 4, 21, 92, 41, False)
            Else
                If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
                    tmppic = BitmapStore.GetBitmap((game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx)), 0)
                    DrawScaled(g1, tmppic, 1, 6, 29, 14, False)
                ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
                    tmppic = BitmapStore.GetBitmap((game.NATO(game.Data.ActionCardObj(nr).Nato)), 0)
                    DrawScaled(g1, tmppic, 1, 6, 29, 14, False)
                Else
                    tmppic = BitmapStore.GetBitmap((game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr)), 0)
                    DrawScaled(g1, tmppic, 1, 6, 29, 14, False)
                End If
            End If
        End If

        ' This first pass expands the numeric tags. Each loop pass replaces only the first
        ' occurrence of each tag kind, and the loop repeats until a pass changes nothing. If a
        ' closing tag appears before its opening tag, or a regimevar has no comma, the tag is left
        ' as raw text and can block later tags of the same kind.
        st = game.Data.ActionCardObj(nr).Text
        cnt = 1
        While cnt = 1
            cnt = 0
            ' InStr is 1-based and returns 0 when the tag is absent, so 0 means nothing to
            ' replace.
            ipos = InStr(st, "[gamevar]", CompareMethod.Binary)
            If ipos > 0 Then
                jpos = InStr(st, "[/gamevar]", CompareMethod.Binary)
                If jpos > ipos And jpos > 0 Then
                    ' This takes the text between the tags. For example, with
                    ' "[gamevar]3[/gamevar]" at ipos 1, the start is 10, jpos is 11 and the length
                    ' is 1, which yields "3". A non-numeric index makes Val return 0, so slot 0 is
                    ' read.
                    snew = Mid(st, ipos + Len("[gamevar]"), jpos - (ipos + Len("[gamevar]")))
                    found = Val(snew)
                    ' Str puts a leading space before non-negative numbers, and Trim removes it so
                    ' the value joins the sentence cleanly.
                    sold = Trim(Str(game.Data.GameSlot(found)))
                    ' Left keeps the text before the opening tag and Mid resumes right after the
                    ' closing tag. For example, "Gain [gamevar]3[/gamevar] PP" with GameSlot(3)=12
                    ' becomes "Gain 12 PP".
                    temp = Left(st, ipos - 1) + sold + Mid(st, jpos + Len("[/gamevar]"))
                    st = temp
                    cnt = 1
                End If
            End If
            ipos = InStr(st, "[tempvar]", CompareMethod.Binary)
            If ipos > 0 Then
                jpos = InStr(st, "[/tempvar]", CompareMethod.Binary)
                If jpos > ipos And jpos > 0 Then
                    snew = Mid(st, ipos + Len("[tempvar]"), jpos - (ipos + Len("[tempvar]")))
                    found = Val(snew)
                    sold = Trim(Str(game.Data.TempVar(found)))
                    temp = Left(st, ipos - 1) + sold + Mid(st, jpos + Len("[/tempvar]"))
                    st = temp
                    cnt = 1
                End If
            End If
            ipos = InStr(st, "[regimevar]", CompareMethod.Binary)
            If ipos > 0 Then
                jpos = InStr(st, "[/regimevar]", CompareMethod.Binary)
                If jpos > ipos And jpos > 0 Then
                    snew = Mid(st, ipos + Len("[regimevar]"), jpos - (ipos + Len("[regimevar]")))
                    ' A regimevar holds "regime,slot". For example, "[regimevar]2,5[/regimevar]"
                    ' reads RegimeObj(2).RegimeSlot(5).
                    Dim ci2 As Integer = InStr(snew, ",", CompareMethod.Binary)
                    If ci2 > 0 Then
                        sold = Left(snew, ci2 - 1)
                        found = Val(sold)
                        sold = Mid(snew, ci2 + 1)
                        Dim found2 As Integer = Val(sold)
                        sold = Trim(Str(game.Data.RegimeObj(found).RegimeSlot(found2)))
                        temp = Left(st, ipos - 1) + sold + Mid(st, jpos + Len("[/regimevar]"))
                        st = temp
                        cnt = 1
                    End If
                End If
            End If

        End While
        ' This second loop handles the name tags and runs after all numeric tags are expanded.
        ' Text inserted here is never scanned for numeric tags.
        cnt = 1
        While cnt = 1
            cnt = 0
            ipos = InStr(st, "[regimename]", CompareMethod.Binary)
            If ipos > 0 Then
                jpos = InStr(st, "[/regimename]", CompareMethod.Binary)
                If jpos > ipos And jpos > 0 Then
                    snew = Mid(st, ipos + Len("[regimename]"), jpos - (ipos + Len("[regimename]")))
                    found = Val(snew)
                    sold = game.Data.RegimeObj(found).Name
                    temp = Left(st, ipos - 1) + sold + Mid(st, jpos + Len("[/regimename]"))
                    st = temp
                    cnt = 1
                End If
            End If
            ipos = InStr(st, "[unitname]", CompareMethod.Binary)
            If ipos > 0 Then
                jpos = InStr(st, "[/unitname]", CompareMethod.Binary)
                If jpos > ipos And jpos > 0 Then
                    snew = Mid(st, ipos + Len("[unitname]"), jpos - (ipos + Len("[unitname]")))
                    found = Val(snew)
                    sold = game.Data.UnitObj(found).Name
                    temp = Left(st, ipos - 1) + sold + Mid(st, jpos + Len("[/unitname]"))
                    st = temp
                    cnt = 1
                End If
            End If
            ' A hexname holds "x,y", which is passed to GetHexName as its first two arguments.
            ' Without a comma the tag stays unexpanded.
            ipos = InStr(st, "[hexname]", CompareMethod.Binary)
            If ipos > 0 Then
                jpos = InStr(st, "[/hexname]", CompareMethod.Binary)
                If jpos > ipos And jpos > 0 Then
                    snew = Mid(st, ipos + Len("[hexname]"), jpos - (ipos + Len("[hexname]")))
                    Dim ci2 As Integer = InStr(snew, ",", CompareMethod.Binary)
                    If ci2 > 0 Then
                        sold = Left(snew, ci2 - 1)
                        found = Val(sold)
                        sold = Mid(snew, ci2 + 1)
                        Dim found2 As Integer = Val(sold)
                        sold = game.HandyFunctionsObj.GetHexName(found, found2, 0, False)
                        temp = Left(st, ipos - 1) + sold + Mid(st, jpos + Len("[/hexname]"))
                        st = temp
                        cnt = 1
                    End If
                End If
            End If
        End While
        Dim sngstringwidth As SizeF
        Dim totalwidth As Integer
        If size = 1 Then
            sngstringwidth = New SizeF()
            temp = UCase(game.Data.ActionCardObj(nr).Title)
            sngstringwidth = g1.MeasureString(temp, game.BradatroFont16)
            ' This centres the title around x=92. For example, a measured width of 60 gives 4 + 88
            ' - 30 = 62.
            totalwidth = 4 + (88 - (sngstringwidth.Width / 2))
            DrawTextColouredBradatro(g1, temp, game.BradatroFont16, totalwidth, 13, Cardframecolor, False)

            ' The cost reads "N/A" for -1. For 0 it reads "FREE", unless HisVarCostType is set
            ' (above -1), in which case HisVarCostQty is shown instead. Any other value is printed
            ' as the number. The result is centred around x=91 at y=109.
            temp = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                temp = "N/A"
            End If
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                temp = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    temp = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If
            sngstringwidth = g1.MeasureString(temp, game.BradatroFont7)
            totalwidth = 72 + (19 - (sngstringwidth.Width / 2))
            DrawTextColoured(g1, temp, game.BradatroFont7, totalwidth, 109, Color.White)

            temp = st
            ' The expanded body text is laid out by TextAreaClass. The painted result is drawn at
            ' the same -5,130 offset that is passed to the constructor.
            Dim area As New TextAreaClass(game, 200, 8, game.BradatroFont8c, "", False, temp, Color.Black, 0, 13, bmp0, -5, 130, True, True, 0, True)
            tmppic = area.Paint()
            DrawSimple(g1, tmppic, -5, 130)

        ElseIf size = 2 Then
            ' At this size the body text is uppercased as well as the title, unlike size 1.
            st = UCase(st)
            sngstringwidth = New SizeF()
            temp = UCase(game.Data.ActionCardObj(nr).Title)
            sngstringwidth = g1.MeasureString(temp, game.BradatroFont5)
            ' This centres the title around x=49 using the smaller font. For example, a width of
            ' 40 gives 3 + 46 - 20 = 29.
            totalwidth = 3 + (46 - (sngstringwidth.Width / 2))
            DrawTextColouredBradatro(g1, temp, game.BradatroFont5, totalwidth, 6, Cardframecolor, False)

            temp = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                temp = "N/A"
            End If
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                temp = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    temp = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If
            sngstringwidth = g1.MeasureString(temp, game.BradatroFont10)
            ' The cost is centred around x=50 at y=58, using the same N/A, FREE and quantity rules
            ' as size 1.
            totalwidth = 39 + (11 - (sngstringwidth.Width / 2))
            DrawTextColoured(g1, temp, game.BradatroFont10, totalwidth, 58, Color.White)

            temp = st
            ' The body is painted by the same mechanism as size 1, with a narrower area and the
            ' -13,68 offset.
            Dim area As New TextAreaClass(game, 136, 6, game.BradatroFont11, "", False, temp, Color.Black, 0, 10, bmp0, -13, 68, True, True, 0, True)
            tmppic = area.Paint()
            DrawSimple(g1, tmppic, -13, 68)

            If Shaded Then
                ' Shading adds a translucent black gradient from alpha 100 to 200 over the card,
                ' drawn last so it darkens the text too.
                DrawBlockGradient2(g1, 0, 0, 100, 145, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
            End If
        ElseIf size = 3 Then
            ' No title or text is drawn at this size. Two dark translucent bars and one stripe in
            ' the frame colour are drawn instead.
            DrawBlock(g1, 3, 25, 25, 1, 0, 0, 0, 195)
            DrawBlock(g1, 3, 29, 18, 1, 0, 0, 0, 185)
            DrawBlock(g1, 3, 3, 16, 1, Cardframecolor.R, Cardframecolor.G, Cardframecolor.B, 200)
            ' The percent label appears only for values above 0, so 0 or a negative value leaves
            ' the card unlabelled.
            If Percent > 0 Then
                DrawTextColoured(g1, Trim(Str(Percent)) + "%", game.BradatroFont9, 3, 31, Color.Black)
            End If

            If Shaded Then
                ' Here the shading gradient covers the whole 33x46 bitmap.
                DrawBlockGradient2(g1, 0, 0, 33, 46, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
            End If
        End If

        ' The Graphics object is released before returning so that only the bitmap itself goes
        ' back to the caller.
        If Not IsNothing(g1) Then
            g1.Dispose()
            g1 = Nothing
        End If
        Return bmp0
    End Function


#End Region


End Class
