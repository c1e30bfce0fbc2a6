' Builds a character portrait as a 100x140 bitmap by stacking layers, then returns it as is or
' scaled to w by h with an optional relation bar and faction symbol. Character attributes come
' from the "SE_Data" string lists: either one character's row, or, for group portraits, a weighted
' random pick from a table of layer frames. Random generators are seeded from charId, the game ID
' and related values, so a character renders the same way each time. The background goes on one
' canvas and the layers on another, and the two are merged at the start of the fifth layer pass.
' The body or uniform sheet and the emblem icons are drawn after that. Each call returns a newly
' created bitmap and disposes its other canvases and graphics objects.
Option Strict Off
Option Explicit On
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' w and h set the output size, and only 100x140 without a relation bar skips rescaling. An
    ''' optional argument left at -1 counts as unset. isPeoplePortraitGroup &gt; 0 takes the layers
    ''' from a group table instead of from charId's own columns. relChange = -999 asks for a black
    ''' fill in place of a background. sfNr, fromUnr and isUniformEventPic pick unit-related
    ''' colouring and a uniform sheet.
    ''' </summary>
    Function DrawLeaderPortrait(ByVal charId As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal showRelation As Boolean = False, Optional ByVal relChange As Integer = 0, Optional ByVal isPeoplePortraitGroup As Integer = -1, Optional ByVal isPeopleId As Integer = -1, Optional ByVal isPeopleType As Integer = -1, Optional ByVal isRegId As Integer = -1, Optional ByVal isAllowHair As Integer = -1, Optional ByVal isUniformEventPic As Integer = -1, Optional ByVal sfNr As Integer = -1, Optional ByVal transBG As Boolean = False, Optional ByVal neverNewGfx As Boolean = False, Optional ByVal fromUnr As Integer = -1) As Bitmap
        Dim thirdpartyId, hairNr, hairColorId, cultureGroup, eyeNr, inFrontHalf, relationValue, altCultureGroup As Integer
        Dim emotionId As Integer
        Dim portraitGfxFile As String
        Dim getStringListId As String
        Dim getStringListFaction, getStringListRegime, getStringListPeoplePortraits, getStringListPortraitFrontHairBack As Integer
        Dim getStringListPortraitRace, getStringListPortraitEmotions, getStringListHair As Integer
        Dim getStringListPortraitEyes, getStringListPortraitHairColor As Integer
        Dim factionId, casteId, regimeId As Integer
        Dim renderEmotion, renderHairColorIndex, ageInterval, groupGfxPortraitUniqueNr As Integer
        Dim go As Random
        Dim go2 As Random
        Dim go3 As Random
        Dim bml As Bitmap
        Dim bm As Bitmap
        Dim bmp As Bitmap
        Dim bmtmp As Bitmap
        Dim bmptmp As Bitmap
        Dim s As System.IO.FileStream
        Dim g As Graphics
        Dim g2 As Graphics
        Dim ARREhair, personalARREhair As Integer
        Dim na As Integer
        Dim isARREAnimation As Boolean
        Dim gfxFound As Boolean
        Dim alpha2Right As Single
        Dim alpha2Left As Single
        Dim alpha1 As Single
        Dim indx, rowNr, factionLeaderId As Integer
        Dim gfxSetHair As Integer
        Dim renderHairNr, renderFrameNr As Integer
        Dim CS As SimpleList
        Dim selNr As Integer
        Dim x, y As Integer
        Dim picNr, picHeight, frameH, frameCount, destY, frameHeight As Integer
        Dim showHairInBackHairGroup As Integer
        Dim renderTransitionFromFrontToBack, renderTransitionFromBackToFront As Single
        Dim gfxScaleRatio As Single
        Dim groupGfxPortraitUniqueNrRanInt As Integer
        Dim rc, rg, picColumns As Integer
        Dim isUniformEventNumberAxes As Boolean
        Dim tt As Boolean
        Dim gg, t, sfi As Integer
        Dim FCR, FCG, FCB As Single
        Dim bodyType As Integer
        Dim isPortraitPerson As Boolean
        Dim charCivilianGroupId As Integer
        Dim historicalCivilianId As Integer
        Dim iconPicNr, iconCol As Integer
        Dim getFactionId As Integer
        Dim factionCol1, factionCol2, factionCol3, factionColorRB, factionColorGB As System.Drawing.Color
        Dim strSize As SizeF
        Dim w39 As Integer
        ' The newer renderer is used only when the game enables it, charId is positive, the caller
        ' did not forbid it and no sfNr was given. Even then, charId's row must have a positive id
        ' in column 63. fromUnr is not passed on, and neverNewGfx is passed as False.
        If game.HandyFunctionsObj.useNewGfxPortrait() = True And charId > 0 And neverNewGfx = False And sfNr = -1 Then
            ' This is the same list (ID 196) that is later held in getStringListRegime, and each
            ' character's data sits in the row keyed by charId in column 0.
            Dim lr As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0)) 'people
            Dim idx As Integer = Val(game.Data.StringListObj(lr).GetData(0, charId, 63)) 'new gfx id
            If idx > 0 Then
                Return DrawLeaderPortrait_NewGfx(charId, w, h, showRelation, relChange, isPeoplePortraitGroup, isPeopleId, isPeopleType, isRegId, isAllowHair, isUniformEventPic, sfNr, transBG, False)
            End If
        End If

        getStringListId = "SE_Data"
        ' Each list index is resolved once here and reused by the lookups below.
        ' GetData(keyColumn, keyValue, returnColumn) finds a row by its key and returns one column
        ' as text, which Val turns into a number.
        getStringListFaction = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(getStringListId, 200, 0, 0))
        getStringListRegime = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(getStringListId, 196, 0, 0)) 'people
        getStringListPeoplePortraits = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(getStringListId, 437, 0, 0)) 'people portraits
        getStringListPortraitFrontHairBack = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(getStringListId, 438, 0, 0))
        getStringListPortraitRace = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(getStringListId, 310, 0, 0))
        getStringListPortraitEmotions = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(getStringListId, 306, 0, 0))
        getStringListHair = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(getStringListId, 143, 0, 0))


        ' These per-character fields are read only for a single-character portrait. In group mode
        ' they keep the Integer default of 0, so inFrontHalf, hairNr, hairColorId and
        ' relationValue are all 0 there.
        If isPeoplePortraitGroup < 1 Then
            thirdpartyId = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, 16))
            hairNr = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, 13))
            hairColorId = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, 14)) 'haircolorid
            cultureGroup = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, 5)) 'culture
            eyeNr = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, 6))
            inFrontHalf = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, 15)) 'portrait is inFronthalf
            relationValue = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, 20))
            altCultureGroup = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, 26))
        End If
        ' emotionId and the shadow file name are read from charId's row even in group mode.
        ' emotionId = 1 switches on several tinting variants further down.
        emotionId = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, 8)) 'emotion
        portraitGfxFile = game.Data.StringListObj(getStringListRegime).GetData(0, charId, 12) 'shadow graphics file
        ' Column 26 is used as the culture only when column 5 gives nothing positive, and a
        ' non-negative isRegId overrides both.
        If cultureGroup < 1 And altCultureGroup > 0 Then cultureGroup = altCultureGroup
        If isRegId > -1 Then cultureGroup = isRegId 'hack to make use of charId but with the regimeId as cultureGroup to get the bg colors
        ' Chain of lookups: the culture row in list 143 gives casteId (column 2), and that row in
        ' list 306 gives regimeId (column 1). regimeId is later the row key in list 310 for the
        ' body sheet.
        factionId = game.HandyFunctionsObj.GetRegimeByID(cultureGroup)
        casteId = Val(game.Data.StringListObj(getStringListHair).GetData(0, cultureGroup, 2))
        regimeId = Val(game.Data.StringListObj(getStringListPortraitEmotions).GetData(0, casteId, 1))
        ' renderEmotion is the number of rounds since the value in column 16. Dividing by 6 and
        ' storing the result in an Integer rounds to even on halves: 39 rounds gives 6.5 and
        ' becomes 6, while 45 rounds gives 7.5 and becomes 8. The thresholds 15, 25, 33, 40, 50,
        ' 60 and 65 below are compared against this index.
        renderEmotion = game.Data.Round - thirdpartyId
        renderHairColorIndex = renderEmotion / 6
        ' go and go2 are seeded only by charId, so reordering or adding Next calls on either
        ' generator changes the look of every existing character.
        go = New Random(charId)
        go2 = New Random(charId * 442)
        ' Next(1, 3) yields 1 or 2, which decides which of the layer passes 2 and 3 switches
        ' variant first.
        ageInterval = go.Next(1, 3)
        groupGfxPortraitUniqueNr = go.Next(30, 60)
        ' With draws in 0..99, about 39% of characters get 0, which lets any positive index hide
        ' the fifth layer. About 30% get 999, which never hides it, and the rest keep a threshold
        ' between 30 and 59.
        If go.Next(0, 100) > 60 Then
            groupGfxPortraitUniqueNr = 0
        Else
            If go.Next(0, 100) > 50 Then
                groupGfxPortraitUniqueNr = 999
            End If
        End If

        ' Group portraits replace the round-based index with a fixed value per isPeopleType (30 by
        ' default). The hide threshold becomes 50, or 10 when hair is not allowed, and ageInterval
        ' becomes 2. The go draws above have already been consumed, so the later go2 draws are
        ' unaffected.
        If isPeoplePortraitGroup > 0 Then
            renderHairColorIndex = 30
            If isPeopleType = 1 Then renderHairColorIndex = 18
            If isPeopleType = 2 Then renderHairColorIndex = 32
            If isPeopleType = 3 Then renderHairColorIndex = 50
            If isPeopleType = 4 Then renderHairColorIndex = 60
            If isPeopleType = 12 Then renderHairColorIndex = 32
            If isPeopleType = 13 Then renderHairColorIndex = 50
            If isPeopleType = 14 Then renderHairColorIndex = 60
            groupGfxPortraitUniqueNr = 50
            If isAllowHair < 1 Then groupGfxPortraitUniqueNr = 10
            ageInterval = 2
        End If
        ' bml is the layer canvas drawn through g2 and is the bitmap finally returned or scaled.
        ' bm holds the background drawn through g. Both use premultiplied ARGB at the DrawMod DPI.
        bml = New Bitmap(100, 140, Drawing.Imaging.PixelFormat.Format32bppPArgb)
        bml.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g2 = Graphics.FromImage(bml)
        g2.Clear(Color.Transparent)
        bm = New Bitmap(100, 140, Drawing.Imaging.PixelFormat.Format32bppPArgb)
        bm.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g = Graphics.FromImage(bm)
        ARREhair = 0
        personalARREhair = 0
        ' The historical unit's variable 13 names a faction row used later to tint the uniform. It
        ' is also scaled by GameID/1000 into a seed offset: ARREhair 3 with GameID 2500 gives 7.5,
        ' which CInt rounds to 8.
        If fromUnr > -1 Then
            na = game.Data.HistoricalUnitObj(game.Data.UnitObj(fromUnr).Historical).GiveHisVarValue(13)
            If na > 0 Then ARREhair = na
            personalARREhair = CInt(ARREhair * (game.Data.GameID / 1000))
        End If
        ' 9999 marks a uniform-only portrait. Being above 0, it sends the layer loop down the
        ' group path and lets the uniform block run even when no layer is found.
        If isUniformEventPic > 0 AndAlso isPeoplePortraitGroup < 1 Then isPeoplePortraitGroup = 9999
        isARREAnimation = False

        'render shadow layer - optional
        If portraitGfxFile.Length > 3 Then
            s = New System.IO.FileStream(game.AppPath & "graphics/shadow/portraits/" & portraitGfxFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            ' The stream is closed only after the image has been drawn, because an Image created
            ' by FromStream needs its stream for as long as it is used. A shadow file skips the
            ' background, every layer and the body sheet, so only the emblem overlays and the
            ' rescaling apply to it.
            bmp = Drawing.Image.FromStream(s)
            bmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            DrawMod.DrawSimple(g2, bmp, 0, 0)
            s.Close()
            s.Dispose()
            s = Nothing
            bmp.Dispose()
            bmp = Nothing
            isARREAnimation = True
        End If

        If Not isARREAnimation Then
            ' The background branches are tried in order and only the first match draws. Group
            ' portraits and transBG get transparency, emotion 1 gets a tinted background, -999
            ' gets black, a foreign faction gets its colours, and a character with a faction row
            ' in column 13 gets a glow.
            If isPeoplePortraitGroup > 0 Or transBG = True Then
                g.Clear(System.Drawing.Color.Transparent)
            ElseIf emotionId = 1 Then
                ' Row lookup: in list 550, the row whose column 1 is "leader" and column 2 is
                ' charId gives a key in column 0. That key is then found in column 0 of list 252,
                ' whose columns 7 to 9 hold the tint when the data's Designer value is at least
                ' 151.
                getStringListPortraitEyes = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 550, 0, 0))
                getStringListPortraitHairColor = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
                indx = Val(game.Data.StringListObj(getStringListPortraitEyes).GetData2(1, "leader", 2, charId, 0))
                rowNr = game.Data.StringListObj(getStringListPortraitHairColor).FindRow(0, indx)
                If rowNr > -1 And CInt(game.Data.Designer) >= 151 Then
                    alpha2Left = Val(game.Data.StringListObj(getStringListPortraitHairColor).Data(rowNr, 7)) / 255
                    alpha2Right = Val(game.Data.StringListObj(getStringListPortraitHairColor).Data(rowNr, 8)) / 255
                    alpha1 = Val(game.Data.StringListObj(getStringListPortraitHairColor).Data(rowNr, 9)) / 255
                Else
                    ' Fallback tint: Next(64, 127) gives 64..126, so each channel is about
                    ' 0.5..0.98 plus an offset. Draw then receives values of -1 + alpha, roughly
                    ' -0.25..0.23 for the left channel. These draws shift every later go2 value,
                    ' so this branch changes the random choices made in the layer passes.
                    alpha2Left = (go2.Next(64, 127) / 128) + 0.25
                    alpha2Right = (go2.Next(64, 127) / 128) + 0.35
                    alpha1 = (go2.Next(64, 127) / 128) + 0.25
                End If
                DrawMod.Draw(g, BitmapStore.GetBitmap(DrawMod.TGame.SE1_PORTRAITBACKGROUND, 0), 0, 0, -1 + alpha2Left, -1 + alpha2Right, -1 + alpha1, go2.Next(50, 100) / 100)
            ElseIf relChange = -999 Then
                ' The black fill goes onto the layer canvas, not the background. Resetting
                ' relChange stops the sentinel from being shown as a relation change.
                DrawMod.DrawBlock(g2, 0, 0, w, h, 0, 0, 0, 255)
                relChange = 0
            ElseIf factionId <> game.Data.Turn Then
                'other faction than player render faction symbol over grey tone
                If factionId > -1 Then
                    ' Regime colours are scaled to 0..1 and passed as -1 + value, so pure red
                    ' (255, 0, 0) gives offsets 0, -1 and -1. The symbol is then laid over the
                    ' whole 140 px height at 12% opacity, shifted 20 px left.
                    alpha2Left = game.Data.RegimeObj(factionId).Red / 255
                    alpha2Right = game.Data.RegimeObj(factionId).Green / 255
                    alpha1 = game.Data.RegimeObj(factionId).Blue / 255
                    DrawMod.Draw(g, BitmapStore.GetBitmap(DrawMod.TGame.SE1_PORTRAITBACKGROUND, 0), 0, 0, -1 + alpha2Left, -1 + alpha2Right, -1 + alpha1, 1)
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(game.Data.RegimeObj(factionId).SymbolSpriteNr, 0), -20, 0, 140, 140, BitmapStore.GetWidth(game.Data.RegimeObj(factionId).SymbolSpriteNr, 0), BitmapStore.Getheight(game.Data.RegimeObj(factionId).SymbolSpriteNr, 0), 1, 1, 1, 0.12)
                Else
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(DrawMod.TGame.SE1_PORTRAITBACKGROUND, 0), 0, 0)
                End If
            ElseIf hairNr > 0 Then
                'render glowing leader background
                alpha2Left = Val(game.Data.StringListObj(getStringListFaction).GetData(0, hairNr, 7)) / 512 + 0.5
                ' Dividing by 512 and adding 0.5 maps a 0..255 colour to 0.5..~1.0. With the +0.25
                ' - 1 offset in the draw call, the range becomes -0.25..~0.25; for example 255
                ' gives about 0.248.
                alpha2Right = Val(game.Data.StringListObj(getStringListFaction).GetData(0, hairNr, 8)) / 512 + 0.5
                alpha1 = Val(game.Data.StringListObj(getStringListFaction).GetData(0, hairNr, 9)) / 512 + 0.5
                factionLeaderId = Val(game.Data.StringListObj(getStringListFaction).GetData(0, hairNr, 6)) 'faction leader id
                ' Column 6 of the faction row holds its leader's id, and a match selects the
                ' leader background image.
                If factionLeaderId = charId Then
                    ' character is the faction leader
                    DrawMod.Draw(g, BitmapStore.GetBitmap(DrawMod.TGame.SE1_PORTRAITBACKGROUNDFACTIONLEADER, 0), 0, 0, -1 + 0.25 + alpha2Left, -1 + 0.25 + alpha2Right, -1 + 0.25 + alpha1, 1)
                Else
                    DrawMod.Draw(g, BitmapStore.GetBitmap(DrawMod.TGame.SE1_PORTRAITBACKGROUND, 0), 0, 0, -1 + 0.25 + alpha2Left, -1 + 0.25 + alpha2Right, -1 + 0.25 + alpha1, 1)
                End If
            Else
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(DrawMod.TGame.SE1_PORTRAITBACKGROUND, 0), 0, 0)
            End If

        End If


        gfxFound = False
        If Not isARREAnimation Then
            ' There are five layer passes, back to front. Each pass reads a layer-id and frame
            ' column pair: 61/62, then 59/60, 57/58, 55/56 and 53/54. In group mode the pass
            ' number is also matched against column 2 of list 438.
            For na = 1 To 5
                If na = 1 Then
                    gfxSetHair = 61
                End If
                If na = 2 Then
                    gfxSetHair = 59
                End If
                If na = 3 Then
                    gfxSetHair = 57
                End If
                If na = 4 Then
                    gfxSetHair = 55
                End If
                If na = 5 Then
                    gfxSetHair = 53
                End If
                If isPeoplePortraitGroup < 1 Then
                    ' Column gfxSetHair gives the layer row in list 438, and the next column gives
                    ' its 0-based frame.
                    renderHairNr = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, gfxSetHair))
                    renderFrameNr = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, gfxSetHair + 1))
                Else
                    ' This builds a weighted list of every frame of every layer row in list 438
                    ' for this group and pass. Frames are stacked vertically with a 1 px gap, so a
                    ' 421 px sheet with frameH 139 gives Int(421 / 140) = 3 frames. Each frame has
                    ' weight 10, Data1 holds the row id from column 0 and Data2 holds the 1-based
                    ' frame.
                    CS = New SimpleList
                    For x = 0 To game.Data.StringListObj(getStringListPortraitFrontHairBack).Length
                        If CInt(Val(game.Data.StringListObj(getStringListPortraitFrontHairBack).Data(x, 1))) = isPeoplePortraitGroup Then
                            If CInt(Val(game.Data.StringListObj(getStringListPortraitFrontHairBack).Data(x, 2))) = na Then
                                picNr = Val(game.Data.StringListObj(getStringListPortraitFrontHairBack).Data(x, 3))
                                frameH = Val(game.Data.StringListObj(getStringListPortraitFrontHairBack).Data(x, 5))
                                picHeight = BitmapStore.Getheight(game.Data.EventPicNr(picNr), 0)
                                frameCount = Int(picHeight / (frameH + 1))
                                For y = 1 To frameCount
                                    CS.Add(CInt(Val(game.Data.StringListObj(getStringListPortraitFrontHairBack).Data(x, 0))) * 10 + y, 10, CInt(Val(game.Data.StringListObj(getStringListPortraitFrontHairBack).Data(x, 0))), y, 0, 0, 0, True, False)
                                Next
                            End If
                        End If
                    Next
                    If na = 4 Then
                        ' The seed combines the person, the game ID times the pass and the unit
                        ' offset, so one person in one game always gets the same pick while each
                        ' pass picks independently. Pass 4 is keyed by isRegId instead, so it
                        ' comes out the same for every person sharing that value and the other
                        ' seed terms.
                        selNr = CS.GetRandomSlotbasedOnWeightWithSeed(isRegId + (game.Data.GameID * na) + personalARREhair)
                    Else
                        selNr = CS.GetRandomSlotbasedOnWeightWithSeed(isPeopleId + (game.Data.GameID * na) + personalARREhair)
                    End If
                    If selNr > -1 Then
                        renderHairNr = CS.Data1(selNr)
                        ' Data2 is 1-based and the drawing code expects a 0-based frame.
                        renderFrameNr = CS.Data2(selNr) - 1
                    End If
                End If


                'render face
                If renderHairNr > 0 Then
                    ' The layer row gives the sheet (column 3), the target y (column 4) and the
                    ' frame height (column 5). Each frame has two 100 px variants: a left one at x
                    ' 0 and a right one at x 101, both at y (frameHeight + 1) * frame.
                    ' renderTransitionFromFrontToBack weights the left variant and
                    ' renderTransitionFromBackToFront weights the right one.
                    selNr = Val(game.Data.StringListObj(getStringListPortraitFrontHairBack).GetData(0, renderHairNr, 1))
                    picHeight = Val(game.Data.StringListObj(getStringListPortraitFrontHairBack).GetData(0, renderHairNr, 2))
                    picNr = Val(game.Data.StringListObj(getStringListPortraitFrontHairBack).GetData(0, renderHairNr, 3))
                    destY = Val(game.Data.StringListObj(getStringListPortraitFrontHairBack).GetData(0, renderHairNr, 4))
                    frameHeight = Val(game.Data.StringListObj(getStringListPortraitFrontHairBack).GetData(0, renderHairNr, 5))
                    showHairInBackHairGroup = 0
                    renderTransitionFromFrontToBack = 1
                    renderTransitionFromBackToFront = 0
                    ' Passes 2 and 3 switch fully to the right variant once the index passes 25 or
                    ' 33. With ageInterval 1, pass 2 switches above 25 and pass 3 above 33; with
                    ' ageInterval 2 the two passes swap thresholds.
                    If renderHairColorIndex > 25 And na = 2 And ageInterval = 1 Then
                        renderTransitionFromFrontToBack = 0
                        renderTransitionFromBackToFront = 1
                    End If
                    If renderHairColorIndex > 33 And na = 3 And ageInterval = 1 Then
                        renderTransitionFromFrontToBack = 0
                        renderTransitionFromBackToFront = 1
                    End If
                    If renderHairColorIndex > 25 And na = 3 And ageInterval = 2 Then
                        renderTransitionFromFrontToBack = 0
                        renderTransitionFromBackToFront = 1
                    End If
                    If renderHairColorIndex > 33 And na = 2 And ageInterval = 2 Then
                        renderTransitionFromFrontToBack = 0
                        renderTransitionFromBackToFront = 1
                    End If
                    ' In pass 4 the right variant fades in over the left between 40 and 65: index
                    ' 50 gives (50 - 40) / 25 = 0.4 with the left still at full weight. From 65
                    ' only the right variant is drawn.
                    If na = 4 And renderHairColorIndex > 40 And renderHairColorIndex < 65 Then
                        renderTransitionFromBackToFront = (renderHairColorIndex - 40) / 25
                    Else
                        If na = 4 And renderHairColorIndex >= 65 Then
                            renderTransitionFromBackToFront = 1
                            renderTransitionFromFrontToBack = 0
                        End If
                    End If
                End If

                ' The condition reduces to na = 5, so this merge runs at the start of pass 5 even
                ' when that pass has no layer. Layers 1 to 4 are drawn over the background, the
                ' result is copied back onto bml, and the fifth layer then goes on top.
                If (renderHairNr > 0 Or na = 5) AndAlso na = 5 Then
                    gfxScaleRatio = 1
                    ' The DrawSaturized factor falls from 1.35 toward 1 across indexes 15..39
                    ' (index 20 gives 1.28) and shrinks by 1/200 per step from 50 (index 70 gives
                    ' 0.9). Any value below 0.9 becomes 0.8. Indexes under 15 and from 40 to 49
                    ' keep 1, which uses a plain copy.
                    If renderHairColorIndex >= 15 And renderHairColorIndex < 40 Then
                        gfxScaleRatio = 1.35 - 0.35 * ((renderHairColorIndex - 15) / 25)
                    ElseIf renderHairColorIndex >= 50 Then
                        gfxScaleRatio = 1 - ((renderHairColorIndex - 50) / 200)
                        If gfxScaleRatio < 0.9 Then gfxScaleRatio = 0.8
                    End If
                    If gfxScaleRatio <> 1 Then
                        DrawMod.DrawSaturized(g, bml, 0, 0, gfxScaleRatio)
                    Else
                        DrawMod.DrawSimple(g, bml, 0, 0)
                    End If
                    DrawMod.DrawSimple(g2, bm, 0, 0)
                End If

                'render faces
                If renderHairNr > 0 Then
                    ' And binds tighter than Or here: the branch applies to (inFrontHalf = 1 with
                    ' ageInterval 1) or to a group portrait without hair. In it, pass 5 draws
                    ' neither variant once the index exceeds the threshold chosen earlier;
                    ' otherwise pass 5 fades the right variant in between 50 and 65, so index 56
                    ' gives 0.4.
                    If inFrontHalf = 1 And ageInterval = 1 Or (isPeoplePortraitGroup > 0 And isAllowHair < 1) Then
                        If na = 5 And renderHairColorIndex > groupGfxPortraitUniqueNr Then
                            renderTransitionFromBackToFront = 0
                            renderTransitionFromFrontToBack = 0
                        End If
                    Else
                        If na = 5 And renderHairColorIndex > 50 And renderHairColorIndex < 65 Then
                            renderTransitionFromBackToFront = (renderHairColorIndex - 50) / 15
                        Else
                            If na = 5 And renderHairColorIndex >= 65 Then
                                renderTransitionFromBackToFront = 1
                                renderTransitionFromFrontToBack = 0
                            End If
                        End If
                    End If

                    ' One go2 draw is made for every pass that has a layer, so the number of
                    ' layers found shifts all later go2 results.
                    groupGfxPortraitUniqueNrRanInt = go2.Next(0, 100)

                    If emotionId = 1 And na = 5 And groupGfxPortraitUniqueNrRanInt < 50 Then
                        renderTransitionFromBackToFront = 1
                        renderTransitionFromFrontToBack = 0
                    End If
                    ' In pass 1 the right variant's weight grows with the index while the left
                    ' stays full: index 30 gives 30 / 60 = 0.5. From 60 only the right variant
                    ' remains.
                    If na = 1 And renderHairColorIndex < 60 Then
                        renderTransitionFromBackToFront = renderHairColorIndex / 60
                    ElseIf na = 1 And renderHairColorIndex >= 60 Then
                        renderTransitionFromBackToFront = 1
                        renderTransitionFromFrontToBack = 0
                    End If

                    ' For emotion 1, half of the rolls draw only the right variant of pass 1 and
                    ' skip the weighted drawing below.
                    If emotionId = 1 And na = 1 And groupGfxPortraitUniqueNrRanInt < 50 Then
                        renderTransitionFromBackToFront = 1
                        renderTransitionFromFrontToBack = 0
                        bmptmp = BitmapStore.GetBitmap(game.Data.EventPicNr(picNr), 0)
                        DrawMod.DrawSimplePart2(g2, bmptmp, New Rectangle(101, (frameHeight + 1) * renderFrameNr, 100, frameHeight), New Rectangle(0, destY, 100, frameHeight))
                    Else

                        ' A weight of 1 is drawn plainly, a weight between 0 and 1 goes to the
                        ' coloured draw as its last argument, and 0 draws nothing. The left
                        ' variant always goes first, so the right one ends up on top.
                        If renderTransitionFromFrontToBack = 1 Then
                            bmptmp = BitmapStore.GetBitmap(game.Data.EventPicNr(picNr), 0)
                            DrawMod.DrawSimplePart2(g2, bmptmp, New Rectangle(0, (frameHeight + 1) * renderFrameNr, 100, frameHeight), New Rectangle(0, destY, 100, frameHeight))
                        ElseIf renderTransitionFromFrontToBack > 0 Then
                            bmptmp = BitmapStore.GetBitmap(game.Data.EventPicNr(picNr), 0)
                            DrawMod.DrawSimplePart2Coloured(g2, bmptmp, New Rectangle(0, (frameHeight + 1) * renderFrameNr, 100, frameHeight), New Rectangle(0, destY, 100, frameHeight), 0, 0, 0, renderTransitionFromFrontToBack)
                        End If

                        If renderTransitionFromBackToFront = 1 Then
                            bmptmp = BitmapStore.GetBitmap(game.Data.EventPicNr(picNr), 0)
                            DrawMod.DrawSimplePart2(g2, bmptmp, New Rectangle(101, (frameHeight + 1) * renderFrameNr, 100, frameHeight), New Rectangle(0, destY, 100, frameHeight))
                        ElseIf renderTransitionFromBackToFront > 0 Then
                            bmptmp = BitmapStore.GetBitmap(game.Data.EventPicNr(picNr), 0)
                            DrawMod.DrawSimplePart2Coloured(g2, bmptmp, New Rectangle(101, (frameHeight + 1) * renderFrameNr, 100, frameHeight), New Rectangle(0, destY, 100, frameHeight), 0, 0, 0, renderTransitionFromBackToFront)
                        End If
                    End If
                    ' For emotion 1 the fifth layer can get an extra right-variant pass tinted
                    ' 0,1,1 at 5–29%, then, two times in three, a left-variant pass at 10–69%.
                    If emotionId = 1 And na = 5 And groupGfxPortraitUniqueNrRanInt < 50 Then
                        bmptmp = BitmapStore.GetBitmap(game.Data.EventPicNr(picNr), 0)
                        DrawMod.DrawSimplePart2ColouredNew(g2, bmptmp, New Rectangle(101, (frameHeight + 1) * renderFrameNr, 100, frameHeight), New Rectangle(0, destY, 100, frameHeight), 0, 1, 1, go2.Next(5, 30) / 100)
                        If go2.Next(0, 100) < 66 Then
                            bmptmp = BitmapStore.GetBitmap(game.Data.EventPicNr(picNr), 0)
                            DrawMod.DrawSimplePart2Coloured(g2, bmptmp, New Rectangle(0, (frameHeight + 1) * renderFrameNr, 100, frameHeight), New Rectangle(0, destY, 100, frameHeight), 0, 0, 0, go2.Next(10, 70) / 100)
                        End If
                    End If
                    ' The flag is set even when both weights were 0, because it records that a
                    ' layer row existed.
                    gfxFound = True
                End If
            Next na
        End If

        ' The body or uniform sheet is drawn over the layers only if some layer was found or the
        ' uniform sentinel is set. A uniform picture of 0 passes this check, though 0 did not
        ' trigger the sentinel.
        If Not isARREAnimation AndAlso (gfxFound Or isPeoplePortraitGroup = 9999) Then
            If isUniformEventPic > -1 Then
                ' Sheet columns are 100 px wide, one per people type: types 2/13 use column 1,
                ' 3/14 use column 2, and 4 uses column 3. If the sheet is too narrow, column 0 is
                ' used instead; for example, column 2 needs 300 px, so a 200 px sheet falls back.
                rc = 0 'pic
                If isPeopleType = 2 Then rc = 1
                If isPeopleType = 3 Then rc = 2
                If isPeopleType = 4 Then rc = 3
                If isPeopleType = 13 Then rc = 1
                If isPeopleType = 14 Then rc = 2
                isUniformEventNumberAxes = False
                picNr = isUniformEventPic
                ' Sheets at least 280 px tall carry a second 140 px band at y 140, which is tinted
                ' with faction colours as an overlay.
                If BitmapStore.Getheight(game.Data.EventPicNr(picNr), 0) >= 280 Then
                    isUniformEventNumberAxes = True
                End If
                picColumns = Int(BitmapStore.GetWidth(game.Data.EventPicNr(picNr), 0) / 100)
                rg = rc 'per column one group
                If BitmapStore.GetWidth(game.Data.EventPicNr(picNr), 0) < ((rg + 1) * 100) Then rc = 0 : rg = 0
                DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.Data.EventPicNr(picNr), 0), New Rectangle(rg * 100, 0, 100, 140), New Rectangle(0, 0, 100, 140))
                If isUniformEventNumberAxes And factionId > -1 Then
                    'optional coloring
                    alpha2Left = game.Data.RegimeObj(factionId).Red / 255
                    alpha2Right = game.Data.RegimeObj(factionId).Green / 255
                    alpha1 = game.Data.RegimeObj(factionId).Blue / 255
                    tt = False
                    ' The alternate regime colours apply when the SF type's theater is 2, or when
                    ' any unit whose SF list holds sfNr has a historical entry with TempVar1 = 1.
                    ' Finding those units means scanning every unit and every SF slot.
                    If sfNr > -1 Then
                        gg = game.Data.SFObj(sfNr).Type
                        If game.Data.SFTypeObj(gg).Theater = 2 Then tt = True
                        For t = 0 To game.Data.UnitCounter
                            For sfi = 0 To game.Data.UnitObj(t).SFCount
                                If game.Data.UnitObj(t).SFList(sfi) = sfNr Then
                                    If game.Data.UnitObj(t).Historical > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(t).Historical).TempVar1 = 1 Then tt = True
                                    End If
                                End If
                            Next
                        Next
                    End If
                    If tt = True Then
                        alpha2Left = game.Data.RegimeObj(factionId).Red2 / 255
                        alpha2Right = game.Data.RegimeObj(factionId).Green2 / 255
                        alpha1 = game.Data.RegimeObj(factionId).Blue2 / 255
                    End If
                    If ARREhair > 0 Then
                        getStringListFaction = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
                        ' The colour first moves 40% toward the faction row's colour, then becomes
                        ' that colour plus three quarters of the blend, clamped to 0..1. A channel
                        ' at 0.4 with a faction value of 0.2 goes to 0.32, then to 0.2 + 0.24 =
                        ' 0.44; a channel at 1 with a faction value of 1 reaches 1.75 and is
                        ' clamped to 1.
                        FCR = Val(DrawMod.TGame.Data.StringListObj(getStringListFaction).GetData(0, ARREhair, 7)) / 255
                        FCG = Val(DrawMod.TGame.Data.StringListObj(getStringListFaction).GetData(0, ARREhair, 8)) / 255
                        FCB = Val(DrawMod.TGame.Data.StringListObj(getStringListFaction).GetData(0, ARREhair, 9)) / 255
                        alpha2Left = alpha2Left + ((FCR - alpha2Left) * 0.4)
                        alpha2Right = alpha2Right + ((FCG - alpha2Right) * 0.4)
                        alpha1 = alpha1 + ((FCB - alpha1) * 0.4)
                        alpha2Left = FCR + (3 * alpha2Left / 4)
                        alpha2Right = FCG + (3 * alpha2Right / 4)
                        alpha1 = FCB + (3 * alpha1 / 4)
                        alpha2Left = System.Math.Max(0.0F, System.Math.Min(1.0F, alpha2Left))
                        alpha2Right = System.Math.Max(0.0F, System.Math.Min(1.0F, alpha2Right))
                        alpha1 = System.Math.Max(0.0F, System.Math.Min(1.0F, alpha1))
                    End If
                    ' Unlike the background draws, the mask is tinted with the raw 0..1 colour and
                    ' no -1 offset.
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.Data.EventPicNr(picNr), 0), New Rectangle(rg * 100, 140, 100, 140), New Rectangle(0, 0, 100, 140), (-0 + alpha2Left), (-0 + alpha2Right), (-0 + alpha1), 1)
                End If
            Else
                ' Column 6 picks the body column of list 310: 7 by default, 9 for values 3 and 4,
                ' and 8 for 5, 6 and 10.
                bodyType = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, 6))
                gfxSetHair = 7
                If bodyType = 3 Or bodyType = 4 Then gfxSetHair = 9
                If bodyType = 5 Or bodyType = 6 Or bodyType = 10 Then gfxSetHair = 8
                picNr = Val(game.Data.StringListObj(getStringListPortraitRace).GetData(0, regimeId, gfxSetHair))
                If picNr > 0 Then
                    isUniformEventNumberAxes = False
                    If BitmapStore.Getheight(game.Data.EventPicNr(picNr), 0) >= 280 Then
                        isUniformEventNumberAxes = True
                    End If
                    picColumns = Int(BitmapStore.GetWidth(game.Data.EventPicNr(picNr), 0) / 100)
                    rg = 0
                    ' A separate generator seeded by charId picks the sheet column, so the choice
                    ' stays stable however many go2 draws came before. A 300 px sheet gives 3
                    ' columns, and Next(1, 4) - 1 yields 0..2.
                    If picColumns > 1 Then
                        go3 = New Random(charId)
                        rg = go3.Next(1, picColumns + 1)
                        rg -= 1
                    End If
                    If emotionId = 1 Then
                        ' For emotion 1, two rolls in three tint the body either 0.8, 0.8, 1 or 1,
                        ' 1, 1 (half each), and the rest get 0, 1, 1.
                        If go2.Next(0, 100) < 66 Then
                            If go2.Next(0, 100) < 50 Then
                                alpha2Left = 0.8
                                alpha2Right = 0.8
                                alpha1 = 1.0
                            Else
                                alpha2Left = 1
                                alpha2Right = 1
                                alpha1 = 1.0
                            End If
                        Else
                            alpha2Left = 0
                            alpha2Right = 1
                            alpha1 = 1.0
                        End If
                        DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.Data.EventPicNr(picNr), 0), New Rectangle(rg * 100, 0, 100, 140), New Rectangle(0, 0, 100, 140), (-0.0 + alpha2Left), (-0.0 + alpha2Right), (-0.0 + alpha1), 1)
                    Else
                        DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.Data.EventPicNr(picNr), 0), New Rectangle(rg * 100, 0, 100, 140), New Rectangle(0, 0, 100, 140))
                    End If

                    If isUniformEventNumberAxes And factionId > -1 Then
                        'optional coloring
                        alpha2Left = game.Data.RegimeObj(factionId).Red / 255
                        alpha2Right = game.Data.RegimeObj(factionId).Green / 255
                        alpha1 = game.Data.RegimeObj(factionId).Blue / 255
                        isPortraitPerson = False
                        If charId > -1 Then
                            ' The alternate colours are used when column 6 is 3 and column 7 names
                            ' a historical unit found by ID whose TempVar1 is 1. A lookup result
                            ' of -1 leaves the regular colours.
                            charCivilianGroupId = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, 6))
                            historicalCivilianId = Val(game.Data.StringListObj(getStringListRegime).GetData(0, charId, 7))
                            If charCivilianGroupId = 3 And historicalCivilianId > 0 Then
                                historicalCivilianId = game.HandyFunctionsObj.GetHistoricalUnitByID(historicalCivilianId)
                                If historicalCivilianId > -1 Then
                                    If game.Data.HistoricalUnitObj(historicalCivilianId).TempVar1 = 1 Then
                                        isPortraitPerson = True
                                    End If
                                End If
                            End If
                        End If
                        If isPortraitPerson = True Then
                            alpha2Left = game.Data.RegimeObj(factionId).Red2 / 255
                            alpha2Right = game.Data.RegimeObj(factionId).Green2 / 255
                            alpha1 = game.Data.RegimeObj(factionId).Blue2 / 255
                        End If
                        DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.Data.EventPicNr(picNr), 0), New Rectangle(rg * 100, 140, 100, 140), New Rectangle(0, 0, 100, 140), (-0.0 + alpha2Left), (-0.0 + alpha2Right), (-0.0 + alpha1), 1)
                    End If
                End If
            End If
        End If

        ' The emblem is drawn only at native size for emotion 1. It uses the same list 550 and
        ' list 252 lookup as the background tint; column 5 is the picture and column 6 selects an
        ' 80x80 cell. The cell is scaled to 40x40 at the lower left at half opacity.
        If emotionId = 1 And w = 100 And h = 140 Then
            getStringListPortraitEyes = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 550, 0, 0))
            getStringListPortraitHairColor = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
            indx = Val(game.Data.StringListObj(getStringListPortraitEyes).GetData2(1, "leader", 2, charId, 0))
            rowNr = game.Data.StringListObj(getStringListPortraitHairColor).FindRow(0, indx)
            If rowNr > -1 And CInt(game.Data.Designer) >= 151 Then
                iconPicNr = Val(game.Data.StringListObj(getStringListPortraitHairColor).Data(rowNr, 5))
                If iconPicNr > 0 Then
                    iconPicNr = game.Data.EventPicNr(iconPicNr) 'file
                    iconCol = Val(game.Data.StringListObj(getStringListPortraitHairColor).Data(rowNr, 6))
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(iconPicNr, 0), New Rectangle(iconCol * 80, 0, 80, 80), New Rectangle(0, 100, 40, 40), 1.0, 1.0, 1.0, 0.5)
                End If
            End If
        End If
        ' hairColorId stores a list 252 key offset by 100000, so 100007 means key 7. It is nonzero
        ' only for single-character portraits, since group mode never reads it. The icon is drawn
        ' as 30x30 at 60% opacity with a "MTH" label.
        If hairColorId > 100000 And emotionId = 0 Then
            indx = hairColorId - 100000
            If indx > 0 Then
                getStringListPortraitEyes = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
                rc = game.Data.StringListObj(getStringListPortraitEyes).FindRow(0, indx)
                If rc > -1 And CInt(game.Data.Designer) >= 151 Then
                    iconPicNr = Val(game.Data.StringListObj(getStringListPortraitEyes).Data(rc, 5))
                    If iconPicNr > 0 Then
                        iconPicNr = game.Data.EventPicNr(iconPicNr) 'file
                        iconCol = Val(game.Data.StringListObj(getStringListPortraitEyes).Data(rc, 6))
                        DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(iconPicNr, 0), New Rectangle(iconCol * 80, 0, 80, 80), New Rectangle(0, 10, 30, 30), 1.0, 1.0, 1.0, 0.6)
                        DrawMod.DrawTextColouredBradatro(g2, "MTH", game.BradatroFont5, 0, 0, Color.FromArgb(170, 255, 255, 255), True)
                    End If
                End If
            End If
        End If

        ' bml is kept alive because it is either returned or scaled next. Everything else used for
        ' composing is released here.
        g2.Dispose()
        g2 = Nothing
        g.Dispose()
        g = Nothing
        bm.Dispose()
        bm = Nothing
        ' The relation bar is suppressed for group portraits, for charId below 1, and when
        ' relChange lies outside -100..100, including the -999 sentinel if it was not already
        ' cleared.
        If isPeoplePortraitGroup < 1 Then
            If relChange > 100 Or relChange < -100 Then
                showRelation = False
            ElseIf charId < 1 Then
                showRelation = False
            End If
        Else
            showRelation = False
        End If

        ' Only the unannotated native size returns the canvas itself. Every other case copies it
        ' into a new bitmap of size w by h and disposes the canvas.
        If w = 100 And h = 140 And showRelation = False Then
            Return bml
        Else

            bmtmp = New Bitmap(w, h, Drawing.Imaging.PixelFormat.Format32bppPArgb)
            bmtmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            g2 = Graphics.FromImage(bmtmp)
            DrawMod.DrawScaled(g2, bml, 0, 0, w, h, True)
            If showRelation = True Then
                'draw relation bars
                If factionId <> game.Data.Turn And factionId <> -1 Then
                    ' For a foreign faction, a nonzero relChange is used as the bar value, and a
                    ' zero relChange reads the stored relation instead. That lookup takes the row
                    ' of list 275 with the player regime id in column 0, the other id in column 1
                    ' and "relation" in column 2, and returns column 3. Clearing relChange
                    ' afterwards means the change label appears only for characters of the
                    ' player's faction or of none.
                    relationValue = relChange
                    If relChange = 0 Then
                        getFactionId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 275, 0, 0))
                        relationValue = Val(game.Data.StringListObj(getFactionId).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, game.Data.RegimeObj(factionId).id, 2, "relation", 3))
                    End If
                    relChange = 0
                End If
                ' Bar colour bands: 75 and up is green, 50 and up yellow, 25 and up blue, and
                ' lower values red, so 60 draws yellow.
                If relationValue >= 75 Then
                    factionCol1 = game.seColGreen
                ElseIf relationValue >= 50 Then
                    factionCol1 = game.seColYellow
                ElseIf relationValue >= 25 Then
                    factionCol1 = game.seColBlue
                Else
                    factionCol1 = game.seColRed
                End If
                ' The bar fades from a darkened to the base colour, and the number is drawn in a
                ' lighter colour moved halfway toward white. The change label colours are also
                ' halfway between white and green or red.
                factionCol2 = DrawMod.LightenColor(factionCol1, -150)
                factionCol3 = DrawMod.LightenColor(factionCol1, 75)

                factionColorRB = Color.FromArgb(255, (255 + game.seColGreen.R) / 2, (255 + game.seColGreen.G) / 2, (255 + game.seColGreen.B) / 2)
                factionColorGB = Color.FromArgb(255, (255 + game.seColRed.R) / 2, (255 + game.seColRed.G) / 2, (255 + game.seColRed.B) / 2)
                factionCol3 = Color.FromArgb(255, (255 + factionCol3.R) / 2, (255 + factionCol3.G) / 2, (255 + factionCol3.B) / 2)

                ' Portraits up to 110 px high get a 6 px bar and a small font; taller ones get an
                ' 8 px bar. The fill width is proportional to the relation: w 100 at value 60
                ' gives 94 * 0.6 = 56.4 px.
                If h <= 110 Then
                    DrawMod.DrawBlock(g2, 3, h - 12, w - 6, 6, 0, 0, 0, 128)
                    DrawMod.DrawBlockGradient(g2, 3, h - 12, (w - 6) * (relationValue / 100), 6, factionCol2, factionCol1)
                    DrawMod.DrawTextColouredConsole(g2, relationValue.ToString, game.BradatroFont7, 7, h - 16, Color.FromArgb(128, 0, 0, 0))
                    DrawMod.DrawTextColouredConsole(g2, relationValue.ToString, game.BradatroFont7, 6, h - 17, factionCol3)
                Else
                    DrawMod.DrawBlock(g2, 4, h - 16, w - 8, 8, 0, 0, 0, 128)
                    DrawMod.DrawBlockGradient(g2, 4, h - 16, (w - 8) * (relationValue / 100), 8, factionCol2, factionCol1)
                    DrawMod.DrawTextColouredConsole(g2, relationValue.ToString, game.BradatroFont16, 9, h - 20, Color.FromArgb(128, 0, 0, 0))
                    DrawMod.DrawTextColouredConsole(g2, relationValue.ToString, game.BradatroFont16, 8, h - 21, factionCol3)
                End If
                ' The change label is right-aligned 3 px from the edge using its measured width,
                ' with "+" added to gains, over a half-transparent block and a 1 px dark shadow.
                If relChange <> 0 Then
                    strSize = New SizeF
                    If relChange > 0 Then
                        strSize = g2.MeasureString("+" & relChange.ToString, game.BradatroFont16)
                        DrawMod.DrawBlock(g2, (w - (3 + strSize.Width)) + 1, h - 18, strSize.Width + 2, 14, 0, 0, 0, 128)
                        DrawMod.DrawTextColouredConsole(g2, "+" & relChange.ToString, game.BradatroFont16, (w - (3 + strSize.Width)) + 1, h - 17, Color.FromArgb(128, 0, 0, 0))
                        DrawMod.DrawTextColouredConsole(g2, "+" & relChange.ToString, game.BradatroFont16, (w - (3 + strSize.Width)), h - 18, factionColorRB)
                    ElseIf relChange < 0 Then
                        strSize = g2.MeasureString(relChange.ToString, game.BradatroFont16)
                        DrawMod.DrawBlock(g2, (w - (3 + strSize.Width)) + 1, h - 18, strSize.Width + 2, 14, 0, 0, 0, 128)
                        DrawMod.DrawTextColouredConsole(g2, relChange.ToString, game.BradatroFont16, (w - (3 + strSize.Width)) + 1, h - 17, Color.FromArgb(128, 0, 0, 0))
                        DrawMod.DrawTextColouredConsole(g2, relChange.ToString, game.BradatroFont16, (w - (3 + strSize.Width)), h - 18, factionColorGB)
                    End If
                End If
            End If
            ' The faction symbol goes only on rescaled or annotated portraits of single characters
            ' from another faction with an index above 0. It fills a square of 40% of w at the
            ' bottom-right corner: w 80 gives 32 px at (48, h - 32).
            If factionId <> game.Data.Turn And isPeopleType = -1 Then
                If factionId > 0 Then
                    w39 = CInt(w * 0.4)
                    DrawMod.DrawScaledColorized(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(factionId).SymbolSpriteNr, 0), w - w39, h - w39, w39, w39, BitmapStore.GetWidth(game.Data.RegimeObj(factionId).SymbolSpriteNr, 0), BitmapStore.Getheight(game.Data.RegimeObj(factionId).SymbolSpriteNr, 0), 1, 1, 1, 0.6)
                End If
            End If
            g2.Dispose()
            g2 = Nothing

            ' The canvas has been copied into the scaled bitmap, so only the copy is returned.
            bml.Dispose()
            bml = Nothing

            Return bmtmp

        End If


    End Function

End Class
