' Renders parts of the game screen from sprite sheets in BitmapStore. It draws cliff edge overlays
' on one height-map hex, the top frame with four mode tabs and the active regime's banner, and a
' value followed by a trend icon and its delta. It also clears cached leader portraits.
' DrawStandardShadowEmpireFrame calls DrawOneTab once per tab at 68-pixel steps and turns each
' returned rectangle into a hover or click region, collected in the returned SimpleStringList.
' DrawCanyon reads the RiverType edges of one hex and its six neighbours, then draws two stacked
' passes of shadow and line sprites. The frame rotates the MARCTOPBAR bitmap before tiling it and
' rotates it back afterwards, so those two calls depend on each other.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Math

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Draws the cliff overlay for hex (cx, cy) at screen position (tx, ty); Zoom 1, 0 or -1 picks
    ''' the sprite size. Edges whose RiverType is 4 count as cliffs. The loop below makes two
    ''' passes, border 2 first and then border 1, and each pass draws a partial shadow and a line
    ''' from the matching HEIGHTMAP sheets onto useg.
    ''' </summary>
    Public Sub DrawCanyon(ByRef useg As Graphics, ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal Zoom As Integer, Optional ByRef gBitmap As Bitmap = Nothing)
        ' Nothing at all is drawn when the game has height maps switched off.
        If game.AllowHeightMap = False Then Exit Sub
        Dim StoredZ As Integer
        Dim NrBorders As Integer
        Dim TempZ As Integer
        Dim LayerCounter As Integer
        Dim i As Integer
        Dim OldZ() As Integer
        Dim newstatus As Integer
        Dim HeightStatus() As Integer
        Dim x As Integer
        Dim RPlusRed, RPlusGreen, RPlusBlue, RPlusAlpha As Single
        Dim BPlusRed, BPlusGreen, BPlusBlue, BPlusAlpha As Single
        Dim GPlusRed, GPlusGreen, GPlusBlue, GPlusAlpha As Single
        Dim LPlusRed, LPlusGreen, LPlusBlue, LPlusAlpha As Single
        Dim r As Integer
        Dim NeighbCoor() As Coordinate
        Dim RPlusRed2, RPlusGreen2, RPlusBlue2 As Single
        Dim BPlusRed2, BPlusGreen2, BPlusBlue2 As Single
        Dim GPlusRed2, GPlusGreen2, GPlusBlue2 As Single
        Dim Col4(5), Col4x(5), Col4y(5) As Single
        Dim z As Integer
        Dim HexPicNr As Integer
        Dim HeightMapColorR(6) As Integer
        Dim HeightMapColorG(6) As Integer
        Dim HeightMapColorB(6) As Integer
        Dim KeyPoint As Integer
        Dim StoredTransGradientToBorder(6) As Integer
        Dim FirstGradientNr As Integer
        Dim SecondGradientNr As Integer
        Dim ColoredCliffState As Integer
        Dim CliffTransRed As Integer
        Dim CliffTransGreen As Integer
        Dim CliffTransBlue As Integer
        Dim HeightMapBorderColorR As Integer
        Dim HeightMapBorderColorG As Integer
        Dim HeightMapBorderColorB As Integer
        Dim Opacity As Integer
        Dim CPicX As Integer
        Dim EndPicX As Integer
        Dim BorderNr As Integer
        Dim ColRed As Single
        Dim ColGreen As Single
        Dim ColBlue As Single
        Dim exist As Boolean
        Dim XCorr As Integer
        Dim YCorr As Integer
        Dim g As Integer
        Dim X2Corr As Integer
        Dim Y2Corr As Integer
        Dim LeftPicX As Single
        Dim LeftPicY As Single
        Dim RightPicX As Single
        Dim RightPicY As Single
        Dim BottomPicX As Single
        Dim SpriteHeight() As Integer = New Integer(6) {}
        Dim SpriteWidth() As Integer = New Integer(6) {}
        Dim SpritePartWidth() As Integer = New Integer(6) {}
        Dim SpritePartHeight() As Integer = New Integer(6) {}
        Dim StoredNrTransitions As Integer
        Dim BottomPicY As Single
        Dim BPlusRedMod As Single
        Dim BPlusGreenMod As Single
        Dim BPlusBlueMod As Single
        Dim LPlusRedMod As Single
        Dim LPlusGreenMod As Single
        Dim LPlusBlueMod As Single
        Dim RPlusRedMod As Single
        Dim RPlusGreenMod As Single
        Dim RPlusBlueMod As Single
        Dim GPlusRedMod As Single
        Dim GPlusGreenMod As Single
        Dim GPlusBlueMod As Single
        Dim LPlusAlphaMod As Single
        Dim XShift As Integer
        Dim YShift As Integer
        Dim j As Integer

        ' Per-zoom offsets and part sizes for seven sprite parts. Each zoom step down halves every
        ' value: part 0 is 32/16/64/64 at zoom 1, 16/8/32/32 at zoom 0 and 8/4/16/16 at zoom -1.
        ' Any other Zoom leaves all entries at zero.
        If Zoom = 1 Then
            SpriteWidth(0) = 32
            SpriteHeight(0) = 16
            SpritePartWidth(0) = 64
            SpritePartHeight(0) = 64
            SpriteWidth(1) = 32
            SpriteHeight(1) = 0
            SpritePartWidth(1) = 64
            SpritePartHeight(1) = 16
            SpriteWidth(2) = 96
            SpriteHeight(2) = 0
            SpritePartWidth(2) = 32
            SpritePartHeight(2) = 48
            SpriteWidth(3) = 96
            SpriteHeight(3) = 48
            SpritePartWidth(3) = 32
            SpritePartHeight(3) = 48

            SpriteWidth(4) = 32
            SpriteHeight(4) = 80
            SpritePartWidth(4) = 64
            SpritePartHeight(4) = 16

            SpriteWidth(5) = 0
            SpriteHeight(5) = 48
            SpritePartWidth(5) = 32
            SpritePartHeight(5) = 48

            SpriteWidth(6) = 0
            SpriteHeight(6) = 0
            SpritePartWidth(6) = 32
            SpritePartHeight(6) = 48
        ElseIf Zoom = 0 Then
            SpriteWidth(0) = 16
            SpriteHeight(0) = 8
            SpritePartWidth(0) = 32
            SpritePartHeight(0) = 32
            SpriteWidth(1) = 16
            SpriteHeight(1) = 0
            SpritePartWidth(1) = 32
            SpritePartHeight(1) = 8
            SpriteWidth(2) = 48
            SpriteHeight(2) = 0
            SpritePartWidth(2) = 16
            SpritePartHeight(2) = 24
            SpriteWidth(3) = 48
            SpriteHeight(3) = 24
            SpritePartWidth(3) = 16
            SpritePartHeight(3) = 24
            SpriteWidth(4) = 16
            SpriteHeight(4) = 40
            SpritePartWidth(4) = 32
            SpritePartHeight(4) = 8
            SpriteWidth(5) = 0
            SpriteHeight(5) = 24
            SpritePartWidth(5) = 16
            SpritePartHeight(5) = 24
            SpriteWidth(6) = 0
            SpriteHeight(6) = 0
            SpritePartWidth(6) = 16
            SpritePartHeight(6) = 24
        ElseIf Zoom = -1 Then
            SpriteWidth(0) = 8
            SpriteHeight(0) = 4
            SpritePartWidth(0) = 16
            SpritePartHeight(0) = 16
            SpriteWidth(1) = 8
            SpriteHeight(1) = 0
            SpritePartWidth(1) = 16
            SpritePartHeight(1) = 4
            SpriteWidth(2) = 24
            SpriteHeight(2) = 0
            SpritePartWidth(2) = 8
            SpritePartHeight(2) = 12
            SpriteWidth(3) = 24
            SpriteHeight(3) = 12
            SpritePartWidth(3) = 8
            SpritePartHeight(3) = 12

            SpriteWidth(4) = 8
            SpriteHeight(4) = 20
            SpritePartWidth(4) = 16
            SpritePartHeight(4) = 4

            SpriteWidth(5) = 0
            SpriteHeight(5) = 12
            SpritePartWidth(5) = 8
            SpritePartHeight(5) = 12

            SpriteWidth(6) = 0
            SpriteHeight(6) = 0
            SpritePartWidth(6) = 8
            SpritePartHeight(6) = 12
        End If

        ' Line tint per border index: opacity, red and green are 1 and blue is 0.125, except index
        ' 0, whose blue is 0.25.
        Dim LineOpacity(9) As Single
        Dim LineRed(9) As Single
        Dim LineGreen(9) As Single
        Dim LineBlue(9) As Single
        For i = 0 To 9
            LineOpacity(i) = 1
            LineRed(i) = 1
            LineGreen(i) = 1
            LineBlue(i) = 0.125
            If i = 0 Then LineBlue(i) = 0.25
        Next i

        ' These arrays keep their default of 0, so every shadow draw below receives 0 for its
        ' first three colour arguments.
        Dim LinePlusRedMod(9) As Single
        Dim LinePlusGreenMod(9) As Single
        Dim LinePlusBlueMod(9) As Single

        Dim TransGradientToBorder(9) As Integer

        StoredZ = 0

        ReDim OldZ(6)
        ' Target shading level per border index, out of 255. Index 1, used on the first pass, is
        ' 40 and index 0, used on the second pass, is 100. Each pass shades only the gap left by
        ' the previous level.
        TransGradientToBorder(0) = 100
        TransGradientToBorder(1) = 40
        TransGradientToBorder(2) = 0

        StoredNrTransitions = 0
        NrBorders = 2
        BorderNr = 0

        ' Cell size of one hex in the sheets and on screen. In every rectangle below HexSpriteY is
        ' the width and HexSpriteX the height: 64x48 at zoom 0, 32x24 at zoom -1 and 128x96 for
        ' any other zoom.
        Dim HexSpriteX As Integer
        Dim HexSpriteY As Integer
        If Zoom = 0 Then
            HexSpriteY = 64
            HexSpriteX = 48
        ElseIf Zoom = -1 Then
            HexSpriteY = 32
            HexSpriteX = 24
        Else
            HexSpriteY = 128
            HexSpriteX = 96
        End If

        ' Coordinates of the six neighbours, directions 1 to 6. OldZ(i) tracks the level already
        ' shaded for the join piece on side i and starts at 0.
        ReDim NeighbCoor(6)
        For i = 1 To 6
            NeighbCoor(i) = game.HandyFunctionsObj.HexNeighbour(cx, cy, 0, i)
            OldZ(i) = 0
        Next i
        ' Two passes, BorderNr 2 then 1. The flags below are rebuilt each pass from the same map
        ' data, so both passes see the same cliff shape.
        BorderNr = 2
        Do
            Dim NeighbDrawCliff() As Integer = New Integer(6) {}
            Dim CliffFound As Boolean = False
            Dim NeighbCliffStyle() As Integer = New Integer(6) {}
            Dim NeighbJoin As Boolean = False
            ' For each on-map neighbour, NeighbDrawCliff(i) is 0 when the hex's own edge i-1 is a
            ' cliff (RiverType 4) and 1 otherwise. Off-map neighbours keep the default 0, the same
            ' value as a cliff edge.
            For i = 1 To 6
                If NeighbCoor(i).onmap = True Then
                    If game.Data.MapObj(0).HexObj(cx, cy).RiverType(i - 1) = 4 Then
                        NeighbDrawCliff(i) = 0
                        CliffFound = True
                    Else
                        NeighbDrawCliff(i) = 1
                    End If
                    ' Edge of the neighbour to test, i+4 wrapped into 1..6. For example, i=1 gives
                    ' r=5 (RiverType(4)), i=2 gives 6, and i=3 gives 7-6=1 (RiverType(0)).
                    r = ((i + 4))
                    If r > 6 Then
                        r = (r - 6)
                    End If
                    If game.Data.MapObj(0).HexObj(NeighbCoor(i).x, NeighbCoor(i).y).RiverType(r - 1) = 4 Then
                        ' x is the previous direction, with 0 wrapping to 6. A join piece goes on
                        ' side i only when the neighbour has a cliff on the tested edge and this
                        ' hex has none on edge x-1 or edge i-1. For i=1, the hex's RiverType(5)
                        ' and RiverType(0) must both differ from 4.
                        x = (i - 1)
                        If x < 1 Then
                            x = 6
                        End If
                        If game.Data.MapObj(0).HexObj(cx, cy).RiverType(x - 1) <> 4 Then
                            If game.Data.MapObj(0).HexObj(cx, cy).RiverType(i - 1) <> 4 Then
                                NeighbCliffStyle(i) = 1
                                NeighbJoin = True
                            End If
                        End If
                    End If
                End If
            Next i
            ' The cliff sprite is chosen from the six 0/1 flags through SPRITE64, and only when at
            ' least one own edge is a cliff. Its cell in each sheet lies at column SHEETX and row
            ' SHEETY, multiplied by the cell size.
            If CliffFound = True Then
                HexPicNr = game.SPRITE64(NeighbDrawCliff(1), NeighbDrawCliff(2), NeighbDrawCliff(3), NeighbDrawCliff(4), NeighbDrawCliff(5), NeighbDrawCliff(6))
                ' FirstGradientNr is the border index: 1 on the first pass and 0 on the second.
                TempZ = TransGradientToBorder(BorderNr - 1)
                FirstGradientNr = BorderNr - 1
                ' Shadow is drawn only for levels strictly between 0 and 255. SecondGradientNr is
                ' the share of the remaining range still to cover. On the first pass StoredZ=0 and
                ' TempZ=40, giving 255*40/255=40. On the second pass StoredZ=40 and TempZ=100,
                ' giving 255*60/215=71.16, stored as 71 in the Integer. It is passed on as a 0..1
                ' fraction. StoredZ only ever takes levels below 255, so the divisor stays
                ' positive.
                If ((TempZ > 0) And (TempZ < 255)) Then
                    SecondGradientNr = 255 * (TempZ - StoredZ) / (255 - StoredZ)
                    If BorderNr = 1 Then
                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom), New Rectangle((game.SHEETX(HexPicNr) * HexSpriteY), (game.SHEETY(HexPicNr) * HexSpriteX), HexSpriteY, HexSpriteX), New Rectangle(tx, ty, HexSpriteY, HexSpriteX), LinePlusRedMod(FirstGradientNr), LinePlusGreenMod(FirstGradientNr), LinePlusBlueMod(FirstGradientNr), SecondGradientNr / 255, Nothing)
                    End If
                    If BorderNr = 2 Then
                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW2, Zoom), New Rectangle((game.SHEETX(HexPicNr) * HexSpriteY), (game.SHEETY(HexPicNr) * HexSpriteX), HexSpriteY, HexSpriteX), New Rectangle(tx, ty, HexSpriteY, HexSpriteX), LinePlusRedMod(FirstGradientNr), LinePlusGreenMod(FirstGradientNr), LinePlusBlueMod(FirstGradientNr), SecondGradientNr / 255, Nothing)
                    End If
                    StoredZ = TempZ
                End If
                ' A blue tint of exactly 1 draws the line sprite plain; any other value draws it
                ' tinted with that border's opacity and colours. The sheet HEIGHTMAP_LINE1, 2 or 3
                ' matches BorderNr.
                If LineBlue(FirstGradientNr) = 1 Then
                    If BorderNr = 1 Then
                        DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle((game.SHEETX(HexPicNr) * HexSpriteY), (game.SHEETY(HexPicNr) * HexSpriteX), HexSpriteY, HexSpriteX), New Rectangle(tx, ty, HexSpriteY, HexSpriteX))
                    End If
                    If BorderNr = 2 Then
                        DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle((game.SHEETX(HexPicNr) * HexSpriteY), (game.SHEETY(HexPicNr) * HexSpriteX), HexSpriteY, HexSpriteX), New Rectangle(tx, ty, HexSpriteY, HexSpriteX))
                    End If
                    If BorderNr = 3 Then
                        DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle((game.SHEETX(HexPicNr) * HexSpriteY), (game.SHEETY(HexPicNr) * HexSpriteX), HexSpriteY, HexSpriteX), New Rectangle(tx, ty, HexSpriteY, HexSpriteX))
                    End If
                Else
                    If BorderNr = 1 Then

                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle((game.SHEETX(HexPicNr) * HexSpriteY), (game.SHEETY(HexPicNr) * HexSpriteX), HexSpriteY, HexSpriteX), New Rectangle(tx, ty, HexSpriteY, HexSpriteX), LineOpacity(FirstGradientNr), LineRed(FirstGradientNr), LineGreen(FirstGradientNr), LineBlue(FirstGradientNr), Nothing)
                    End If
                    If BorderNr = 2 Then
                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle((game.SHEETX(HexPicNr) * HexSpriteY), (game.SHEETY(HexPicNr) * HexSpriteX), HexSpriteY, HexSpriteX), New Rectangle(tx, ty, HexSpriteY, HexSpriteX), LineOpacity(FirstGradientNr), LineRed(FirstGradientNr), LineGreen(FirstGradientNr), LineBlue(FirstGradientNr), Nothing)
                    End If
                    If BorderNr = 3 Then
                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle((game.SHEETX(HexPicNr) * HexSpriteY), (game.SHEETY(HexPicNr) * HexSpriteX), HexSpriteY, HexSpriteX), New Rectangle(tx, ty, HexSpriteY, HexSpriteX), LineOpacity(FirstGradientNr), LineRed(FirstGradientNr), LineGreen(FirstGradientNr), LineBlue(FirstGradientNr), Nothing)
                    End If
                End If
            End If
            ' Join pieces come from the HEIGHTMAP_TRANS sheets: column 5 on the border-2 pass,
            ' column 4 on the border-1 pass, and row i-1 for the side. OldZ(i) plays the role of
            ' StoredZ separately for each side and follows the same 40-then-71 sequence.
            If NeighbJoin = True Then
                For i = 1 To 6
                    If NeighbCliffStyle(i) = 1 Then
                        CPicX = 4
                        If BorderNr = 2 Then
                            CPicX = 5
                        End If

                        EndPicX = i - 1
                        x = i - 1

                        TempZ = TransGradientToBorder(BorderNr - 1)
                        FirstGradientNr = BorderNr - 1

                        If ((TempZ > 0) And (TempZ < 255)) Then
                            SecondGradientNr = 255 * (TempZ - OldZ(i)) / (255 - OldZ(i))

                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle((CPicX * HexSpriteY), (EndPicX * HexSpriteX), HexSpriteY, HexSpriteX), New Rectangle(tx, ty, HexSpriteY, HexSpriteX), LinePlusRedMod(FirstGradientNr), LinePlusGreenMod(FirstGradientNr), LinePlusBlueMod(FirstGradientNr), SecondGradientNr / 255, Nothing)
                            OldZ(i) = TempZ
                        End If


                        If LineBlue(FirstGradientNr) = 1 Then
                            DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle((CPicX * HexSpriteY), (EndPicX * HexSpriteX), HexSpriteY, HexSpriteX), New Rectangle(tx, ty, HexSpriteY, HexSpriteX))
                        Else
                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle((CPicX * HexSpriteY), (EndPicX * HexSpriteX), HexSpriteY, HexSpriteX), New Rectangle(tx, ty, HexSpriteY, HexSpriteX), LineOpacity(FirstGradientNr), LineRed(FirstGradientNr), LineGreen(FirstGradientNr), LineBlue(FirstGradientNr), Nothing)
                        End If
                    End If
                Next
            End If

            ' Counts down; the loop exits once border 1 has been drawn.
            BorderNr += -1
        Loop Until BorderNr < 1
    End Sub

    ''' <summary>
    ''' Draws the top and bottom frame bars, the four mode tabs, and the current regime's name and
    ''' banner, then returns the tab hover texts as regions in a SimpleStringList. isGameLoop and
    ''' isVidCom pick the tab states and texts. When both are set, the isVidCom assignments win
    ''' because they come later; with neither set, no region is added.
    ''' </summary>
    Function DrawStandardShadowEmpireFrame(ByVal g As Graphics, ByVal temp1 As Integer, ByVal temp2 As Integer, ByVal isGameLoop As Boolean, ByVal isVidCom As Boolean) As SimpleStringList
        Dim b As Integer, g1 As Integer, r As Integer, b2 As Integer, g2 As Integer, r2 As Integer
        Dim tempString As String
        Dim Rez As New SimpleStringList
        Dim a As Integer, useTypewriter As Boolean
        Dim MouseOverFont As Boolean, infoSize As SizeF, FirstX As Integer, x As Integer
        Dim temp3, DXStart1, DXStart2 As Integer


        'Draws the standard/frame that is part of all ShadowEmpire user interfaces
        FirstX = 312 + 0
        ' Tabs start at x 312 and step 68, the width DrawOneTab returns, so MAP, HIS, VID and MNG
        ' sit at 312, 380, 448 and 516. a is the id stored with each VIDCOM region: 101, 102 or
        ' 104. It is -1 for the VID tab, the AI-turn texts, and every tab when TestEarlyCinematics
        ' is 1.
        DXStart2 = game.ScreenWidth
        DXStart1 = game.ScreenHeight
        a = 101
        If isGameLoop = True Then
            MouseOverFont = True
            useTypewriter = False
        End If
        If isVidCom = True Then
            MouseOverFont = False
            useTypewriter = False
        End If
        ' With TestEarlyCinematics at 1 in VIDCOM mode, the tab is drawn grayed out and its region
        ' id becomes -1.
        If game.EditObj.TestEarlyCinematics = 1 And isVidCom = True Then
            MouseOverFont = True
            useTypewriter = False
            a = -1
        End If
        ' Arguments are positional: useTypewriter goes into DrawOneTab's active parameter and
        ' MouseOverFont into grayedOut, so MouseOverFont True paints the label gray. The returned
        ' 68x75 rectangle is cut to the part from y 36 down (height 39) before it becomes a
        ' region.
        Dim TabRect As Rectangle = DrawOneTab(g, useTypewriter, FirstX, "MAP", -1, -1, MouseOverFont, False)
        TabRect.Y = 36
        TabRect.Height = TabRect.Height - 36
        If isVidCom = True Then
            Rez.Add("Click to go to MAP mode. [Shortkey Escape]", 0, TabRect.X, TabRect.Y, TabRect.Width, TabRect.Height, a, False, False)
        End If
        If isGameLoop = True Then
            Rez.Add("Inaccesible during the AIs turn.", 0, TabRect.X, TabRect.Y, TabRect.Width, TabRect.Height, -1, False, False)
        End If

        FirstX += 68
        a = 102
        If isGameLoop = True Then
            MouseOverFont = True
            useTypewriter = False
        End If
        If isVidCom = True Then
            MouseOverFont = False
            useTypewriter = False
        End If
        If game.EditObj.TestEarlyCinematics = 1 And isVidCom = True Then
            MouseOverFont = True
            useTypewriter = False
            a = -1
        End If
        TabRect = DrawOneTab(g, useTypewriter, FirstX, "HIS", -1, -1, MouseOverFont, False)
        TabRect.Y = 36
        TabRect.Height = TabRect.Height - 36
        If isVidCom = True Then
            Rez.Add("Click to go to HISTORY mode. [Shortkey H]", 0, TabRect.X, TabRect.Y, TabRect.Width, TabRect.Height, a, False, False)
        End If
        If isGameLoop = True Then
            Rez.Add("Inaccesible during the AIs turn.", 0, TabRect.X, TabRect.Y, TabRect.Width, TabRect.Height, -1, False, False)
        End If

        FirstX += 68
        a = -1
        If isGameLoop = True Then
            MouseOverFont = True
            useTypewriter = False
        End If
        ' Only the VID tab is drawn active in VIDCOM mode. That places it 12 pixels lower than the
        ' inactive tabs and gives it a white label.
        If isVidCom = True Then
            MouseOverFont = False
            useTypewriter = True
        End If
        If game.EditObj.TestEarlyCinematics = 1 And isVidCom = True Then
            MouseOverFont = False
            useTypewriter = True
        End If
        TabRect = DrawOneTab(g, useTypewriter, FirstX, "VID", -1, -1, MouseOverFont, False)
        TabRect.Y = 36
        TabRect.Height = TabRect.Height - 36
        If isVidCom = True Then
            Rez.Add("You are currently in VIDCOM mode.", 0, TabRect.X, TabRect.Y, TabRect.Width, TabRect.Height, -1, False, False)
        End If
        If isGameLoop = True Then
            Rez.Add("Inaccesible during the AIs turn.", 0, TabRect.X, TabRect.Y, TabRect.Width, TabRect.Height, -1, False, False)
        End If

        FirstX += 68
        a = 104
        If isGameLoop = True Then
            MouseOverFont = True
            useTypewriter = False
        End If
        If isVidCom = True Then
            MouseOverFont = False
            useTypewriter = False
        End If
        If game.EditObj.TestEarlyCinematics = 1 And isVidCom = True Then
            MouseOverFont = True
            useTypewriter = False
            a = -1
        End If
        TabRect = DrawOneTab(g, useTypewriter, FirstX, "MNG", -1, -1, MouseOverFont, False)
        TabRect.Y = 36
        TabRect.Height = TabRect.Height - 36
        If isVidCom = True Then
            Rez.Add("Click to go to to MANAGEMENT SCREEN mode. [Shortkey N]", 0, TabRect.X, TabRect.Y, TabRect.Width, TabRect.Height, a, False, False)
        End If
        If isGameLoop = True Then
            Rez.Add("Inaccesible during the AIs turn.", 0, TabRect.X, TabRect.Y, TabRect.Width, TabRect.Height, -1, False, False)
        End If

        FirstX += 68

        Dim CutRect As Rectangle
        Dim shade As Rectangle

        ' The MARCBOTBAR sheet is copied in slices: its strip at y 140 goes to the top of the
        ' screen, starting with a 300x63 left piece at the origin.
        Dim bitt As Bitmap = BitmapStore.GetBitmap(game.MARCBOTBAR, 0)
        CutRect = New Rectangle(0, 140, 300, 63)
        shade = New Rectangle(0, 0, 300, 63)
        DrawSimplePart2(g, bitt, CutRect, shade)

        ' On screens wider than 2600 pixels, two spans of half the screen width fill the middle.
        ' At width 3000, temp3 is 1500, the spans cover x 300-1800 and 1800-3300, and the
        ' 150-pixel end piece is taken from sheet x 1350 and drawn at x 2850.
        If game.ScreenWidth > 2600 Then
            temp3 = CInt(game.ScreenWidth / 2)
            bitt = BitmapStore.GetBitmap(game.MARCBOTBAR, 0)
            shade = New Rectangle(300, 140, temp3, 32)
            CutRect = New Rectangle(300, 0, temp3, 32)
            DrawSimplePart2(g, bitt, shade, CutRect)

            bitt = BitmapStore.GetBitmap(game.MARCBOTBAR, 0)
            shade = New Rectangle(0, 140, temp3, 32)
            CutRect = New Rectangle(300 + temp3, 0, temp3, 32)
            DrawSimplePart2(g, bitt, shade, CutRect)

            bitt = BitmapStore.GetBitmap(game.MARCBOTBAR, 0)
            shade = New Rectangle(DXStart2 - temp3 - 150, 140, 150, 32)
            CutRect = New Rectangle(DXStart2 - 150, 0, 150, 32)
            DrawSimplePart2(g, bitt, shade, CutRect)
        Else
            ' Otherwise one span of width minus 440, starting at x 300, fills the middle. temp3 is
            ' still 0 here, so the end piece comes from sheet x width-150 (1770 on a 1920-pixel
            ' screen) and is drawn at the same x.
            bitt = BitmapStore.GetBitmap(game.MARCBOTBAR, 0)
            shade = New Rectangle(300, 140, DXStart2 - 440, 32)
            CutRect = New Rectangle(300, 0, DXStart2 - 440, 32)
            DrawSimplePart2(g, bitt, shade, CutRect)

            bitt = BitmapStore.GetBitmap(game.MARCBOTBAR, 0)
            shade = New Rectangle(DXStart2 - temp3 - 150, 140, 150, 32)
            CutRect = New Rectangle(DXStart2 - 150, 0, 150, 32)
            DrawSimplePart2(g, bitt, shade, CutRect)
        End If

        ' Tiles a 50x20 slice of the resource bar every 50 pixels from x 290 to the screen edge;
        ' the last tile may run past it.
        x = 290
        Do Until x >= game.ScreenWidth
            bitt = BitmapStore.GetBitmap(game.SE1_RESOURCEBAR_BOTTOM, 0)
            shade = New Rectangle(15, 22, 50, 20)
            CutRect = New Rectangle(x, 22, 50, 20)
            DrawSimplePart2(g, bitt, shade, CutRect)
            x = x + 50
        Loop

        ' The left resource-bar piece is drawn after the tiles, so it covers their start.
        bitt = BitmapStore.GetBitmap(game.SE1_RESOURCEBAR_LEFT, 0)
        DrawSimple(g, bitt, 0, 0)

        ' Shows the name of the regime whose RealTurn is a valid index (0 to RegimeCounter), once
        ' RealRound is above 0; otherwise it shows the fixed text at (193, 15).
        If ((game.EditObj.RealTurn > -1) And (game.EditObj.RealTurn <= game.Data.RegimeCounter) And (game.EditObj.RealRound > 0)) Then
            tempString = game.Data.RegimeObj(game.EditObj.RealTurn).Name
        Else
            tempString = "System Calculations"
        End If
        infoSize = g.MeasureString(tempString, DrawMod.TGame.BradatroFont16)
        DrawTextColouredConsoleCenter(g, tempString, game.BradatroFont16, 193, 15, game.seColWhite)

        ' Same validity test as above. The banner sprite is tinted with the regime's first colour,
        ' and an optional second banner with its second colour, each component divided by 255 into
        ' 0..1. Both use the same area arguments, so they overlay.
        If ((game.EditObj.RealRound > 0) AndAlso ((game.EditObj.RealTurn > -1) And (game.EditObj.RealTurn <= game.Data.RegimeCounter))) Then
            r = game.Data.RegimeObj(game.EditObj.RealTurn).Red
            g1 = game.Data.RegimeObj(game.EditObj.RealTurn).Green
            b = game.Data.RegimeObj(game.EditObj.RealTurn).Blue
            r2 = game.Data.RegimeObj(game.EditObj.RealTurn).Red2
            g2 = game.Data.RegimeObj(game.EditObj.RealTurn).Green2
            b2 = game.Data.RegimeObj(game.EditObj.RealTurn).Blue2

            temp3 = game.Data.RegimeObj(game.EditObj.RealTurn).BannerSpriteNr

            bitt = BitmapStore.GetBitmap(temp3, 0)

            DrawScaledColorized2(g, bitt, 13, 15, 80, 60, 124, 210, r / 255, g1 / 255, b / 255, 1)

            temp3 = game.Data.RegimeObj(game.EditObj.RealTurn).BannerSpriteNr2
            If temp3 > 0 Then

                bitt = BitmapStore.GetBitmap(temp3, 0)

                DrawScaledColorized2(g, bitt, 13, 15, 80, 60, 124, 210, r2 / 255, g2 / 255, b2 / 255, 1)
            End If
            ' The optional HQ sprite is drawn at (30, 27) with the third colour shifted by -1, so
            ' Red3 255 gives 0 and Red3 0 gives -1.
            temp3 = game.Data.RegimeObj(game.EditObj.RealTurn).HQSpriteNr2

            If temp3 > 0 Then

                bitt = BitmapStore.GetBitmap(temp3, 0)

                Draw(g, bitt, 30, 27, -1 + game.Data.RegimeObj(game.EditObj.RealTurn).Red3 / 255, -1 + (game.Data.RegimeObj(game.EditObj.RealTurn).Green3) / 255, -1 + (game.Data.RegimeObj(game.EditObj.RealTurn).Blue3) / 255, 0.95)
            End If
        End If
        ' The top bar bitmap is rotated 180 degrees and mirrored horizontally, then tiled every
        ' 100 pixels along y ScreenHeight-37. The identical call after the loop undoes it, because
        ' Rotate180FlipX applied twice restores the original orientation, so the two calls must
        ' stay paired.
        BitmapStore.GetBitmap(game.MARCTOPBAR, 0).RotateFlip(RotateFlipType.Rotate180FlipX)

        x = 0
        Do Until x >= game.ScreenWidth
            bitt = BitmapStore.GetBitmap(game.MARCTOPBAR, 0)
            DrawSimple(g, bitt, x, DXStart1 - 37)
            x = x + 100
        Loop

        BitmapStore.GetBitmap(game.MARCTOPBAR, 0).RotateFlip(RotateFlipType.Rotate180FlipX)

        Return Rez
    End Function

    ''' <summary>
    ''' Draws one 68x75 mode tab at x tx with its label, an optional icon and an optional small
    ''' number badge, and returns its rectangle. Inactive tabs sit 12 pixels higher (ty -12). A
    ''' hovered tab goes through Draw with 0.05 colour arguments instead of the plain draw.
    ''' </summary>
    Function DrawOneTab(ByVal g As Graphics, ByVal active As Boolean, ByVal tx As Integer, ByVal s As String, ByVal iconSlot As Integer, Optional ByVal smallNumber As Integer = -1,
                        Optional ByVal grayedOut As Boolean = False, Optional ByVal MousingOverNow As Boolean = False) As Rectangle
        Dim ty As Integer = 0
        If active = False Then ty = -12
        Dim s2 As SizeF
        Dim toCol As Color
        If MousingOverNow = True Then
            Draw(g, BitmapStore.GetBitmap(game.SE1_RESOURCEBAR_TAB, 0), tx, ty, 0.05, 0.05, 0.05, 1)
        Else
            DrawSimple(g, BitmapStore.GetBitmap(game.SE1_RESOURCEBAR_TAB, 0), tx, ty)
        End If

        ' Icons are 42x32 cells in SE1_ICONS, in column iconSlot. Row 0 is used normally and row
        ' 32 when the tab is active, or hovered while inactive. Grayed-out tabs use row 0 drawn
        ' with 0.5 colour arguments. A negative iconSlot draws no icon.
        If iconSlot > -1 Then
            If grayedOut = True Then
                Dim shader As Rectangle = New Rectangle(iconSlot * 42, 0, 42, 32)
                Dim drawer As Rectangle = New Rectangle(tx + 11, ty + 20, 42, 32)

                DrawSimplePart2Coloured(g, BitmapStore.GetBitmap(game.SE1_ICONS, 0), shader, drawer, 0.5, 0.5, 0.5, 1)


            ElseIf MousingOverNow = True And active = False Then
                Dim shader As Rectangle = New Rectangle(iconSlot * 42, 32, 42, 32)
                Dim drawer As Rectangle = New Rectangle(tx + 11, ty + 20, 42, 32)

                DrawSimplePart2(g, BitmapStore.GetBitmap(game.SE1_ICONS, 0), shader, drawer)
            Else
                If active = False Then
                    Dim shader As Rectangle = New Rectangle(iconSlot * 42, 0, 42, 32)
                    Dim drawer As Rectangle = New Rectangle(tx + 11, ty + 20, 42, 32)

                    DrawSimplePart2(g, BitmapStore.GetBitmap(game.SE1_ICONS, 0), shader, drawer)
                End If
                If active = True Then
                    Dim shader As Rectangle = New Rectangle(iconSlot * 42, 32, 42, 32)
                    Dim drawer As Rectangle = New Rectangle(tx + 11, ty + 20, 42, 32)

                    DrawSimplePart2(g, BitmapStore.GetBitmap(game.SE1_ICONS, 0), shader, drawer)
                End If
            End If

        End If

        ' The badge appears only for positive numbers, and values above 9 show as "X" (12 becomes
        ' "X"). Its text is centred over the 68-pixel tab and shifted right by 11. toCol is set
        ' here for the badge and set again below for the label.
        If smallNumber > 0 Then
            If active = False Then
                Dim shader As Rectangle = New Rectangle(0, 0, 42, 32)
                Dim drawer As Rectangle = New Rectangle(tx + 11, ty + 20, 42, 32)

                DrawSimplePart2(g, BitmapStore.GetBitmap(game.SE1_ICONHIGHLIGHT, 0), shader, drawer)
                toCol = Color.FromArgb(255, 225, 215, 215)
            End If
            If active = True Then
                Dim shader As Rectangle = New Rectangle(0, 32, 42, 32)
                Dim drawer As Rectangle = New Rectangle(tx + 11, ty + 20, 42, 32)

                DrawSimplePart2(g, BitmapStore.GetBitmap(game.SE1_ICONHIGHLIGHT, 0), shader, drawer)
                toCol = Color.FromArgb(255, 255, 245, 245)
            End If
            Dim texty As String = smallNumber.ToString
            If smallNumber > 9 Then texty = "X"
            s2 = g.MeasureString(texty, DrawMod.TGame.BradatroFont5)
            DrawTextColouredConsole(g, texty, game.BradatroFont5, tx + CInt((68 - s2.Width) / 2) + 11, ty + 22, toCol)
        End If

        ' The label is centred over 68 pixels at ty+48. It is white when active and gray when not,
        ' and mid-gray whenever grayedOut, which overrides both.
        s2 = g.MeasureString(s, DrawMod.TGame.BradatroFont16)
        If active = True Then toCol = game.seColWhite
        If active = False Then toCol = game.seColGray
        If grayedOut = True Then toCol = Color.FromArgb(255, 128, 128, 128)
        DrawTextColouredConsole(g, s, game.BradatroFont16, tx + CInt((68 - s2.Width) / 2), ty + 48, toCol)

        ' The rectangle spans the full tab from ty, so an inactive tab returns y -12.
        Dim ref As Rectangle = New Rectangle(tx, ty, 68, 75)
        tx += 68

        Return ref
    End Function

    ''' <summary>
    ''' Draws texty, then an icon for the sign of delta and the size of the change. The icons are
    ''' event pics found by number in "SE_Present": 8 for a positive delta, 9 for a negative one and
    ''' 11 for zero.
    ''' </summary>
    Sub DrawNumberWithDelta(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal texty As String, ByVal delta As Integer)
        Dim lospic As Integer, hispic As Integer, maxPic As Integer
        hispic = DrawMod.TGame.Data.FindEventPic("", 8, "SE_Present")
        lospic = DrawMod.TGame.Data.FindEventPic("", 9, "SE_Present")
        maxPic = DrawMod.TGame.Data.FindEventPic("", 11, "SE_Present")
        Dim isNegative As Boolean = False
        Dim texty2 As String
        Dim s1 As SizeF = Nothing
        Dim str As Integer = delta
        If str < 0 Then
            str = Math.Abs(str)
            isNegative = True
        End If
        texty2 = str.ToString

        s1 = g.MeasureString(texty, DrawMod.TGame.se1TypeWriterMedium)

        Dim usePic As Integer = maxPic
        If isNegative = True Then
            usePic = lospic
        Else
            If delta > 0 Then usePic = hispic
        End If

        DrawTextColouredConsole(g, texty, DrawMod.TGame.se1TypeWriterMedium, x, y, DrawMod.TGame.seColTW)
        ' Text containing "?" or "unknown", in any letter case, gets no icon or delta. In round 1
        ' only the text is drawn.
        If InStr(texty, "?") > 0 Or InStr(texty.ToLower, "unknown") > 0 Then
        Else
            If DrawMod.TGame.Data.Round = 1 Then Exit Sub
            ' The icon sits 8 pixels after the measured text, and the delta 16 pixels after the
            ' icon; a zero delta shows the icon alone. Only the magnitude is printed, since the
            ' icon carries the sign. From 100000 on, the value is floored to thousands, so -123456
            ' prints "123K".
            x += s1.Width + 8
            DrawSimple(g, BitmapStore.GetBitmap(DrawMod.TGame.Data.EventPicNr(usePic), 0), x, y + 2)

            If delta = 0 Then Exit Sub

            If str >= 100000 Then
                texty2 = Floor(str / 1000).ToString & "K"
            End If

            DrawTextColouredConsole(g, texty2, DrawMod.TGame.se1TypeWriterMedium, x + 16, y, DrawMod.TGame.seColTW)
        End If
    End Sub

    ''' <summary>
    ''' Frees every cached portrait bitmap whose slot holds charId, scanning slots 0 to
    ''' seCacheCounter inclusive, and marks each such slot free by setting its id to 0. All matching
    ''' slots are cleared, not just the first, and slots without a bitmap only get their id reset.
    ''' </summary>
    Sub ResetLeaderPortaitCache_NewGfx(ByVal charId As Integer)
        Dim i As Integer

        For i = 0 To seCacheCounter
            If seCacheLeaderId(i) = charId Then
                If IsNothing(seCacheBitmap(i)) = True Then
                Else
                    seCacheBitmap(i).Dispose()
                    seCacheBitmap(i) = Nothing
                End If
                seCacheLeaderId(i) = 0
            End If
        Next i
    End Sub
End Class
