' Applies event script commands to the game state: each Exec method receives the generic dat1 to
' dat4 and datastring arguments and writes them into game.Data or game.EditObj, covering fuel use,
' regime people, unit HQ and names, hex ownership, production slots, entrenchment, and copying and
' sorting of string lists. Several setters spread a change over every unit that shares a
' Historical index, so the units of one historical entry stay in step. ExecWritePDF reads a
' DynamicData layout and lays its text fields and pictures out from top to bottom on A4 pages with
' PdfSharp. It opens a new page whenever the running PageY would pass the bottom margin, then
' saves the file into the documentation folder under AppPath. Each page it creates gets the same
' decoration: a background image when one is loaded, a double frame, the title and a page number.
Imports System.Web
Imports System.Net.Http
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing


Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Writes the move and attack fuel costs of the SFTypeObj entry at index dat1; dat4 and
    ''' datastring are ignored.
    ''' </summary>
    Public Sub ExecSFTypeFuelUse(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        '0 SetSFTypeFuelUse(%SFType, FuelForMove, FuelForAttack)
        game.Data.SFTypeObj(dat1).FuelForMove = dat2
        game.Data.SFTypeObj(dat1).FuelForAttack = dat3
    End Sub
    Public Sub ExecSetRegimePeople(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        '0 SetRegimePeople(%Regime, People, OfficerPool)
        If dat2 > -1 Then
            game.Data.RegimeObj(dat1).People = dat2
        End If
        If dat3 > -1 Then
            game.Data.RegimeObj(dat1).OfficerPool = dat3
        End If
    End Sub

    Public Sub ExecSetHQ(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        '0 SetHQ(%Unit, LongHQ)
        If game.Data.UnitObj(dat1).Historical > -1 Then
            For lp = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(lp).Historical = game.Data.UnitObj(dat1).Historical Then
                    game.Data.UnitObj(lp).HQ = dat2
                End If
            Next
        Else
            game.Data.UnitObj(dat1).HQ = dat2
        End If
    End Sub

    Public Sub ExecSetHexOwner(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' 0 SetHexOwner(HexX, HexY, Regime)
        game.Data.MapObj(0).HexObj(dat1, dat2).Regime = dat3
    End Sub
    Public Sub ExecSetPbemPlayer(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' 0 SetPbemPlayer(regime, PbemPlayer)
        game.Data.RegimeObj(dat1).PbemPlayer = dat2
    End Sub

    Public Sub ExecSetPbemDrawGame(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' 0 SetPbemDrawGame()
        game.Data.PbemDrawGame = 1
    End Sub

    Public Sub ExecRewardPowerOn(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' 0 RewardPowerOn(x, y, below, above)
        game.Data.MapObj(0).HexObj(dat1, dat2).TempPowerAbove = dat3
        game.Data.MapObj(0).HexObj(dat1, dat2).TempPowerMulti = dat4
    End Sub
    Public Sub ExecRemoveSpecificUnit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' 0 RemoveSpecificUnit(%Unit)
        If game.EditObj.UnitSelected = dat1 Then
            game.EditObj.UnitSelected = -1
        End If
        game.Data.RemoveUnit(dat1, Nothing, False)
    End Sub

    Public Sub ExecSetRound(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        '0 [SetRound]
        game.Data.Round = dat1
    End Sub
    ''' <summary>
    ''' Unlike the other setters, dat1 is a String here and is stored as the turn text.
    ''' </summary>
    Public Sub ExecSetTurnString(ByVal dat1 As String, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        '0 SetTurnString(string)
        game.Data.TurnString = dat1
    End Sub
    Public Sub CheckCopyStringList(ByVal fromId As Integer, ByVal colnr As Integer, ByVal colvalue As Integer, ByVal col2 As Integer, ByVal datastring As String)
        Dim comp As Integer
        ' GetStringListByID turns a script-facing ID into an index into StringListObj; -1 means no
        ' list matched, and the method then returns early.
        comp = game.HandyFunctionsObj.GetStringListByID(fromId)
        If comp = -1 Then
            Return
        End If

    End Sub
    ''' <summary>
    ''' Appends every row of the source list to the end of the target list, and empties the target
    ''' first when mode is 1. Width and Length act as the highest column and row index, since the
    ''' loops run to them inclusive. colCount is clamped to both widths; for example, with colCount
    ''' 10, a source Width of 5 and a target Width of 3, columns 0 to 3 are copied.
    ''' </summary>
    Public Sub ExecCopyStringList(ByVal fromId As Integer, ByVal tooId As Integer, ByVal colCount As Integer, ByVal mode As Integer, ByVal datastring As String)
        '0 CopyStringList(fromId, tooId, colCount, mode)
        Dim StringListNr As Integer
        Dim rOut As Integer
        Dim stringlistNr2 As Integer
        StringListNr = game.HandyFunctionsObj.GetStringListByID(fromId)
        If StringListNr = -1 Then Return
        stringlistNr2 = game.HandyFunctionsObj.GetStringListByID(tooId)
        If stringlistNr2 = -1 Then Return
        If colCount > game.Data.StringListObj(StringListNr).Width Then colCount = game.Data.StringListObj(StringListNr).Width
        If mode = 1 Then
            ' Row 0 is removed repeatedly until Length reaches -1, which marks an empty list.
            While game.Data.StringListObj(stringlistNr2).Length > -1
                game.Data.StringListObj(stringlistNr2).RemoveRow(0)
            End While
        End If
        For lp = 0 To game.Data.StringListObj(StringListNr).Length
            ' The new row is added at index Length, and rOut then reads the grown Length, which is
            ' the index of that new last row.
            game.Data.StringListObj(stringlistNr2).AddRow(game.Data.StringListObj(stringlistNr2).Length)
            rOut = game.Data.StringListObj(stringlistNr2).Length
            If game.Data.StringListObj(stringlistNr2).Width < colCount Then colCount = game.Data.StringListObj(stringlistNr2).Width
            For lp2 = 0 To colCount
                game.Data.StringListObj(stringlistNr2).Data(rOut, lp2) = game.Data.StringListObj(StringListNr).Data(lp, lp2)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Sorts rows in place with repeated passes that swap out-of-order neighbours until a pass
    ''' makes no swap. sortMode 0 swaps when the later row is larger, giving descending order;
    ''' sortMode 1 gives ascending order; any other mode leaves rows untouched after one pass.
    ''' Number columns compare through Val, so "10" ranks above "9", while other columns compare as
    ''' strings.
    ''' </summary>
    Public Sub ExecSortStringList(ByVal id As Integer, ByVal col As Integer, ByVal sortMode As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        '0 SortStringList(ListID, Column, SortMode)
        Dim StringListNr As Integer
        Dim lp As Integer
        Dim lp2 As Integer
        Dim found As Integer
        Dim dummy As String
        StringListNr = game.HandyFunctionsObj.GetStringListByID(id)
        If StringListNr = -1 Then Return
        ' Starts at 1 so that the first pass always runs.
        found = 1
        While found = 1
            found = 0
            For lp = 1 To game.Data.StringListObj(StringListNr).Length
                If game.Data.StringListObj(StringListNr).ColValueType(col) = NewEnums.LibVarValueType.Number Then
                    If (sortMode = 0 And Val(game.Data.StringListObj(StringListNr).Data(lp, col)) > Val(game.Data.StringListObj(StringListNr).Data(lp - 1, col))) Or (sortMode = 1 And Val(game.Data.StringListObj(StringListNr).Data(lp, col)) < Val(game.Data.StringListObj(StringListNr).Data(lp - 1, col))) Then
                        ' The whole row, columns 0 to Width, is swapped so that the columns stay
                        ' aligned with the sort key.
                        For lp2 = 0 To game.Data.StringListObj(StringListNr).Width
                            dummy = game.Data.StringListObj(StringListNr).Data(lp - 1, lp2)
                            game.Data.StringListObj(StringListNr).Data(lp - 1, lp2) = game.Data.StringListObj(StringListNr).Data(lp, lp2)
                            game.Data.StringListObj(StringListNr).Data(lp, lp2) = dummy
                            found = 1
                        Next
                    End If
                Else
                    If (sortMode = 0 And game.Data.StringListObj(StringListNr).Data(lp, col) > game.Data.StringListObj(StringListNr).Data(lp - 1, col)) Or (sortMode = 1 And game.Data.StringListObj(StringListNr).Data(lp, col) < game.Data.StringListObj(StringListNr).Data(lp - 1, col)) Then
                        For lp2 = 0 To game.Data.StringListObj(StringListNr).Width
                            dummy = game.Data.StringListObj(StringListNr).Data(lp - 1, lp2)
                            game.Data.StringListObj(StringListNr).Data(lp - 1, lp2) = game.Data.StringListObj(StringListNr).Data(lp, lp2)
                            game.Data.StringListObj(StringListNr).Data(lp, lp2) = dummy
                            found = 1
                        Next
                    End If
                End If
            Next
        End While
    End Sub

    ''' <summary>
    ''' Adds entr to CurrentEntrench of every subformation in the unit, then clamps the result
    ''' between 0 and the maximum that GetMaximumEntrench gives for the unit's hex and the unit
    ''' group of that subformation's type. For example, 80 plus 30 with a maximum of 100 ends at
    ''' 100, and 20 minus 50 ends at 0.
    ''' </summary>
    Public Sub ExecChangeUnitEntrenchment(ByVal unr As Integer, ByVal entr As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        '0 ChangeUnitEntrenchment(%Unit, AddEntrenchment)
        Dim Landmass As Integer
        Dim sfId As Integer
        Dim ugr As Integer
        Dim MaxEntr As Integer
        Landmass = game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType

        For lp = 0 To game.Data.UnitObj(unr).SFCount
            sfId = game.Data.UnitObj(unr).SFList(lp)
            game.Data.SFObj(sfId).CurrentEntrench += entr
            ugr = game.Data.SFTypeObj(game.Data.SFObj(sfId).Type).UnitGroup
            If 0 > game.Data.SFObj(sfId).CurrentEntrench Then game.Data.SFObj(sfId).CurrentEntrench = 0
            ' The maximum depends on each subformation's unit group, so it is looked up inside the
            ' loop instead of once per unit.
            MaxEntr = game.HandyFunctionsObj.GetMaximumEntrench(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, ugr)

            If game.Data.SFObj(sfId).CurrentEntrench > MaxEntr Then game.Data.SFObj(sfId).CurrentEntrench = MaxEntr
        Next

    End Sub


    Public Sub ExecSetSFTypeVar(ByVal sft As Integer, ByVal var As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        '0 SetSFTypeVar(%SFType, VariableID, Value)
        game.Data.SFTypeObj(sft).SFTypeVar(var) = dat3
    End Sub
    ''' <summary>
    ''' Acts on the location in the hex at EditObj.AreaX, AreaY on map 0. Nothing changes when no
    ''' area is selected, when the hex has no location, or when slot is outside 0 to 3.
    ''' </summary>
    Public Sub ExecSetProduction(ByVal slot As Integer, ByVal prod As Integer, ByVal perc As Integer, ByVal rema As Integer, ByVal datastring As String)
        ' 0 SetProduction(Slot, PUId, Percent, Reset)
        Dim LocNr As Integer
        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
            LocNr = game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).Location
            If LocNr > -1 Then
                If slot >= 0 And slot <= 3 Then
                    game.Data.LocObj(LocNr).Production(slot) = prod
                    game.Data.LocObj(LocNr).ProdPercent(slot) = perc
                    ' A Reset value below 1 zeroes the remainder of accumulated production points;
                    ' 1 or more keeps it.
                    If rema < 1 Then
                        game.Data.LocObj(LocNr).ProdPointRemainder(slot) = 0
                    End If
                End If
            End If
        End If
    End Sub
    Public Sub ExecSetUnitStandingOrders(ByVal unr As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        '0 SetUnitStandingOrders(%Unit, Defend%, SupReq%, Replace%)
        If dat2 >= 0 And dat2 <= 100 Then
            ' The defend value is stored inverted: an input of 30 is stored as SODefendPercent 70.
            ' Any value outside 0 to 100, such as -1, leaves a field unchanged.
            game.Data.UnitObj(unr).SODefendPercent = 100 - dat2
        End If
        If dat3 >= 0 And dat3 <= 100 Then
            game.Data.UnitObj(unr).SOSupReqPercent = dat3
        End If
        If dat4 >= 0 And dat4 <= 100 Then
            game.Data.UnitObj(unr).SOReplacementPercent = dat4
        End If
    End Sub
    Public Sub ExecSetUnitName(ByVal unr As Integer, ByVal nam As String, ByVal dat3 As String, ByVal dat4 As Integer, ByVal datastring As String)
        '0 SetUnitName($Unit, Name)
        Dim Hist As Integer
        Hist = game.Data.UnitObj(unr).Historical
        For lp = 0 To game.Data.UnitCounter
            ' And binds tighter than Or, so the test reads (same Historical and Historical > -1)
            ' or lp = unr. Unit unr is therefore always renamed, and other units are renamed only
            ' when they share a real historical index.
            If game.Data.UnitObj(lp).Historical = Hist And Hist > -1 Or lp = unr Then game.Data.UnitObj(lp).Name = nam
        Next
        If Hist > -1 Then
            game.Data.HistoricalUnitObj(Hist).Name = nam
            ' dat3 is kept only as the historical entry's CounterString; without a historical
            ' index it is ignored.
            game.Data.HistoricalUnitObj(Hist).CounterString = dat3
        End If
    End Sub

    ''' <summary>
    ''' dat1 names the DynamicData layout, dat2 is the file name without extension and useTitle is
    ''' the page heading. On a successful save, EditObj.pdfGenerated receives the file name; a
    ''' failed save shows a message box instead.
    ''' </summary>
    Public Sub ExecWritePDF(ByVal dat1 As String, ByVal dat2 As String, ByVal useTitle As String, ByVal dat4 As Integer, ByVal datastring As String)
        Dim lp As Integer
        Dim xp As Integer
        Dim yp As Integer
        Dim x As Integer
        Dim y As Integer
        Dim prevPB As String
        Dim PicNr As Integer
        Dim img As System.Drawing.Bitmap
        Dim fname As String
        Dim pbName As String
        Dim gname As String
        Dim PageY As Integer
        Dim text As String
        Dim Left As Integer
        Dim Top As Integer
        Dim deltaX As Integer
        Dim TextAreaHeight As Integer
        Dim ActionClosed As Boolean
        Dim tmp As TextAreaClass2
        Dim tmpString As String
        Dim copyX As Integer
        Dim copyY As Integer
        Dim fSize As Single
        Dim fontid As Integer
        Dim ZoomX As Single
        Dim ZoomY As Single
        Dim im As PdfSharp.Drawing.XImage
        Dim pageNr As Integer
        Dim gb As PdfSharp.Drawing.XGraphics
        Dim Brush As XSolidBrush
        Dim emptyPen As XPen
        Dim useFont As XFont
        Dim pens As XPen
        Dim doc As PdfSharp.Pdf.PdfDocument
        Dim page As PdfSharp.Pdf.PdfPage
        Dim LeftMargin As Integer
        Dim TopMargin As Integer
        Dim DataObj As DynamicData
        gname = dat1

        fname = dat2 & ".pdf"
        ' ZoomX widens the wrap width and the line height passed to TextAreaClass2 and the
        ' bottom-margin test for text lines.
        ZoomX = 1.1
        ZoomY = 1.3

        ' Margins are in PDF points. PageY is the running vertical draw position and is reset to
        ' TopMargin on every new page.
        LeftMargin = 60
        TopMargin = 80
        PageY = TopMargin

        doc = New PdfDocument
        page = doc.AddPage
        page.Size = PdfSharp.PageSize.A4
        gb = XGraphics.FromPdfPage(page)

        DataObj = New DynamicData(gname)

        img = Nothing
        prevPB = ""
        pbName = ""
        ' The first page takes its background from element 0 when that element is a PageBreak with
        ' an image name longer than one character. The main loop skips a PageBreak at index 0 (lp
        ' > 0), so it does not open a second first page.
        If DataObj.elementCounter > -1 Then
            If DataObj.element(0).type = DynamicType.PageBreak Then
                If DataObj.element(0).image.Length > 1 Then
                    pbName = DataObj.element(0).image
                End If
            End If
        End If
        ' prevPB caches the last background name, so the bitmap is reloaded only when the name
        ' changes. A load that throws is swallowed and img keeps its previous value, which is
        ' Nothing on the first page.
        If pbName <> prevPB Then
            Try
                If pbName.Length > 1 Then
                    img = BitmapStore.LoadBitmap(game.AppPath & pbName)
                Else
                    img = Nothing
                End If
            Catch
            End Try
            prevPB = pbName
        End If
        If IsNothing(img) = False Then
            ' The bitmap is written to an in-memory PNG because XImage is built from a stream; it
            ' is then stretched over the whole page.
            Dim imgMs As New System.IO.MemoryStream : img.Save(imgMs, System.Drawing.Imaging.ImageFormat.Png) : imgMs.Position = 0 : im = XImage.FromStream(imgMs)
            gb.DrawImage(im, 0, 0, page.Width.Point, page.Height.Point)
        End If
        pageNr = 1

        Dim Format As New XPdfFontOptions(PdfFontEncoding.Unicode, PdfFontEmbedding.Default)
        Brush = New XSolidBrush(XColor.FromArgb(Color.Gray.ToArgb()))
        emptyPen = New Drawing.XPen(XColor.FromArgb(Color.LightGray.ToArgb()))
        ' Two frames 2 points apart: the outer one is inset 40 points from the sides (60 - 20) and
        ' 60 from the top and bottom, the inner one 42 and 62.
        gb.DrawRectangle(emptyPen, New XRect(LeftMargin - 20, TopMargin - 20, page.Width - (LeftMargin - 20) * 2, page.Height - (TopMargin - 20) * 2))
        gb.DrawRectangle(emptyPen, New XRect(LeftMargin - 18, TopMargin - 18, page.Width - (LeftMargin - 18) * 2, page.Height - (TopMargin - 18) * 2))

        ' The header font is registered through AddDynFont, and its name, size and style are
        ' copied into the XFont used for drawing.
        fontid = game.AddDynFont("ARIAL.TTF", 10, 0, True)
        Brush = New XSolidBrush(XColor.FromArgb(Color.LightGray.ToArgb()))
        useFont = New XFont(game.DynFont(fontid).Name, game.DynFont(fontid).Size, CType(game.DynFont(fontid).Style, XFontStyleEx), Format)
        ' The title is centred 40 points from the top; the page number is centred in a 20-point
        ' band whose bottom edge is 40 points above the page bottom.
        gb.DrawString(useTitle, useFont, Brush, New XRect(0, 40, page.Width, page.Height), XStringFormats.TopCenter)
        gb.DrawString("Page 1", useFont, Brush, New XRect(0, page.Height - 60, page.Width, 20), XStringFormats.BottomCenter)
        For lp = 0 To DataObj.elementCounter

            ' A later PageBreak opens a new page with its own background name. A name of one
            ' character or less clears the background, but only when it differs from the previous
            ' name.
            If DataObj.element(lp).type = DynamicType.PageBreak And lp > 0 Then
                page = doc.AddPage
                pageNr = pageNr + 1

                page.Size = PdfSharp.PageSize.A4
                gb = XGraphics.FromPdfPage(page)

                pbName = DataObj.element(lp).image
                If pbName <> prevPB Then
                    Try
                        If pbName.Length > 1 Then
                            img = BitmapStore.LoadBitmap(game.AppPath & pbName)
                        Else
                            img = Nothing
                        End If
                    Catch
                    End Try
                    prevPB = pbName
                End If
                If IsNothing(img) = False Then
                    Dim imgMs As New System.IO.MemoryStream : img.Save(imgMs, System.Drawing.Imaging.ImageFormat.Png) : imgMs.Position = 0 : im = XImage.FromStream(imgMs)
                    gb.DrawImage(im, 0, 0, page.Width.Point, page.Height.Point)
                End If

                pens = New Drawing.XPen(XColor.FromArgb(Color.LightGray.ToArgb()))
                gb.DrawRectangle(pens, New XRect(LeftMargin - 20, TopMargin - 20, page.Width - (LeftMargin - 20) * 2, page.Height - (TopMargin - 20) * 2))
                gb.DrawRectangle(pens, New XRect(LeftMargin - 18, TopMargin - 18, page.Width - (LeftMargin - 18) * 2, page.Height - (TopMargin - 18) * 2))

                fontid = game.AddDynFont("ARIAL.TTF", 10, 0, True)
                Brush = New XSolidBrush(XColor.FromArgb(Color.LightGray.ToArgb()))
                useFont = New XFont(game.DynFont(fontid).Name, game.DynFont(fontid).Size, CType(game.DynFont(fontid).Style, XFontStyleEx), Format)
                gb.DrawString(useTitle, useFont, Brush, New XRect(0, 40, page.Width, page.Height), XStringFormats.TopCenter)
                gb.DrawString("Page " & pageNr.ToString, useFont, Brush, New XRect(0, page.Height - 60, page.Width, 20), XStringFormats.BottomCenter)

                PageY = TopMargin
            End If
            If DataObj.element(lp).type = DynamicType.TextField Then
                fontid = game.AddDynFont(DataObj.element(lp).fontName, DataObj.element(lp).fontSize, DataObj.element(lp).fontStyle, False)
                ' A field whose font cannot be registered (id -1) is skipped completely and does
                ' not move PageY.
                If fontid > -1 Then
                    ' The element's x indents the field from the left margin, and its y is added
                    ' to PageY as a gap below the previous content.
                    Left = LeftMargin + DataObj.element(lp).x
                    PageY = PageY + DataObj.element(lp).y
                    ' On an A4 page about 595 points wide with x = 0, Left is 60 and deltaX is 595
                    ' - 120 = 475, so the wrap width passed on is about 522.
                    deltaX = page.Width - (LeftMargin + Left)
                    TextAreaHeight = 600
                    ' TextAreaClass2 is used only to wrap the text; ListObj(0) then holds the
                    ' wrapped lines, and they are drawn one by one below.
                    tmp = New TextAreaClass2(game, CInt(deltaX * ZoomX), CInt(TextAreaHeight * ZoomX / DataObj.element(lp).lineHeight), game.DynFont(fontid), DataObj.element(lp).texty, CInt(DataObj.element(lp).lineHeight * ZoomX), Nothing, -1, -1, True, True, 0, False, DataObj.element(lp).color.R, DataObj.element(lp).color.G, DataObj.element(lp).color.B, DataObj.element(lp).color.A, False, True, False, True, False, False)

                    ' The font is registered again with True as the last argument, and that entry
                    ' supplies the XFont used for the actual drawing.
                    fontid = game.AddDynFont(DataObj.element(lp).fontName, DataObj.element(lp).fontSize, DataObj.element(lp).fontStyle, True)
                    useFont = New XFont(game.DynFont(fontid).Name, game.DynFont(fontid).Size, CType(game.DynFont(fontid).Style, XFontStyleEx), Format)
                    Brush = New XSolidBrush(XColor.FromArgb(DataObj.element(lp).color.ToArgb()))

                    For lp2 = 0 To tmp.ListObj(0).ListCount
                        ' Checked before each line. On an A4 page about 842 points high, with
                        ' lineHeight 14, a line starting below 842 - 80 - 15.4 = 746.6 moves to a
                        ' new page.
                        If PageY > page.Height - TopMargin * 1 - DataObj.element(lp).lineHeight * ZoomX Then
                            page = doc.AddPage
                            page.Size = PdfSharp.PageSize.A4
                            pageNr = pageNr + 1
                            gb = XGraphics.FromPdfPage(page)
                            If IsNothing(img) = False Then
                                Dim imgMs As New System.IO.MemoryStream : img.Save(imgMs, System.Drawing.Imaging.ImageFormat.Png) : imgMs.Position = 0 : im = XImage.FromStream(imgMs)
                                gb.DrawImage(im, 0, 0, page.Width.Point, page.Height.Point)
                            End If

                            pens = New Drawing.XPen(XColor.FromArgb(Color.LightGray.ToArgb()))
                            gb.DrawRectangle(pens, New XRect(LeftMargin - 20, TopMargin - 20, page.Width - (LeftMargin - 20) * 2, page.Height - (TopMargin - 20) * 2))
                            gb.DrawRectangle(pens, New XRect(LeftMargin - 18, TopMargin - 18, page.Width - (LeftMargin - 18) * 2, page.Height - (TopMargin - 18) * 2))

                            fontid = game.AddDynFont("ARIAL.TTF", 10, 0, True)
                            Brush = New XSolidBrush(XColor.FromArgb(Color.LightGray.ToArgb()))
                            useFont = New XFont(game.DynFont(fontid).Name, game.DynFont(fontid).Size, CType(game.DynFont(fontid).Style, XFontStyleEx), Format)
                            gb.DrawString(useTitle, useFont, Brush, New XRect(0, 40, page.Width, page.Height), XStringFormats.TopCenter)
                            gb.DrawString("Page " & pageNr.ToString, useFont, Brush, New XRect(0, page.Height - 60, page.Width, 20), XStringFormats.BottomCenter)

                            ' After the gray header is drawn, the field's own font and colour are
                            ' restored for its remaining lines.
                            fontid = game.AddDynFont(DataObj.element(lp).fontName, DataObj.element(lp).fontSize, DataObj.element(lp).fontStyle, True)
                            useFont = New XFont(game.DynFont(fontid).Name, game.DynFont(fontid).Size, CType(game.DynFont(fontid).Style, XFontStyleEx), Format)
                            Brush = New XSolidBrush(XColor.FromArgb(DataObj.element(lp).color.ToArgb()))

                            PageY = TopMargin
                        End If
                        text = tmp.ListObj(0).ListName(lp2)
                        gb.DrawString(text, useFont, Brush, New XRect(Left, PageY, page.Width, page.Height), XStringFormats.TopLeft)
                        ' PageY advances by the unscaled lineHeight, while the overflow test above
                        ' uses the scaled one.
                        PageY = PageY + DataObj.element(lp).lineHeight
                    Next
                End If

            End If
            ' The picture comes from an event picture or a historical unit portrait; when both are
            ' set, the portrait wins because it is assigned second. With neither set, nothing is
            ' drawn and PageY stays put.
            If DataObj.element(lp).type = DynamicType.PictureField Then
                Dim Use As Boolean
                Use = False
                Left = LeftMargin + DataObj.element(lp).x
                If DataObj.element(lp).eventPicture > -1 Then
                    Use = True
                    PicNr = game.Data.EventPicNr(DataObj.element(lp).eventPicture)
                End If
                If DataObj.element(lp).historicalUnitPortrait > 0 AndAlso game.HandyFunctionsObj.GetHistoricalUnitByID(DataObj.element(lp).historicalUnitPortrait) > -1 Then
                    Use = True
                    PicNr = game.Data.HistoricalUnitObj(game.HandyFunctionsObj.GetHistoricalUnitByID(DataObj.element(lp).historicalUnitPortrait)).CommanderSpriteID
                End If
                If Use = True Then
                    copyX = BitmapStore.GetWidth(PicNr, 0)
                    copyY = BitmapStore.Getheight(PicNr, 0)
                    ' The size is scaled in three steps that keep the aspect ratio: first to the
                    ' element's w, then to the page content width, then to the content height. For
                    ' example, a 200 x 100 picture with w = 400 becomes 400 x 200; the results are
                    ' truncated to Integer.
                    If DataObj.element(lp).w <> copyX Then
                        x = copyX : copyX = DataObj.element(lp).w
                        copyY = copyY * (copyX / x)
                    End If
                    If Left + copyX > page.Width - LeftMargin * 2 Then
                        x = copyX : copyX = page.Width - LeftMargin * 2
                        copyY = copyY * (copyX / x)
                    End If

                    If copyY > page.Height - TopMargin * 2 Then
                        y = copyY : copyY = page.Height - TopMargin * 2
                        copyX = copyX * (copyY / y)
                    End If

                    ' A picture whose bottom would pass the bottom margin by more than 5 points
                    ' moves whole to a new, fully decorated page.
                    If PageY + copyY - 5 > page.Height - TopMargin * 1 Then
                        page = doc.AddPage
                        page.Size = PdfSharp.PageSize.A4
                        gb = XGraphics.FromPdfPage(page)
                        If IsNothing(img) = False Then
                            Dim imgMs As New System.IO.MemoryStream : img.Save(imgMs, System.Drawing.Imaging.ImageFormat.Png) : imgMs.Position = 0 : im = XImage.FromStream(imgMs)
                            gb.DrawImage(im, 0, 0, page.Width.Point, page.Height.Point)
                        End If
                        pageNr = pageNr + 1
                        pens = New Drawing.XPen(XColor.FromArgb(Color.LightGray.ToArgb()))
                        gb.DrawRectangle(pens, New XRect(LeftMargin - 20, TopMargin - 20, page.Width - (LeftMargin - 20) * 2, page.Height - (TopMargin - 20) * 2))
                        gb.DrawRectangle(pens, New XRect(LeftMargin - 18, TopMargin - 18, page.Width - (LeftMargin - 18) * 2, page.Height - (TopMargin - 18) * 2))

                        fontid = game.AddDynFont("ARIAL.TTF", 10, 0, True)
                        Brush = New XSolidBrush(XColor.FromArgb(Color.LightGray.ToArgb()))
                        useFont = New XFont(game.DynFont(fontid).Name, game.DynFont(fontid).Size, CType(game.DynFont(fontid).Style, XFontStyleEx), Format)
                        gb.DrawString(useTitle, useFont, Brush, New XRect(0, 40, page.Width, page.Height), XStringFormats.TopCenter)
                        gb.DrawString("Page " & pageNr.ToString, useFont, Brush, New XRect(0, page.Height - 60, page.Width, 20), XStringFormats.BottomCenter)
                        PageY = TopMargin
                    End If

                    ' The stored bitmap is converted through an in-memory PNG, like the
                    ' background, before PdfSharp can draw it.
                    Dim copyMs As New System.IO.MemoryStream : BitmapStore.GetBitmap(PicNr, 0).Save(copyMs, System.Drawing.Imaging.ImageFormat.Png) : copyMs.Position = 0 : Dim copy2 As PdfSharp.Drawing.XImage = XImage.FromStream(copyMs)
                    gb.DrawImage(copy2, Left, PageY, copyX, copyY)

                    ' PageY moves below the picture so that the next element starts beneath it.
                    PageY = PageY + copyY
                End If
            End If
        Next lp

        Try
            ' pdfGenerated is set only after a successful save; the document is disposed on both
            ' paths.
            doc.Save(game.AppPath & "documentation/" & fname)
            game.EditObj.pdfGenerated = fname

        Catch
            MsgBox("Did not manage to write a PDF to your system, but please check the reports tab in-game for your game evaluation.", vbOKOnly, "Shadow Empire : Planetary Conquest")
        End Try
        doc.Dispose()
    End Sub

    ''' <summary>
    ''' Mode 0 resets both alternate rounds to -1; mode 1 sets AlternateRound to dat2 and resets
    ''' AlternateRound2. Any other mode changes nothing.
    ''' </summary>
    Public Sub ExecDateMode(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        '0 [SetDateMode](mode[, Round(<dat2>)
        If dat1 = 0 Then
            game.Data.AlternateRound = -1
            game.Data.AlternateRound2 = -1
        End If
        If dat1 = 1 Then
            game.Data.AlternateRound = dat2
            game.Data.AlternateRound2 = -1
        End If
    End Sub

    Public Sub ExecUnitPeopleModify(ByVal unr As Integer, ByVal pplold As Integer, ByVal pplnew As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        '0 UnitPeopleModify(%UnitID, OldPeople[, NewPeople])
        Dim sfId As Integer
        ' An out-of-range unit index returns without changes.
        If unr < 0 Or unr > game.Data.UnitCounter Then Return
        For lp = 0 To game.Data.UnitObj(unr).SFCount
            sfId = game.Data.UnitObj(unr).SFList(lp)
            ' An OldPeople value of -1 acts as a wildcard, so every subformation in the unit gets
            ' NewPeople; otherwise only those whose People equals OldPeople change.
            If game.Data.SFObj(sfId).People = pplold Or pplold = -1 Then game.Data.SFObj(sfId).People = pplnew
        Next
    End Sub
    ''' <summary>
    ''' Sets the edit selection directly to unr; the other parameters are ignored.
    ''' </summary>
    Public Sub ExecSetUnitSelected(ByVal unr As Integer, ByVal pplold As Integer, ByVal pplnew As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        '0 SetUnitSelected(%UnitID)
        game.EditObj.UnitSelected = unr
    End Sub

End Class
