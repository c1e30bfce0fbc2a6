' Recolors bitmaps from a rule-selected string list, then builds the byte caches that landscape
' textures, sheet sprites and the white hex use, and renders a small overview map. In
' InitializeTextureRelatedStuff the recolor pass runs first and resets the cache flag of any
' pre-hex texture whose file it touched. The later build pass creates caches only where that flag
' is False, so touched textures are rebuilt from the recolored bitmaps. MakeSimpleMiniMap reads
' the first map's hexes and several string lists to colour sea zones by ownership, land by regime,
' and then overlays zone abbreviations.
Imports System.Drawing.Imaging

Partial Public Class CustomBitmapClass

    Public Sub InitializeTextureRelatedStuff()
        Dim i As Integer
        Dim stringlistfileName As String
        Dim stringlistA As Integer
        Dim stringlistB As Integer
        Dim stringlistC As Integer
        Dim stringlistD As Integer
        Dim stringlistE As Integer
        Dim stringlistF As Integer
        Dim stringlistG As Integer
        Dim landscapeNr As Integer
        Dim stringlistID As Integer

        Dim fixFails As Boolean
        ' The recolor list is used only when RuleVar 451 holds a string list ID and Product is at
        ' least 7.
        If game.Data.RuleVar(451) > 0 And game.Data.Product >= 7 Then
            stringlistID = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(451)))
            ' Each row is one recolor instruction; rows whose column 0 does not parse to a
            ' positive number are skipped, since Val returns 0 for non-numeric text.
            For i = 0 To game.Data.StringListObj(stringlistID).Length
                stringlistA = Val(game.Data.StringListObj(stringlistID).Data(i, 0))
                If stringlistA > 0 Then
                    stringlistfileName = game.Data.StringListObj(stringlistID).Data(i, 1)
                    stringlistB = Val(game.Data.StringListObj(stringlistID).Data(i, 2))
                    stringlistC = Val(game.Data.StringListObj(stringlistID).Data(i, 3))
                    stringlistD = Val(game.Data.StringListObj(stringlistID).Data(i, 4))
                    stringlistE = Val(game.Data.StringListObj(stringlistID).Data(i, 5))
                    stringlistF = Val(game.Data.StringListObj(stringlistID).Data(i, 6))
                    stringlistG = Val(game.Data.StringListObj(stringlistID).Data(i, 7))
                    fixFails = False
                    ' Column 2 is either a keyword or the first numeric argument: "reload" passes
                    ' column 3 through as raw text, "gray" uses only column 3, and any other value
                    ' sends columns 2 to 7 as numbers.
                    If Trim(LCase(game.Data.StringListObj(stringlistID).Data(i, 2))) = "reload" Then
                        BitmapStore.ReloadBeforeRecolor(stringlistfileName, game.Data.StringListObj(stringlistID).Data(i, 3))
                    ElseIf Trim(LCase(game.Data.StringListObj(stringlistID).Data(i, 2))) = "gray" Then
                        fixFails = BitmapStore.ModifyColorOfNameInstrToGray(stringlistfileName, stringlistC)
                    Else
                        fixFails = BitmapStore.ModifyColorOfNameInstr(stringlistfileName, stringlistB, stringlistC, stringlistD, stringlistE, stringlistF, stringlistG)
                    End If
                    ' The cache reset below runs only when the byte caches are in use (RuleVar 998
                    ' = 1) and the modify call returned True.
                    If game.Data.RuleVar(998) = 1 And fixFails = True Then
                        Dim preHexTextureName As String
                        Dim t1 As Integer
                        For landscapeNr = 0 To game.Data.LandscapeTypeCounter
                            ' TempHexBitmap is cleared for every landscape type, not only the
                            ' matching ones.
                            game.Data.LandscapeTypeObj(landscapeNr).TempHexBitmap = Nothing
                            If game.Data.LandscapeTypeObj(landscapeNr).UsePreHexTexture = True Then
                                ' The stored path is lowercased and its backslashes turned into
                                ' single forward slashes, so a substring test against the row's
                                ' file name works: "Hex\\Sea.PNG" becomes "hex/sea.png", which
                                ' contains "sea.png".
                                preHexTextureName = LCase(game.Data.LandscapeTypeObj(landscapeNr).PreHexTextureFileName)
                                preHexTextureName = preHexTextureName.Replace("\", "/")
                                preHexTextureName = preHexTextureName.Replace("//", "/")
                                If InStr(preHexTextureName, Trim(LCase(stringlistfileName))) > 0 Then
                                    t1 = game.Data.LandscapeTypeObj(landscapeNr).PreHexTextureID
                                    ' Setting the flag back to False makes the build loop below
                                    ' recreate this texture's cache from the recolored bitmap; -1
                                    ' means the landscape type has no texture ID.
                                    If t1 > -1 AndAlso BitmapStore.simpleByteCacheSet(t1) = True Then
                                        BitmapStore.simpleByteCacheSet(t1) = False
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If


        ' Any exception from setting the wait cursor is swallowed so cache building still runs.
        If game.Data.RuleVar(998) = 1 Then
            Try
                TGame.FormRef.Cursor = Cursors.WaitCursor
            Catch
            End Try
            ' The three scratch bitmaps are allocated together only once, checked through
            ' tempHexSmall alone; each is double the previous size (32x24, 64x48, 128x96) in
            ' premultiplied ARGB.
            If IsNothing(game.CustomBitmapObj.tempHexSmall) Then
                game.CustomBitmapObj.tempHexSmall = New Bitmap(32, 24, PixelFormat.Format32bppPArgb)
                game.CustomBitmapObj.tempHexSmall.SetResolution(DPIx, DPIy)
                game.CustomBitmapObj.tempHexMed = New Bitmap(64, 48, PixelFormat.Format32bppPArgb)
                game.CustomBitmapObj.tempHexMed.SetResolution(DPIx, DPIy)
                game.CustomBitmapObj.tempHexBig = New Bitmap(128, 96, PixelFormat.Format32bppPArgb)
                game.CustomBitmapObj.tempHexBig.SetResolution(DPIx, DPIy)
            End If

        End If


        If game.Data.RuleVar(998) = 1 Then
            Dim count2 As Integer
            For count2 = 0 To game.Data.LandscapeTypeCounter
                ' A landscape type takes part if it uses either a pre-hex texture or a pre-hex
                ' border texture.
                If game.Data.LandscapeTypeObj(count2).UsePreHexTexture = True Or game.Data.LandscapeTypeObj(count2).UsePreHexBorderTexture = True Then
                    Dim t1 As Integer = game.Data.LandscapeTypeObj(count2).PreHexTextureID
                    Dim t2 As Integer = game.Data.LandscapeTypeObj(count2).SheetSpriteID
                    ' The flag is set to True even when only the border texture is used, so later
                    ' passes will not build a cache at t1 for that type.
                    If t1 > -1 AndAlso BitmapStore.simpleByteCacheSet(t1) = False Then
                        If (game.Data.LandscapeTypeObj(count2).UsePreHexTexture = True) Then
                            'Creates it
                            BitmapStore.simpleByteCacheObj(t1) = New SimpleByteCache()
                            ' The cache is built from three GetBitmap variants (0, 1 and -1) of
                            ' the same texture ID.
                            BitmapStore.simpleByteCacheObj(t1).SetMultiRGBCache(BitmapStore.GetBitmap(t1, 0), BitmapStore.GetBitmap(t1, 1), BitmapStore.GetBitmap(t1, -1), t1)
                        End If

                        BitmapStore.simpleByteCacheSet(t1) = True
                    End If
                    ' The sheet cache is built only when the type uses a sheet and a border
                    ' texture, but the flag at t2 is set either way.
                    If (BitmapStore.simpleByteCacheSet(t2) = False) Then
                        If (game.Data.LandscapeTypeObj(count2).UseSheet = True And game.Data.LandscapeTypeObj(count2).UsePreHexBorderTexture = True) Then
                            'Creates it

                            BitmapStore.simpleByteCacheObj(t2) = New SimpleByteCache()
                            ' Unlike the texture cache, this one also receives the landscape type
                            ' index and a False argument.
                            BitmapStore.simpleByteCacheObj(t2).SetSingleSolreniaAlphaCache(count2, BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(count2).SheetSpriteID, 0), BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(count2).SheetSpriteID, 1), BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(count2).SheetSpriteID, -1), game.Data.LandscapeTypeObj(count2).SheetSpriteID, False)


                        End If

                        BitmapStore.simpleByteCacheSet(t2) = True
                    End If

                End If
            Next

            ' The white hex cache is shared by all landscape types and built once.
            If (BitmapStore.simpleByteCacheSet(game.WHITEHEX) = False) Then
                'Creates it

                BitmapStore.simpleByteCacheObj(game.WHITEHEX) = New SimpleByteCache()
                BitmapStore.simpleByteCacheObj(game.WHITEHEX).SetSingleAlphaCache(BitmapStore.GetBitmap(game.WHITEHEX, 0), BitmapStore.GetBitmap(game.WHITEHEX, 1), BitmapStore.GetBitmap(game.WHITEHEX, -1))
                BitmapStore.simpleByteCacheSet(game.WHITEHEX) = True
            End If

            Try
                ' Restores the default cursor, again ignoring any failure.
                TGame.FormRef.Cursor = Cursors.Default
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns a new twidth x theight bitmap that the caller owns; MthId is compared with zone
    ''' owner IDs to pick "own" sea colours.
    ''' </summary>
    Public Function MakeSimpleMiniMap(ByVal twidth As Integer, ByVal theight As Integer, ByVal MthId As Integer) As Bitmap
        Dim widthCount As Integer
        Dim heightCount As Integer
        Dim offset As Integer
        Dim topY As Integer
        Dim realX As Integer
        Dim realY As Integer

        Dim widthCofficient As Integer
        Dim heightCofficient As Integer

        Dim mapwidth As Integer
        Dim mapheight As Integer
        Dim mapWX As Integer
        Dim mapWY As Integer

        mapwidth = game.Data.MapObj(0).MapWidth
        mapheight = game.Data.MapObj(0).MapHeight

        ' Each cell is a square of 1, 2 or 3 pixels; the last test that fits wins, and 2 stays
        ' when even 1 does not fit. Width uses <= but height uses <. Map 100x80 in 320x250 gives 3
        ' (300<=320, 240<250); in 150x100 gives 1.
        widthCofficient = 2
        heightCofficient = 2

        If mapwidth * 1 <= twidth And mapheight * 1 < theight Then
            widthCofficient = 1
            heightCofficient = 1
        End If

        If mapwidth * 2 <= twidth And mapheight * 2 < theight Then
            widthCofficient = 2
            heightCofficient = 2
        End If

        If mapwidth * 3 <= twidth And mapheight * 3 < theight Then
            widthCofficient = 3
            heightCofficient = 3
        End If

        mapWX = mapwidth * widthCofficient
        mapWY = mapheight * heightCofficient
        ' Half a cell, by which odd columns are shifted down to stagger them like hexes; CInt
        ' rounds half to even, so coefficients 1, 2 and 3 give 0, 1 and 2.
        topY = CInt(heightCofficient / 2)
        Dim result As New Bitmap(twidth, theight, PixelFormat.Format32bppPArgb)

        Dim drawThisGraph As Graphics = Graphics.FromImage(result)
        ' A faint translucent black background shows where the map area lies.
        drawThisGraph.Clear(Color.FromArgb(24, 0, 0, 0))
        Dim misc1 As Integer
        Dim misc2 As Boolean
        Dim misc4 As Integer
        Dim misc5 As Integer
        Dim misc6 As Integer
        Dim misc7 As Integer
        Dim misc8 As Integer
        Dim iD As Integer
        Dim iE As Integer
        Dim [iF] As Integer
        Dim iG As Integer
        Dim [iS] As Integer
        Dim offsetX As Integer
        Dim offsetY As Integer


        ' Centres the map; a 300-pixel-wide map in 320 pixels gives offsetX = 10.
        offsetX = CInt((twidth - mapwidth * widthCofficient) / 2)
        offsetY = CInt((theight - mapheight * heightCofficient) / 2)

        ' iF gives each zone's label position (columns 10 and 11), iD maps an owner ID to a name
        ' (column 3) and RGB (columns 7 to 9), iE maps zone IDs (column 0) to owner IDs (column
        ' 1), and iG holds per-ID codes whose column 0 is matched against MthId.
        [iF] = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        iD = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
        iE = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 253, 0, 0))
        iG = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Navy", 559, 0, 0))

        Dim largestZone As Integer

        [iS] = game.Data.FindLibVar("Zones", "SE_Data")
        ' Arrays are indexed by zone ID and sized from the highest zone ID in iE plus 100 spare
        ' slots.
        largestZone = Val(game.Data.StringListObj(iE).GetHighestValue(0, False))

        Dim tarr() As Integer
        Dim tarrkCapaColor() As Integer
        Dim tarrRedValue() As Integer
        Dim tarrGreenValue() As Integer
        Dim tarrBlueValue() As Integer
        Dim tarrLetter1() As String
        Dim tarrFirstColor() As Integer
        Dim tarrSecondColor() As Integer


        ReDim tarr(largestZone + 100)
        ReDim tarrkCapaColor(largestZone + 100)
        ReDim tarrRedValue(largestZone + 100)
        ReDim tarrGreenValue(largestZone + 100)
        ReDim tarrBlueValue(largestZone + 100)
        ReDim tarrLetter1(largestZone + 100)
        ReDim tarrFirstColor(largestZone + 100)
        ReDim tarrSecondColor(largestZone + 100)
        ' For each zone this fills its owner, a label of up to three capitals, and the owner's
        ' colour.
        For misc7 = 0 To game.Data.StringListObj(iE).Length
            misc8 = CInt(Val(game.Data.StringListObj(iE).Data(misc7, 0)))
            misc1 = CInt(Val(game.Data.StringListObj(iE).Data(misc7, 1)))
            If misc8 > 0 Then
                tarrkCapaColor(misc8) = misc1
                Dim tempArmby As String
                ' Label from initials of up to three words: "North Sea Coast" gives spaces at 6
                ' and 10, so "NSC"; a one-word name keeps its first two characters, "Baltic" gives
                ' "Ba"; names of one character or less give "?", which the label pass skips.
                tempArmby = game.Data.StringListObj(iD).GetData(0, misc1, 3)
                If tempArmby.Length > 1 Then
                    misc4 = InStr(tempArmby, " ")
                    Dim Temp1 As String
                    Temp1 = Mid(tempArmby, 1, 1)
                    If misc4 > 1 And misc4 < tempArmby.Length - 1 Then
                        Temp1 = Temp1 & Mid(tempArmby, misc4 + 1, 1)
                        misc5 = InStr(misc4 + 1, tempArmby, " ")
                        If misc5 > 1 And misc5 < tempArmby.Length - 1 Then
                            Temp1 = Temp1 & Mid(tempArmby, misc5 + 1, 1)
                        End If
                        Temp1 = Temp1.ToUpper
                        tarrLetter1(misc8) = Temp1
                    Else
                        tarrLetter1(misc8) = Left(game.Data.StringListObj(iD).GetData(0, misc1, 3), 2)
                    End If
                Else
                    tarrLetter1(misc8) = "?"
                End If

                tarrRedValue(misc8) = CInt(Val(game.Data.StringListObj(iD).GetData(0, misc1, 7)))
                tarrGreenValue(misc8) = CInt(Val(game.Data.StringListObj(iD).GetData(0, misc1, 8)))
                tarrBlueValue(misc8) = CInt(Val(game.Data.StringListObj(iD).GetData(0, misc1, 9)))
            End If
        Next
        ' Column 2 codes a zone: above 100000 sets the second colour of zone (code - 100000),
        ' 50001 to 100000 sets the first colour of zone (code - 50000); 100007 marks zone 7, 50007
        ' marks zone 7 first. Zone indices outside 1 to just below the upper bound are ignored.
        For misc7 = 0 To game.Data.StringListObj(iG).Length
            misc5 = CInt(Val(game.Data.StringListObj(iG).Data(misc7, 0)))
            If misc5 = MthId Then
                misc1 = CInt(Val(game.Data.StringListObj(iG).Data(misc7, 2)))
                If misc1 > 50000 Then
                    misc8 = CInt(Val(game.Data.StringListObj(iG).Data(misc7, 1)))
                    If misc1 > 100000 Then
                        misc4 = misc1 - 100000
                        If misc4 > 0 And misc4 < tarrkCapaColor.GetUpperBound(0) Then
                            tarrSecondColor(misc4) = misc8
                        End If
                    ElseIf misc1 > 50000 Then
                        misc4 = misc1 - 50000
                        If misc4 > 0 And misc4 < tarrkCapaColor.GetUpperBound(0) Then
                            tarrFirstColor(misc4) = misc8
                        End If
                    End If
                End If
            End If
        Next
        ' Screen column widthCount shows map column widthCount + MiniMapOffset, wrapped: map width
        ' 99 with offset 10 puts map column 5 at screen column 95.
        For widthCount = 0 To mapwidth
            For heightCount = 0 To mapheight
                misc5 = heightCount
                misc4 = widthCount + game.EditObj.MiniMapOffset
                If misc4 > mapwidth Then misc4 = misc4 - (mapwidth + 1)
                realX = offsetX + (widthCount * widthCofficient)
                realY = offsetY + (heightCount * heightCofficient)
                ' The stagger follows the map column's parity, not the screen column's.
                If ((misc4 + 2) Mod 2 = 1) Then
                    realY = realY + topY
                End If

                ' Uses the landscape last seen this turn, unless shroud is off, in which case the
                ' real landscape is used; -1 leaves the cell undrawn.
                offset = game.Data.MapObj(0).HexObj(misc4, misc5).LastLT(game.Data.Turn)
                If game.Data.ShrowdOn = False Then
                    offset = game.Data.MapObj(0).HexObj(misc4, misc5).LandscapeType
                End If
                If offset > -1 Then

                    If game.Data.LandscapeTypeObj(offset).IsSea = True Then
                        ' tarr records every zone that has at least one drawn sea hex, which the
                        ' label pass uses; misc2 is True only for zones owned by MthId.
                        misc6 = game.Data.MapObj(0).HexObj(misc4, misc5).GetHexLibVarValue([iS])

                        misc2 = False
                        If misc6 > 0 Then
                            tarr(misc6) = 1
                            If tarrkCapaColor(misc6) = MthId Then
                                misc2 = True
                            End If
                        End If

                        ' Other zones: a first-colour zone is red; an owned zone is grey with the
                        ' owner colour at alpha 50 over it; an unowned zone is plain grey.
                        If misc2 = False Then
                            If tarrFirstColor(misc6) > 0 Then
                                DrawBlock(drawThisGraph, realX, realY, widthCofficient, heightCofficient, 120, 20, 20, 110)
                            ElseIf tarrkCapaColor(misc6) > 0 Then
                                DrawBlock(drawThisGraph, realX, realY, widthCofficient, heightCofficient, 50, 50, 50, 120)
                                DrawBlock(drawThisGraph, realX, realY, widthCofficient, heightCofficient, tarrRedValue(misc6), tarrGreenValue(misc6), tarrBlueValue(misc6), 50)
                            Else
                                DrawBlock(drawThisGraph, realX, realY, widthCofficient, heightCofficient, 50, 50, 50, 120)
                            End If
                        Else
                            ' Own zones are cyan when they have a second colour, otherwise blue.
                            If tarrSecondColor(misc6) > 0 Then
                                DrawBlock(drawThisGraph, realX, realY, widthCofficient, heightCofficient, 0, 170, 170, 150)
                            Else
                                DrawBlock(drawThisGraph, realX, realY, widthCofficient, heightCofficient, 0, 100, 150, 150)
                            End If
                        End If
                    ElseIf (game.Data.MapObj(0).HexObj(misc4, misc5).Regime = game.Data.Turn) Then
                        DrawBlock(drawThisGraph, realX, realY, widthCofficient, heightCofficient, 50, 250, 50, 220)
                    Else
                        DrawBlock(drawThisGraph, realX, realY, widthCofficient, heightCofficient, 215, 215, 215, 120)
                    End If

                End If

            Next
        Next

        ' Labels are drawn after all cells so that they sit on top.
        For misc7 = 0 To largestZone
            If Not IsNothing(tarrLetter1(misc7)) AndAlso tarrLetter1(misc7).Length >= 2 Then
                widthCount = Val(game.Data.StringListObj([iF]).GetData(0, misc7, 10))
                heightCount = Val(game.Data.StringListObj([iF]).GetData(0, misc7, 11))
                ' The position must have x of 0 or more and y above 0.
                If widthCount > -1 And heightCount > 0 Then
                    misc5 = heightCount
                    ' Reverses the column wrap of the cell pass: with width 99 and offset 10, map
                    ' column 5 gives -5, which becomes 95.
                    misc4 = widthCount - game.EditObj.MiniMapOffset
                    If misc4 < 0 Then
                        misc4 = mapwidth + (1 + misc4)
                    End If
                    realX = offsetX + (misc4 * widthCofficient)
                    realY = offsetY + (misc5 * heightCofficient)
                    If ((misc4 + 2) Mod 2 = 1) Then
                        realY = realY + topY
                    End If

                    offset = game.Data.MapObj(0).HexObj(widthCount, heightCount).LastLT(game.Data.Turn)
                    If game.Data.ShrowdOn = False Then
                        offset = game.Data.MapObj(0).HexObj(widthCount, heightCount).LandscapeType
                    End If
                    misc6 = game.Data.MapObj(0).HexObj(widthCount, heightCount).GetHexLibVarValue([iS])
                    If misc6 > 0 Then
                        ' A zone with any drawn sea hex forces offset to 0, so its label appears
                        ' even if the label hex itself is unseen.
                        If tarr(misc6) > 0 Then
                            offset = 0
                        End If
                    End If
                    If offset > -1 Then
                        ' A translucent dark box 15x12 pixels sits behind the label, placed 4
                        ' pixels left and 5 up from the cell.
                        DrawBlock(drawThisGraph, realX - 4, realY - 5, 15, 12, 0, 0, 0, 65)
                        DrawTextColouredBradatro(drawThisGraph, tarrLetter1(misc7).ToUpper, game.BradatroFont10, realX - 4, realY - 4, Color.White, False)
                    End If
                End If
            End If

        Next
        ' The Graphics object is released before returning; the bitmap is not.
        drawThisGraph.Dispose()
        MakeSimpleMiniMap = result
    End Function


End Class
