' Renders a card face as a new bitmap at one of three sizes, reading the card's data from a
' string-list row and, for action cards, from ActionCardObj. A background goes down first. For
' rows with a shadow picture name, the picture is loaded from disk once into the class's shared
' card cache, keyed by card ID, and later calls reuse it. Other cards get an event picture
' instead. Optional designer overlays, the colour-scheme or reputation frame, the title, the cost
' and the wrapped body text are then painted in that order, so each layer covers the ones before
' it. The cache arrays and counter are shared across calls and are flushed whenever the game ID
' changes.
Partial Public Class CustomBitmapClass

#Region "Routines E"


    ''' <summary>
    ''' Returns a new bitmap owned by the caller: size 1 is 190x266, size 2 is 105x147 and any other
    ''' size is 33x46, with only blocks drawn for size 3. A positive tCardId makes the title, body
    ''' and background come from that string-list row and skips the cost. Otherwise nr indexes
    ''' ActionCardObj and its TempVar0 selects the row. fromTabSheet only suppresses the member-card
    ''' star prefix.
    ''' </summary>
    Public Function DrawActionCardSe1(ByVal regnr As Integer, ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0, Optional ByVal tCardId As Integer = -1, Optional ByVal fromTabSheet As Boolean = False) As Bitmap
        Dim mystr As String
        Dim reftext As String
        Dim myBmp As Bitmap
        Dim myGraphicsObjectForBMP As Graphics
        Dim fp_id As Integer
        ' Resolves the string list that holds the per-card rows; every later GetData(0,
        ' tempCardId, column) reads one column of this card's row.
        Dim newListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 277, 0, 0))

        'stratagem card size is as big as action card
        If size = 1 Then
            myBmp = New Bitmap(190, 266, Imaging.PixelFormat.Format32bppPArgb)
        ElseIf size = 2 Then
            myBmp = New Bitmap(105, 147, Imaging.PixelFormat.Format32bppPArgb)
        Else
            myBmp = New Bitmap(33, 46, Imaging.PixelFormat.Format32bppPArgb)
        End If

        'without setting the resolution the gfx is too small on high-res displays (a 19"screens is already in the high-res definition)
        myBmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)

        ' All drawing below goes through this Graphics; it is disposed just before myBmp is
        ' returned.
        myGraphicsObjectForBMP = Graphics.FromImage(myBmp)

        ' Read only by the size 3 branch, which tints its smallest block with this colour.
        Dim tempColorFont As Color = Color.FromArgb(255, 0, 255, 0)

        If regnr = -1 Then
            regnr = 0
        End If
        Dim hasEventPicBgrOrReplaced As Boolean = False

        Dim tempCardId As Integer
        ' A positive explicit card ID wins; otherwise the row comes from the action card's
        ' TempVar0, so nr must then index a valid action card.
        If tCardId > 0 Then
            tempCardId = tCardId
        Else
            tempCardId = game.Data.ActionCardObj(nr).TempVar0
        End If

        ' Columns 17 and 18 give picture numbers for the large and small frame overlays; Val turns
        ' an empty or non-numeric cell into 0, which keeps the ColorScheme frames.
        Dim reputation1 As Integer = Val(game.Data.StringListObj(newListId).GetData(0, tempCardId, 17))
        Dim reputation2 As Integer = Val(game.Data.StringListObj(newListId).GetData(0, tempCardId, 18))

        Dim PicName As String = ""
        ' Column 26 is read only when the list is at least 35 columns wide, so narrower lists
        ' leave PicName empty.
        If game.Data.StringListObj(newListId).Width >= 35 Then
            PicName = game.Data.StringListObj(newListId).GetData(0, tempCardId, 26)
        End If

        Dim toggleNewGfxCardShadows As Boolean = False
        ' A picture name of three or more characters enables the file-based shadow background and
        ' its cache; shorter or empty names never reach the disk loader.
        If PicName.Length >= 3 Then
            toggleNewGfxCardShadows = True
        End If

        Dim index As Integer = -1
        Dim foundIndex As Boolean = False
        Dim success As Boolean = False
        Dim DP_BackGr As Integer = 0
        Dim DP_BackAlpha As Integer = 0
        Dim DP_IconId As Integer = 0
        Dim DP_IconAlpha As Integer = 0
        Dim dpCategory As Integer = 0
        ' The five designer overlay columns 20 to 24 are read only when the Designer value is at
        ' least 94; otherwise all stay 0 and the overlay block below is skipped, since it requires
        ' DP_BackGr above 0.
        If CInt(Val(game.Data.Designer)) >= 94 Then
            DP_BackGr = CInt(Val(game.Data.StringListObj(newListId).GetData(0, tempCardId, 20)))
            DP_BackAlpha = CInt(Val(game.Data.StringListObj(newListId).GetData(0, tempCardId, 21)))
            DP_IconId = CInt(Val(game.Data.StringListObj(newListId).GetData(0, tempCardId, 22)))
            DP_IconAlpha = CInt(Val(game.Data.StringListObj(newListId).GetData(0, tempCardId, 23)))
            dpCategory = CInt(Val(game.Data.StringListObj(newListId).GetData(0, tempCardId, 24)))
        End If

        ' Cards with an explicit ID or a shadow picture name come here; any other card falls
        ' through to the action card's own event picture, if it has one.
        If tCardId > 0 Or toggleNewGfxCardShadows = True Then

            ' Column 3 gives the event picture index drawn when there is no shadow picture name.
            Dim bigchar As Integer = CInt(Val(game.Data.StringListObj(newListId).GetData(0, tempCardId, 3)))
            hasEventPicBgrOrReplaced = True

            Dim stratagemFallBackNewGfx As Boolean = False

            If toggleNewGfxCardShadows Then
                'may *not be requested too often* bc consumes lots of mem
                If seCardCacheGameID <> game.Data.GameID Then
                    seCardCacheGameID = game.Data.GameID
                    For i As Integer = 0 To seCardCacheMax
                        If Not IsNothing(seCardCacheBitmap(i)) Then
                            seCardCacheBitmap(i).Dispose()
                            seCardCacheBitmap(i) = Nothing
                        End If
                        seCardCacheCardId(i) = 0
                    Next
                    seCardCacheCounter = 0
                End If
                'check index ~ "has bitmap ever been loaded & stored at index"
                For i As Integer = 0 To seCardCacheCounter
                    If seCardCacheCardId(i) = tempCardId Then
                        If Not IsNothing(seCardCacheBitmap(i)) Then
                            index = i
                            foundIndex = True
                            Exit For
                        Else
                            foundIndex = False
                        End If
                    End If
                Next
                'get index in cache for storing card's shadow bitmap
                If foundIndex = False Then

                    'first seach for an empty place
                    If index = -1 Then
                        ' On a miss, the first pass takes the first slot whose card ID is below 1,
                        ' meaning the slot is free.
                        For i As Integer = 0 To seCardCacheMax
                            If seCardCacheCardId(i) < 1 Then
                                index = i
                                Exit For
                            End If
                        Next
                    End If

                    'if full then determine one card to be replaced:
                    'search for last used
                    If index = -1 Then
                        ' If every slot is taken, the least recently used slot is chosen: the one
                        ' with the smallest stored round, so usages 12, 7 and 9 pick the slot
                        ' holding 7. A round of 9999 or more never beats the start value, so if
                        ' every slot holds one, index stays -1.
                        Dim lowestRound = 9999
                        Dim lowestRoundI = -1
                        For i As Integer = 0 To seCardCacheMax
                            If seCardCacheLastUsage(i) < lowestRound Then
                                lowestRound = seCardCacheLastUsage(i)
                                lowestRoundI = i
                            End If
                        Next
                        If lowestRound < 9999 Then
                            'replacing last used card from cache: reset this place:
                            index = lowestRoundI
                            ' The evicted slot's ID is cleared and its bitmap disposed before
                            ' reuse, releasing that image's memory.
                            seCardCacheCardId(lowestRoundI) = 0
                            If Not IsNothing(seCardCacheBitmap(lowestRoundI)) Then
                                seCardCacheBitmap(lowestRoundI).Dispose()
                                seCardCacheBitmap(lowestRoundI) = Nothing
                            End If
                        End If
                    End If

                    ' When no slot could be chosen the file is never opened and no cached
                    ' background is drawn for this call.
                    If index > -1 Then
                        'create a new card bitmap
                        If index > seCardCacheCounter Then
                            seCardCacheCounter = index
                        End If
                        seCardCacheCardId(index) = tempCardId
                        ' Both stamps take the current round; last usage is refreshed again on
                        ' every paint, so cards still being shown escape eviction.
                        seCardCacheLastUsage(index) = game.Data.Round
                        seCardCacheCreation(index) = game.Data.Round
                        If Not IsNothing(seCardCacheBitmap(index)) Then
                            seCardCacheBitmap(index).Dispose()
                            seCardCacheBitmap(index) = Nothing
                        End If

                        ' The picture path is graphics/shadow/ under the application path, after
                        ' BitmapStore.FileNameOverride has had the chance to swap the name.
                        Dim AppPath As String = game.AppPath + "graphics/shadow/"
                        Dim tempFileName = AppPath + PicName
                        tempFileName = BitmapStore.FileNameOverride(tempFileName)

                        ' The overridden name is kept so each numeric fallback can restart from
                        ' it.
                        Dim saveNamePlain As String = tempFileName
                        'test for existance of gfx
                        If Not System.IO.File.Exists(tempFileName) Then
                            'fallback.0 on any error burn back to original name(if not existing) then
                            'replace last digit with 1
                            'second replace last 2 digits with 01

                            Dim size1a As Integer = InStr(1, tempFileName, "/")
                            Dim size1b As Integer = 0
                            ' Walks InStr forward until no further slash is found, leaving size1b
                            ' at the last slash, so the number is read from the file name and not
                            ' from the folders.
                            Do Until size1a = 0
                                size1b = size1a
                                size1a = InStr(size1b + 1, tempFileName, "/")
                            Loop
                            If size1b > 0 Then
                                Dim i1 As Integer = 0
                                ' Val reads the leading digits of the file name, so '237.png'
                                ' gives 237. A name that does not start with a digit gives 0, and
                                ' all numeric fallbacks are skipped.
                                i1 = Val(Mid(tempFileName, size1b + 1))
                                Dim info_pic As Integer = i1
                                If i1 > 0 Then
                                    ' The first fallback rounds down to the tens and adds 1, so
                                    ' 237 becomes 231. Replace swaps every occurrence of '237' in
                                    ' the full path, not only in the name.
                                    i1 = Math.Floor(info_pic / 10)
                                    i1 = i1 * 10
                                    i1 = i1 + 1
                                    tempFileName = tempFileName.Replace(info_pic.ToString, i1.ToString)
                                    tempFileName = tempFileName

                                    If Not System.IO.File.Exists(tempFileName) Then
                                        tempFileName = saveNamePlain
                                        ' The second fallback restarts from the saved name and
                                        ' rounds down to the hundreds plus 1, so 237 becomes 201.
                                        i1 = Math.Floor(info_pic / 100)
                                        i1 = i1 * 100
                                        i1 = i1 + 1
                                        tempFileName = tempFileName.Replace(info_pic.ToString, i1.ToString)
                                        tempFileName = tempFileName

                                        ' The last attempt looks for the plain name under
                                        ' shadow/newgfx/ in BitmapStore.GraphicsPath, but only
                                        ' when the original path was not already in newgfx. If
                                        ' that file is missing too, the plain name is restored. A
                                        ' numbered substitute or a newgfx copy found on disk marks
                                        ' the card as a fallback.
                                        If Not System.IO.File.Exists(tempFileName) And InStr(saveNamePlain, "newgfx/") < 1 Then
                                            tempFileName = saveNamePlain
                                            tempFileName = BitmapStore.GraphicsPath + "shadow/newgfx/" + PicName
                                            Dim isnewgfx As Boolean = False

                                            If System.IO.File.Exists(tempFileName) Then
                                                isnewgfx = True
                                                stratagemFallBackNewGfx = True
                                            Else
                                                isnewgfx = False
                                            End If
                                            If Not isnewgfx Then
                                                tempFileName = saveNamePlain
                                            End If
                                        Else
                                            stratagemFallBackNewGfx = True
                                        End If
                                    Else
                                        stratagemFallBackNewGfx = True
                                    End If


                                End If
                            End If
                        End If

                        'if not in newgfx but *no newgfx is used* then switch to fallback gfx
                        If Not game.EditObj.prefsNewGfxStratagems And Not stratagemFallBackNewGfx Then
                            If InStr(tempFileName, "newgfx") < 1 Then
                                stratagemFallBackNewGfx = True
                            End If
                        End If

                        ' With the preference off, fallback cards replace the column 17 and 18
                        ' frame pictures with the ones FindEventPic returns for 9 and 10 under
                        ' 'SE_Politics'.
                        If stratagemFallBackNewGfx = True AndAlso Not game.EditObj.prefsNewGfxStratagems Then
                            'switch to old gfx
                            reputation1 = game.Data.FindEventPic(9, "SE_Politics")
                            reputation2 = game.Data.FindEventPic(10, "SE_Politics")
                        End If

                        Dim fs As System.IO.FileStream = Nothing
                        Dim myifBMPshadow As Bitmap
                        ' Opens the file read-only and decodes it. If either step fails, the same
                        ' path with /shadow/ changed to /shadow/newgfx/ is tried, and a second
                        ' failure leaves no source image.
                        Try
                            fs = New System.IO.FileStream(tempFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                            myifBMPshadow = Image.FromStream(fs)
                        Catch ex As Exception
                            If Not IsNothing(fs) Then fs.Dispose()
                            Try
                                'fallback.1
                                tempFileName = tempFileName.Replace("/shadow/", "/shadow/newgfx/")
                                fs = New System.IO.FileStream(tempFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                                myifBMPshadow = Image.FromStream(fs)
                            Catch ex2 As Exception
                                myifBMPshadow = Nothing
                            End Try
                        End Try

                        ' The cached image is a fresh 32bpp premultiplied copy sized like the
                        ' source, or 190x266 when nothing loaded, so the source image and stream
                        ' can be disposed right after the copy.
                        Dim stratagemBmp As Bitmap
                        If IsNothing(myifBMPshadow) Then
                            stratagemBmp = New Bitmap(190, 266, Imaging.PixelFormat.Format32bppPArgb)
                        Else
                            stratagemBmp = New Bitmap(myifBMPshadow.Width, myifBMPshadow.Height, Imaging.PixelFormat.Format32bppPArgb)
                        End If
                        Dim stratagemBmpGraph As Graphics = Graphics.FromImage(stratagemBmp)
                        ' Without a source image the cached bitmap is filled with a solid colour,
                        ' so the card still gets a background.
                        If IsNothing(myifBMPshadow) Then
                            'fallback.2
                            DrawMod.Clear(stratagemBmpGraph, 128, 108, 88, 255)
                        Else
                            stratagemBmpGraph.DrawImage(myifBMPshadow, New Rectangle(0, 0, myifBMPshadow.Width, myifBMPshadow.Height))
                        End If

                        ' The cache slot now owns this bitmap; it is disposed only by the game
                        ' reset, eviction or reload paths above.
                        seCardCacheBitmap(index) = stratagemBmp
                        stratagemBmpGraph.Dispose()

                        ' The fallback flag is stored per slot because a later cache hit skips the
                        ' file checks but still needs it to choose the frame pictures.
                        seCardCacheFallback(index) = 0
                        If stratagemFallBackNewGfx = True Then
                            seCardCacheFallback(index) = 1
                        End If

                        stratagemBmpGraph = Nothing

                        If Not IsNothing(myifBMPshadow) Then
                            myifBMPshadow.Dispose()
                        End If
                        If Not IsNothing(fs) Then fs.Dispose()

                        ' Marks the slot as found so the paint step below uses it in this same
                        ' call.
                        foundIndex = True
                        stratagemBmp = Nothing
                    End If
                End If
                'paint cached bitmap
                If foundIndex = True Then
                    ' Every paint refreshes the slot's last-usage round, which is the value the
                    ' eviction pass compares.
                    seCardCacheLastUsage(index) = game.Data.Round
                    stratagemFallBackNewGfx = False
                    If seCardCacheFallback(index) = 1 Then stratagemFallBackNewGfx = True

                    ' Re-applies the frame swap from the stored flag, because on a cache hit the
                    ' swap done during loading never ran.
                    If stratagemFallBackNewGfx = True AndAlso Not game.EditObj.prefsNewGfxStratagems Then
                        'switch to old gfx
                        reputation1 = game.Data.FindEventPic(9, "SE_Politics")
                        reputation2 = game.Data.FindEventPic(10, "SE_Politics")
                    End If
                    ' Size 1 draws the cached image unscaled at the origin and size 2 scales it
                    ' into 105x147; other sizes get no cached background.
                    If size = 1 Then
                        DrawMod.DrawSimple(myGraphicsObjectForBMP, seCardCacheBitmap(index), 0, 0)
                    End If
                    If size = 2 Then
                        DrawMod.DrawScaled(myGraphicsObjectForBMP, seCardCacheBitmap(index), 0, 0, 105, 147, True)
                    End If

                    success = True
                End If
            Else
                'shown PICTURE instead of ship size
                If size = 1 Then
                    ' Without a picture name, a card with an explicit ID shows the event picture
                    ' named in column 3 instead.
                    Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(bigchar), 0)
                    DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
                ElseIf size = 2 Then
                    Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(bigchar), 0)
                    DrawMod.DrawScaled(myGraphicsObjectForBMP, tempImage, 0, 0, 105, 147, True)
                End If
            End If
        ElseIf game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            hasEventPicBgrOrReplaced = True

            'shown PICTURE instead of ship size
            If size = 1 Then
                Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
            ElseIf size = 2 Then
                Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                DrawMod.DrawScaled(myGraphicsObjectForBMP, tempImage, 0, 0, 105, 147, True)
            End If
        End If

        ' Designer overlays need a positive DP_BackGr, DP_BackAlpha and DP_IconId, the last two
        ' being event picture indices. DP_IconAlpha then selects mode 1 or mode 3; any other value
        ' draws nothing here.
        If DP_BackGr > 0 AndAlso (DP_BackAlpha > 0 And DP_IconId > 0) Then
            If DP_IconAlpha = 1 Then
                ' Mode 1 copies the DP_BackAlpha picture onto a 190x266 surface, then
                ' CopyPerLineOnlyAlpha applies the DP_IconId picture's alpha to it, producing a
                ' shaped layer.
                Dim myBmpCopyToAddSurface As New Bitmap(190, 266, Imaging.PixelFormat.Format32bppPArgb)
                myBmpCopyToAddSurface.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
                Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(DP_BackAlpha), 0)
                DrawMod.CopyPerLine(tempImage, myBmpCopyToAddSurface, 0, 0)

                Dim mybmp10 As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(DP_IconId), 0)
                DrawMod.CopyPerLineOnlyAlpha(mybmp10, myBmpCopyToAddSurface, 0, 0, 190, 266, 0, 0)
                mybmp10 = Nothing

                myGraphicsObjectForBMP.CompositingMode = Drawing2D.CompositingMode.SourceOver
                myGraphicsObjectForBMP.CompositingQuality =
                            Drawing2D.CompositingQuality.HighQuality
                ' Categories below 1 and even categories are drawn unchanged. Odd categories pass
                ' (dpCategory Mod 255)/255 as the last colourize factor, so 51 gives 0.2.
                If dpCategory < 1 Or dpCategory Mod 2 = 0 Then
                    If size = 1 Then
                        DrawMod.DrawSimple(myGraphicsObjectForBMP, myBmpCopyToAddSurface, 0, 0)
                    ElseIf size = 2 Then
                        DrawMod.DrawScaled(myGraphicsObjectForBMP, myBmpCopyToAddSurface, 0, 0, 105, 147, True)
                    End If
                Else
                    Dim tempInt As Integer = dpCategory Mod 255
                    If size = 1 Then
                        DrawMod.Draw(myGraphicsObjectForBMP, myBmpCopyToAddSurface, 0, 0, 1, 1, 1, tempInt / 255)
                    ElseIf size = 2 Then
                        DrawMod.DrawScaledColorized(myGraphicsObjectForBMP, myBmpCopyToAddSurface, 0, 0, 105, 147, 190, 266, 1, 1, 1, tempInt / 255)
                    End If
                End If
                ' Only the temporary surface is disposed here; the bitmaps fetched from
                ' BitmapStore are left alone.
                myBmpCopyToAddSurface.Dispose()
            End If
            ' Mode 3 builds the same masked surface but always uses a factor of 255/255, which is
            ' 1.
            If DP_IconAlpha = 3 Then
                Dim myBmpCopyToAddSurface As New Bitmap(190, 266, Imaging.PixelFormat.Format32bppPArgb)
                myBmpCopyToAddSurface.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
                Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(DP_BackAlpha), 0)
                DrawMod.CopyPerLine(tempImage, myBmpCopyToAddSurface, 0, 0)

                Dim mybmp10 As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(DP_IconId), 0)

                DrawMod.CopyPerLineOnlyAlpha(mybmp10, myBmpCopyToAddSurface, 0, 0, 190, 266, 0, 0)
                mybmp10 = Nothing
                myGraphicsObjectForBMP.CompositingMode = Drawing2D.CompositingMode.SourceOver
                myGraphicsObjectForBMP.CompositingQuality =
                            Drawing2D.CompositingQuality.HighQuality
                Dim tempInt As Integer = 255
                If size = 1 Then
                    DrawMod.DrawSimple(myGraphicsObjectForBMP, myBmpCopyToAddSurface, 0, 0)
                ElseIf size = 2 Then
                    DrawMod.DrawScaledColorized(myGraphicsObjectForBMP, myBmpCopyToAddSurface, 0, 0, 105,
                                                147, 190, 266, 1, 1, 1, tempInt / 255)
                End If
                myBmpCopyToAddSurface.Dispose()
            End If

            If DP_IconAlpha = 1 Then
                ' Mode 1 also rolls a character using dpCategory and renders a 100x140 portrait of
                ' it. The portrait is scaled to 120x168 at (30,30) on size 1 or to 60x84 at
                ' (15,17) on size 2. Right after rendering, the last row of the list resolved from
                ' ID 196 is removed.
                Dim aa1 As Integer = game.EventRelatedObj.Helper_RollCharacter(-1, game.Data.Turn, "SE_Data", 0, 0, "", -1, -1, -1, False, -1, dpCategory, True, -1, False)
                Dim myBmpCopyToAddSurface As Bitmap = game.CustomBitmapObj.DrawLeaderPortrait(aa1, 100, 140, False, 0, -1, -1, -1, -1, -1, -1, -1, True, True, -1)
                Dim newListId2 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
                game.Data.StringListObj(newListId2).RemoveRow(game.Data.StringListObj(newListId2).Length)
                If size = 1 Then
                    DrawMod.DrawScaled(myGraphicsObjectForBMP, myBmpCopyToAddSurface, 30, 30, 120, 168, True)
                ElseIf size = 2 Then
                    DrawMod.DrawScaled(myGraphicsObjectForBMP, myBmpCopyToAddSurface, 15, 17, 60, 84, True)
                End If
                myBmpCopyToAddSurface.Dispose()
            End If
            ' Mode 3 on size 1 cuts a 133x93 region from the picture in column 8 of row dpCategory
            ' of another list and draws it as 150x105 at (20,50). A source wider than 190 shifts
            ' the cut one 135-pixel step right, and wider than 360 two steps, so a width of 400
            ' starts at x 270.
            If DP_IconAlpha = 3 Then
                If size = 1 Then

                    Dim newListId2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 144, 0, 0))
                    Dim clipDefPic As Integer = CInt(Val(game.Data.StringListObj(newListId2).GetData(0, dpCategory, 8)))

                    If clipDefPic > 0 Then
                        Dim posX As Integer = 0
                        If BitmapStore.GetWidth(game.Data.EventPicNr(clipDefPic), 0) > 190 Then
                            posX = 1
                        End If
                        If BitmapStore.GetWidth(game.Data.EventPicNr(clipDefPic), 0) > 360 Then
                            posX = 2
                        End If

                        Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(clipDefPic), 0)
                        DrawMod.DrawSimplePart2(myGraphicsObjectForBMP, tempImage, New Rectangle(posX * 135, 11, 133, 93), New Rectangle(20, 50, 150, 105))

                    End If
                ElseIf size = 2 Then

                End If
            End If
        End If

        ' Frames are drawn after the backgrounds and overlays, so they sit on top. A positive
        ' reputation1 supplies the size 1 frame picture. Otherwise ColorScheme 0 or below and
        ' schemes 1 to 4 each pick a MARCCARD frame, and any scheme above 4 draws no frame.
        If size = 1 Then
            If reputation1 > 0 Then
                'CardFront colorized replacement
                Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(reputation1), 0)
                DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
            Else
                If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                    Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD1A, 0)
                    DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                    Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD5A, 0)
                    DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                    Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD4A, 0)
                    DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                    Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD6A, 0)
                    DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                    Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD3A, 0)
                    DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
                End If
            End If
        ElseIf size = 2 Then
            ' Size 2 also tests reputation1, but draws the reputation2 picture as its smaller
            ' frame.
            If reputation1 > 0 Then
                Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(reputation2), 0)
                DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
            Else
                If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                    Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD1B, 0)
                    DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                    Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD5B, 0)
                    DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                    Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD4B, 0)
                    DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                    Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD6B, 0)
                    DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                    Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD3B, 0)
                    DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
                End If
            End If
        Else
            ' Sizes other than 1 and 2 always use the C frames and ignore the reputation pictures.
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD1C, 0)
                DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD5C, 0)
                DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD4C, 0)
                DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD6C, 0)
                DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.MARCCARD3C, 0)
                DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, 0, 0)
            End If
        End If

        ' The body text comes from column 4 for explicit card IDs and from the action card's Text
        ' otherwise.
        If tCardId > 0 Then
            reftext = game.Data.StringListObj(newListId).GetData(0, tempCardId, 4)
        Else
            reftext = game.Data.ActionCardObj(nr).Text
        End If

        ' tempColor1 colours the title and cost and tempColor2 the body; the pale green default is
        ' replaced per ColorScheme only for action cards.
        Dim tempColor1 As Color = Color.FromArgb(255, 180, 255, 180)
        Dim tempColor2 As Color = Color.FromArgb(255, 225, 255, 225)

        If tCardId < 1 Then

            If game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                tempColor1 = Color.FromArgb(255, 255, 255, 180)
                tempColor2 = Color.FromArgb(255, 255, 255, 225)
            End If

            If game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                tempColor1 = Color.FromArgb(255, 255, 180, 180)
                tempColor2 = Color.FromArgb(255, 255, 225, 225)
            End If

            If game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                tempColor1 = Color.FromArgb(255, 255, 240, 225)
                tempColor2 = Color.FromArgb(255, 255, 250, 245)
            End If

            If game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                tempColor1 = Color.FromArgb(255, 215, 255, 255)
                tempColor2 = Color.FromArgb(255, 240, 255, 255)
            End If
        End If

        '-> reputation cards
        If (reputation1 > 0) Then
            ' Any card with a positive reputation1, including the swapped fallback pictures, gets
            ' white title text and black body text, overriding the scheme colours.
            tempColor1 = Color.FromArgb(255, 255, 255, 255)
            tempColor2 = Color.FromArgb(255, 0, 0, 0)
        End If

        If size = 1 Then

            Dim size1 As New SizeF
            If tCardId > 0 Then
                mystr = game.Data.StringListObj(newListId).GetData(0, tempCardId, 1)
            Else
                mystr = game.Data.ActionCardObj(nr).Title
            End If
            ' The title's width in se1TypeWriterBig2 decides wrapping; 170 is the usable width on
            ' the 190-pixel card.
            size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.se1TypeWriterBig2)
            Dim startX As Integer

            Dim zoomCard As Integer = 0
            Dim addZ1 As Integer = 0
            If game.Data.StringListObj(newListId).Width >= 38 Then
                ' zoomCard from column 38 shifts the layout: 3 moves the title down 1, while 5 or
                ' 6 moves a title that fits on one line up 2.
                zoomCard = Val(game.Data.StringListObj(newListId).GetData(0, tempCardId, 38))
            End If
            If zoomCard > 0 Then
                If zoomCard = 3 Then
                    'suggest mission
                    addZ1 = 1
                ElseIf zoomCard = 5 Or zoomCard = 6 Then
                    If size1.Width <= 170 Then
                        addZ1 = -2
                    End If
                End If
            End If

            Dim line2Length As Integer = 0

            ' Titles wider than 170 are split on spaces into two lines. Line one takes two words
            ' only when there are at least three words and those two measure under 170; otherwise
            ' it takes the first word. The remaining words go on line two at y 13.
            If size1.Width > 170 Then

                Dim proto As String() = mystr.Split(New [Char]() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                'split into * words
                mystr = proto(0)
                size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.se1TypeWriterBig2)
                ' x = 6 + 88 - width/2 centres the text on x 94, so a width of 100 starts at 44.
                startX = 6 + (88 - (size1.Width / 2))

                'secondly try with 2 words
                Dim loopYCount2 As Integer = 0
                If proto.GetUpperBound(0) > 1 Then
                    mystr = proto(0) & " " & proto(1)
                    size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.se1TypeWriterBig2)
                    loopYCount2 = 6 + (88 - (size1.Width / 2))
                End If
                If loopYCount2 > 0 And size1.Width < 170 Then
                    startX = loopYCount2
                Else
                    loopYCount2 = 0
                    mystr = proto(0)
                    size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.se1TypeWriterBig2)
                    startX = 6 + (88 - (size1.Width / 2))
                End If
                ' loopYCount2 becomes 1 when line one used two words, so the second-line loop
                ' starts after the words already drawn.
                If loopYCount2 > 0 Then loopYCount2 = 1

                DrawMod.DrawTextColouredConsole(myGraphicsObjectForBMP, mystr, game.se1TypeWriterBig2, startX, 0 + addZ1, tempColor1)

                mystr = ""
                For i As Integer = 1 + loopYCount2 To proto.GetUpperBound(0)
                    If i > 1 Then mystr = mystr & " " 'add BLANK for each but the first row
                    mystr = mystr & proto(i)
                Next

                If mystr.Length > 0 Then
                    line2Length = 1
                    size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.se1TypeWriterBig2)
                    startX = 6 + (88 - (size1.Width / 2))
                    DrawMod.DrawTextColouredConsole(myGraphicsObjectForBMP, mystr, game.se1TypeWriterBig2, startX, 13 + addZ1, tempColor1)
                End If
            Else
                ' Short titles first try the larger se1TypeWriterBig font at y 4. If that measures
                ' 170 or wider, Big2 is used at y 6, centred with its earlier width.
                Dim width As Integer = size1.Width
                size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.se1TypeWriterBig)
                If size1.Width < 170 Then
                    startX = 6 + (88 - (size1.Width / 2))
                    DrawMod.DrawTextColouredConsole(myGraphicsObjectForBMP, mystr, game.se1TypeWriterBig, startX, 4 + addZ1, tempColor1)
                Else
                    startX = (6 + (88 - (width / 2)))
                    DrawMod.DrawTextColouredConsole(myGraphicsObjectForBMP, mystr, game.se1TypeWriterBig2, startX, 6 + addZ1, tempColor1)
                End If
            End If

            'show PP cost
            If tCardId < 1 Then
                ' Cost text: PPCost -1 shows 'N/A'. PPCost 0 shows 'FREE', unless a custom cost
                ' type above -1 has a positive quantity, in which case that quantity is shown. Any
                ' other value shows the number itself.
                mystr = game.Data.ActionCardObj(nr).PPCost.ToString
                If game.Data.ActionCardObj(nr).PPCost = -1 Then
                    mystr = "N/A"
                End If
                If game.Data.ActionCardObj(nr).PPCost = 0 Then
                    mystr = "FREE"
                    If game.Data.ActionCardObj(nr).customCostType > -1 And game.Data.ActionCardObj(nr).customCostQty > 0 Then
                        mystr = game.Data.ActionCardObj(nr).customCostQty.ToString
                    End If
                End If

                size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.shadowFontConsole2)
                ' Centres the cost while leaving 16 pixels for the icon: a width of 20 gives 122 +
                ' 29 - 18 + 8 = 141, which becomes 133 after the 8-pixel shift for priced cards.
                startX = 122 + (29 - ((size1.Width + 16) / 2)) + 8
                Dim offZ1 As Integer = 0
                ' Any positive zoomCard lifts the cost 3 pixels. Value 3 lifts it 4, values 4 to 6
                ' restore 0, and 7 and 8 lift it 1. Values 6, 7 and 8 move it 6 left, and 9 moves
                ' it 4 left.
                If zoomCard > 0 Then
                    offZ1 = -3
                    If zoomCard = 3 Then
                        'ELITE
                        offZ1 = -4
                    End If
                    If zoomCard = 4 Then
                        'sp
                        offZ1 = 0
                    End If
                    If zoomCard = 5 Then
                        offZ1 = 0
                    End If
                    If zoomCard = 6 Then
                        offZ1 = 0
                        startX -= 6
                    End If
                    If zoomCard = 7 Or zoomCard = 8 Then
                        startX -= 6
                        offZ1 = -1
                    End If
                    If zoomCard = 9 Then
                        'leader card for background
                        startX -= 4
                    End If
                End If
                ' Cards with a PP cost or a custom quantity shift the text 8 left to make room for
                ' the currency icon.
                If game.Data.ActionCardObj(nr).PPCost > 0 Or game.Data.ActionCardObj(nr).customCostQty > 0 Then
                    startX -= 8
                End If
                DrawMod.DrawTextColouredConsole(myGraphicsObjectForBMP, mystr, game.shadowFontConsole2, startX, 160 + offZ1, tempColor1)
                ' The icon follows the text, starting at the text width less 8 beyond its start.
                startX += size1.Width - 8
                If game.Data.ActionCardObj(nr).PPCost > 0 Or game.Data.ActionCardObj(nr).customCostQty > 0 Then

                    ' customCostType 1 uses the 'fp' event picture slot and any other type the
                    ' 'pp' slot, which is drawn one pixel further left and up.
                    If game.Data.ActionCardObj(nr).customCostType = 1 Then
                        fp_id = game.EventRelatedObj.GetEventPicSlotFor(0, "", "fp")
                        Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(fp_id), 0)
                        DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, startX, 166 + offZ1)
                    Else
                        fp_id = game.EventRelatedObj.GetEventPicSlotFor(0, "", "pp")
                        Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(fp_id), 0)
                        DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, startX - 1, 165 + offZ1)
                    End If
                End If
            End If

            mystr = reftext
            ' Helper_Lookup resolves the raw body text before it is laid out.
            mystr = game.EventRelatedObj.Helper_Lookup(mystr)

            Dim zoomCardZ As Integer = 0
            If zoomCard > 0 Then
                ' zoomCardZ pushes the body down: 3 for most zoom values, 2 for 6, 1 for 9, and 0
                ' for 3 or no zoom.
                If zoomCard <> 3 Then zoomCardZ = 3
                If zoomCard = 6 Then zoomCardZ = 2
                If zoomCard = 9 Then zoomCardZ = 1
            End If

            Dim colAssignment As Integer = 0
            Dim membercard_pos As Integer = 0
            Dim GradientSettings As Integer = 0
            ' Columns 29, 37 and 39 are read only when the list is at least 39 columns wide;
            ' otherwise all three stay 0 and no prefix is added.
            If game.Data.StringListObj(newListId).Width >= 39 Then
                colAssignment = Val(game.Data.StringListObj(newListId).GetData(0, tempCardId, 29))
                membercard_pos = Val(game.Data.StringListObj(newListId).GetData(0, tempCardId, 37))
                GradientSettings = Val(game.Data.StringListObj(newListId).GetData(0, tempCardId, 39))
            End If

            Dim addZ2 As Integer = 0
            Dim hOff As Integer = 0

            If zoomCard = 6 Then addZ2 = 5

            ' Member cards, meaning colour assignment 100 to 119 with a positive member position,
            ' get a star prefix unless drawn for the tab sheet. Otherwise GradientSettings 1 to 4
            ' prefix that many squares and 5 prefixes a different star.
            If colAssignment >= 100 And colAssignment <= 119 And membercard_pos > 0 And fromTabSheet = False Then
                mystr = "✹ " & mystr
            ElseIf GradientSettings = 1 Then
                mystr = "▪ " & mystr
            ElseIf GradientSettings = 2 Then
                mystr = "▪▪ " & mystr
            ElseIf GradientSettings = 3 Then
                mystr = "▪▪▪ " & mystr
            ElseIf GradientSettings = 4 Then
                mystr = "▪▪▪▪ " & mystr
            ElseIf GradientSettings = 5 Then
                mystr = "✪ " & mystr
            Else
                'no gradient settings: dont use any '✹'star or bullet item
            End If

            ' This first area only measures HeightUsed. The body is then centred vertically in a
            ' 75-pixel band: 45 used gives an offset of 15, and the second area is painted at y
            ' 179 + zoomCardZ + offset.
            Dim area1 As New TextAreaClass(game, 230, 4, game.se1TypeWriterSmall, "", False, mystr, tempColor2, 0, 13, myBmp, -20, 189 + zoomCardZ, True, True, 0, True)
            Dim TextAreaOffset As Integer = ((75 - area1.HeightUsed()) / 2)
            area1 = New TextAreaClass(game, 230, 4, game.se1TypeWriterSmall, "", False, mystr, tempColor2, 0, 13, myBmp, -16, 179 + zoomCardZ + TextAreaOffset, True, True, 0, True)
            Dim myBmpAreaPaint As Bitmap = area1.Paint()
            DrawMod.DrawSimple(myGraphicsObjectForBMP, myBmpAreaPaint, -16, 179 + zoomCardZ + TextAreaOffset)

        ElseIf size = 2 Then
            Dim size1 As New SizeF
            If tCardId > 0 Then
                mystr = game.Data.StringListObj(newListId).GetData(0, tempCardId, 1)
            Else
                mystr = game.Data.ActionCardObj(nr).Title
            End If
            Dim startX As Integer = 0
            ' Size 2 repeats the title layout in se1TypeWriterBig3. It wraps above a width of 100,
            ' allows two words on line one only below 80, and centres every line on x 52 as 6 + 46
            ' - width/2.
            size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.se1TypeWriterBig3)
            Dim loopY As Integer = 0
            If size1.Width > 100 Then

                Dim proto As String() = mystr.Split(New [Char]() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                'split into * words
                mystr = proto(0)
                size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.se1TypeWriterBig3)
                startX = 6 + (44 - (size1.Width / 2))

                'secondly try with 2 words
                Dim loopYCount2 As Integer = 0
                If proto.GetUpperBound(0) > 1 Then
                    mystr = proto(0) & " " & proto(1)
                    size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.se1TypeWriterBig3)
                    loopYCount2 = 6 + (88 - (size1.Width / 2))
                End If
                If loopYCount2 > 0 And size1.Width < 80 Then
                    startX = loopYCount2
                Else
                    loopYCount2 = 0
                    mystr = proto(0)
                    size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.se1TypeWriterBig3)
                    startX = 6 + (44 - (size1.Width / 2))
                End If
                If loopYCount2 > 0 Then
                    loopYCount2 = 1
                End If

                startX = 6 + (46 - (size1.Width / 2))
                ' Line one is drawn at y -2 and any second line at y 8; a title that fits on one
                ' line sits at y 3.
                DrawMod.DrawTextColouredConsole(myGraphicsObjectForBMP, mystr, game.se1TypeWriterBig3, startX, 0 - 2, tempColor1)

                mystr = ""
                For i As Integer = 1 + loopYCount2 To proto.GetUpperBound(0)
                    If i > 1 Then
                        mystr = mystr & " " 'add BLANK for each but the first row
                    End If
                    mystr = mystr & proto(i)
                Next
                If mystr.Length > 0 Then
                    loopY = 1
                    size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.se1TypeWriterBig3)
                    startX = 6 + (46 - (size1.Width / 2))
                    DrawMod.DrawTextColouredConsole(myGraphicsObjectForBMP, mystr, game.se1TypeWriterBig3, startX, 8, tempColor1)
                End If
            Else
                startX = 6 + (46 - (size1.Width / 2))
                DrawMod.DrawTextColouredConsole(myGraphicsObjectForBMP, mystr, game.se1TypeWriterBig3, startX, 0 + 3, tempColor1)
            End If

            'show PP cost
            If tCardId < 1 Then
                ' The cost text follows the same rules as size 1. It is centred as 58 + 25 -
                ' width/2 - 3, moved 5 left for priced cards, and its icon goes at y 85 about 9
                ' pixels past the text width.
                mystr = game.Data.ActionCardObj(nr).PPCost.ToString
                If game.Data.ActionCardObj(nr).PPCost = -1 Then
                    mystr = "N/A"
                End If
                If game.Data.ActionCardObj(nr).PPCost = 0 Then
                    mystr = "FREE"
                    If game.Data.ActionCardObj(nr).customCostType > -1 And game.Data.ActionCardObj(nr).customCostQty > 0 Then
                        mystr = game.Data.ActionCardObj(nr).customCostQty.ToString
                    End If
                End If
                size1 = myGraphicsObjectForBMP.MeasureString(mystr, game.shadowFontConsole)
                startX = 58 + (25 - (size1.Width / 2)) - 3
                If game.Data.ActionCardObj(nr).PPCost > 0 Or game.Data.ActionCardObj(nr).customCostQty > 0 Then
                    startX -= 5
                End If

                DrawMod.DrawTextColouredConsole(myGraphicsObjectForBMP, mystr, game.shadowFontConsole, startX, 87, tempColor1)
                startX += size1.Width - 10
                If game.Data.ActionCardObj(nr).PPCost > 0 Or game.Data.ActionCardObj(nr).customCostQty > 0 Then

                    If game.Data.ActionCardObj(nr).customCostType = 1 Then
                        fp_id = game.EventRelatedObj.GetEventPicSlotFor(0, "", "fp")
                        Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(fp_id), 0)
                        DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, startX + 1, 85)
                    Else
                        fp_id = game.EventRelatedObj.GetEventPicSlotFor(0, "", "pp")
                        Dim tempImage As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(fp_id), 0)
                        DrawMod.DrawSimple(myGraphicsObjectForBMP, tempImage, startX + 1, 85)
                    End If

                End If
            End If

            mystr = reftext
            ' The body is measured first, then centred in a 27-pixel band. fp_id is reused to hold
            ' the offset max(0, (27 - HeightUsed)/2), so 17 used gives 5, and the final area is
            ' painted at y 103 plus that offset.
            Dim area1 As New TextAreaClass(game, 150, 3, game.shadowFontConsole3, "", False, mystr, tempColor2, 0, 8, myBmp, -18, 103 + fp_id, True, True, 0, True)
            fp_id = 0
            fp_id = Math.Max(0, ((27 - area1.HeightUsed()) / 2))
            area1 = New TextAreaClass(game, 150, 3, game.shadowFontConsole3, "", False, mystr, tempColor2, 0, 8, myBmp, -18, 103 + fp_id, True, True, 0, True)
            Dim myBmpAreaPaint As Bitmap = area1.Paint()
            DrawMod.DrawSimple(myGraphicsObjectForBMP, myBmpAreaPaint, -18, 103 + fp_id)

            If Shaded = True Then
                'no shade for cards in Playground
            End If

        ElseIf size = 3 Then
            ' Size 3 draws no text or pictures here, only three translucent blocks; the smallest
            ' is tinted with tempColorFont.
            DrawMod.DrawBlock(myGraphicsObjectForBMP, 3, 25, 25, 1, 0, 0, 0, 195)
            DrawMod.DrawBlock(myGraphicsObjectForBMP, 3, 29, 18, 1, 0, 0, 0, 185)

            DrawMod.DrawBlock(myGraphicsObjectForBMP, 3, 3, 16, 1, tempColorFont.R, tempColorFont.G, tempColorFont.B, 200)
        End If
        ' Only the Graphics is released here; myBmp goes to the caller, who is responsible for
        ' disposing it.
        If Not IsNothing(myGraphicsObjectForBMP) Then
            myGraphicsObjectForBMP.Dispose()
            myGraphicsObjectForBMP = Nothing
        End If

        Return myBmp
    End Function

#End Region

End Class
