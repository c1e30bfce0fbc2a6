' Renders the height-map overlay for one hex into a Graphics target at pixel position tx, ty,
' stacking translucent tints so that ground height reads as shading and contour lines.
' DrawHeightMap builds a HexHeightMapData for the hex and for each of its six neighbours. It then
' takes per-level tint colours, alphas and line colours either from built-in ramps or from string
' lists named by RuleVar 415, 416 and 417. Drawing runs in a fixed order: a base tint for the
' hex's own height, a beach sprite where sea borders it, contour shadows and lines for each line
' from the highest index down to 1, and last, extension segments toward flagged neighbours. The
' running value r carries the alpha already laid down, so each later layer adds only the extra
' alpha needed to reach its own target. Sprite cells come from game.SPRITE64 plus SHEETX and
' SHEETY, scaled by a cell size that depends on Zoom.
Option Strict Off
Option Explicit On

Imports ICSharpCode.SharpZipLib.Zip
Imports System.Threading.Tasks.Parallel
Imports IrrKlang
Imports Newtonsoft.Json
Imports System.Web.HttpUtility
Imports System.CodeDom.Compiler
Imports Microsoft.CSharp
Imports System.Runtime.CompilerServices
Imports System.Resources

Partial Public Class CustomBitmapClass
    ''' <summary>
    ''' cx, cy index the hex on map 0, which every HexObj lookup here uses, while cmap goes only to
    ''' HexHeightMapData. Zoom of 1, 0 or -1 picks both the cell size and the segment rectangles;
    ''' any other value falls back to the 128 by 96 cell but leaves every segment rectangle at zero
    ''' size. gBitmap is passed only to the first base-tint draw, and forInteriorSea switches to a
    ''' pass that tints sea hexes and then stops for them.
    ''' </summary>
    Sub DrawHeightMap(ByRef useg As Graphics, ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal Zoom As Integer, ByVal forInteriorSea As Boolean, Optional ByRef gBitmap As Bitmap = Nothing)
        ' Nothing is drawn at all while the game has height maps switched off.
        If game.AllowHeightMap = False Then Exit Sub

        Dim AltSprX1, AltSprX2 As Integer
        Dim c As Integer
        Dim effectTransparency As Integer
        Dim CoastlineScheme As Integer
        Dim pFullyExploredVersion As Boolean = True
        Dim r As Integer
        Dim l As Integer
        Dim nDirectionEntry2 As Integer
        ' Alpha, 0 to 255, of the base tint for each height level 0 to 9; a value of 0 or 255
        ' suppresses the tint because every base and shadow draw requires 0 < c < 255.
        Dim BaseColorHex() As Integer
        ' Per-level contour line colour as 0 to 1 fractions; lineTransHex also acts as a mode
        ' switch, where exactly 1 means the line sprite is drawn untinted.
        Dim lineRedHex(), lineGreenHex(), lineBlueHex(), lineTransHex() As Single
        Dim d, j As Integer
        Dim compoundShadowLvl As Integer
        Dim ShadowFactor As Single
        Dim StartLevel, EndLevel As Integer
        ' NearMap(1..6) holds the neighbour height data in direction order; slot 0 stays empty.
        Dim NearMap() As HexHeightMapData
        ' MaxHeight(d) = 1 marks direction d for an extension segment in the final pass.
        Dim MaxHeight() As Integer
        Dim ExtendCail As Boolean
        Dim originalLand As Boolean

        Dim CellWidth, CellHeight As Integer
        Dim LargerHex As Integer
        Dim b As Integer
        Dim SpriteCode As Integer
        Dim DirectionComb As Integer
        Dim prevDir, nextDir As Integer
        Dim foundLine As Integer
        Dim CHx, CHy, CHz As Integer
        Dim dy As Integer
        Dim nPresentDirectionCheck As Integer
        Dim nDirectionEntry3 As Integer
        Dim nDirectionEntryBefore As Integer
        Dim nDirectionEntryNow As Integer
        Dim cRiverHeight, nRiverHeight, adjRiverHeight As Integer
        Dim IteratedLand As Boolean
        Dim RiverExtend As Boolean

        Dim CoastlineObject() As Integer
        Dim UseLine() As Boolean
        Dim CoastLineRed As Single
        Dim CoastLineGreen As Single
        Dim CoastLineBlue As Single
        Dim EndHexLeft As Integer
        Dim EndHexRight As Integer

        ' Working arrays reset for each contour line: HexUsePresentHeight is 1 where the neighbour
        ' rises above the line level and 0 where it does not, and HexUsePresentLine ends as 0, 2
        ' or 3 to choose how that edge is drawn.
        Dim HexUsePresentHeight() As Integer
        Dim LineLimitHex As Boolean
        Dim HexUsePresentLine() As Integer
        Dim CellPosVertical() As Integer
        Dim NearBaseSpriteHeightLevel() As Integer
        Dim SprLinePos() As Boolean
        ' Indexed by direction 1 to 6, holding a river type index for that edge, or -1 when the
        ' edge has no river of height 1 or more.
        Dim riverObjectHere(6) As Integer
        Dim RiverDrop As Integer
        Dim lineLimitPresent As Boolean
        Dim changeHexHeight As Integer
        Dim HexHeight As Integer
        Dim SheetH, SheetL As Integer
        Dim HexCurrentHeight2 As Integer
        Dim nHex As Integer

        ' Becomes True once any direction qualifies for an extension segment; the last pass runs
        ' only then.
        ExtendCail = False

        originalLand = False
        ' originalLand starts True when the hex's landscape is sea; it selects the reversed colour
        ' ramp and skips the river, beach and extension logic below.
        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True Then originalLand = True

        ' use original landscape for heights?
        If originalLand = True And forInteriorSea = True Then
            ' On the interior-sea pass an interior sea hex is treated like land, so it takes the
            ' land colour ramp instead of the sea one.
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).Interior = True Then originalLand = False
        End If

        ' Supplies cHeight, maxLines, lineHeightLevel, neighbourHeight, neighbourCoord and river
        ' data for this hex; its neighbourCoord entries seed NearMap below.
        Dim HexHeightMap As New HexHeightMapData(game, cx, cy, cmap, forInteriorSea)

        Dim BaseRed(), BaseGreen(), BaseBlue() As Single

        ' Seven sub-rectangles of one cell: index 0 is the centre block and 1 to 6 are the edge
        ' pieces going clockwise from the top strip. At Zoom 1 they tile the 128 by 96 cell
        ' exactly: columns 0-32, 32-96 and 96-128, with the middle column split into a 16-high
        ' top, a 64-high centre and a 16-high bottom, and the side columns split at 48. Zoom 0
        ' halves every value and Zoom -1 quarters it.
        Dim SegX(6) As Integer
        Dim SegY(6) As Integer
        Dim SegWidth(6) As Integer
        Dim SegHeight(6) As Integer

        Select Case Zoom

            Case 1
                SegX(0) = 32
                SegY(0) = 16
                SegWidth(0) = 64
                SegHeight(0) = 64

                SegX(1) = 32
                SegY(1) = 0
                SegWidth(1) = 64
                SegHeight(1) = 16

                SegX(2) = 96
                SegY(2) = 0
                SegWidth(2) = 32
                SegHeight(2) = 48

                SegX(3) = 96
                SegY(3) = 48
                SegWidth(3) = 32
                SegHeight(3) = 48

                SegX(4) = 32
                SegY(4) = 80
                SegWidth(4) = 64
                SegHeight(4) = 16

                SegX(5) = 0
                SegY(5) = 48
                SegWidth(5) = 32
                SegHeight(5) = 48

                SegX(6) = 0
                SegY(6) = 0
                SegWidth(6) = 32
                SegHeight(6) = 48

            Case 0
                SegX(0) = 16
                SegY(0) = 8
                SegWidth(0) = 32
                SegHeight(0) = 32

                SegX(1) = 16
                SegY(1) = 0
                SegWidth(1) = 32
                SegHeight(1) = 8

                SegX(2) = 48
                SegY(2) = 0
                SegWidth(2) = 16
                SegHeight(2) = 24

                SegX(3) = 48
                SegY(3) = 24
                SegWidth(3) = 16
                SegHeight(3) = 24

                SegX(4) = 16
                SegY(4) = 40
                SegWidth(4) = 32
                SegHeight(4) = 8

                SegX(5) = 0
                SegY(5) = 24
                SegWidth(5) = 16
                SegHeight(5) = 24

                SegX(6) = 0
                SegY(6) = 0
                SegWidth(6) = 16
                SegHeight(6) = 24

            Case -1
                SegX(0) = 8
                SegY(0) = 4
                SegWidth(0) = 16
                SegHeight(0) = 16

                SegX(1) = 8
                SegY(1) = 0
                SegWidth(1) = 16
                SegHeight(1) = 4

                SegX(2) = 24
                SegY(2) = 0
                SegWidth(2) = 8
                SegHeight(2) = 12

                SegX(3) = 24
                SegY(3) = 12
                SegWidth(3) = 8
                SegHeight(3) = 12

                SegX(4) = 8
                SegY(4) = 20
                SegWidth(4) = 16
                SegHeight(4) = 4

                SegX(5) = 0
                SegY(5) = 12
                SegWidth(5) = 8
                SegHeight(5) = 12

                SegX(6) = 0
                SegY(6) = 0
                SegWidth(6) = 8
                SegHeight(6) = 12

        End Select

        ShadowFactor = 0.5

        ' Default line colours: white at 0.25 alpha for the land ramp, fully transparent black for
        ' the sea ramp; string-list rows may replace them.
        ReDim lineRedHex(9)
        ReDim lineGreenHex(9)
        ReDim lineBlueHex(9)
        ReDim lineTransHex(9)

        For d = 0 To 9

            If originalLand = True Then
                lineRedHex(d) = 0
                lineGreenHex(d) = 0
                lineBlueHex(d) = 0
                lineTransHex(d) = 0
            Else
                lineRedHex(d) = 1
                lineGreenHex(d) = 1
                lineBlueHex(d) = 1
                lineTransHex(d) = 0.25
            End If

        Next

        ' Base tint colours stay black (0) unless a string list fills them in.
        ReDim BaseRed(9)
        ReDim BaseGreen(9)
        ReDim BaseBlue(9)

        ReDim BaseColorHex(9)

        r = 0

        ' Default alpha ramps fall as height rises: on the sea ramp level 0 gets 90 and level 9
        ' gets 0, and on the land ramp level 0 gets 60 while levels 8 and 9 get 0, so those levels
        ' get no base tint.
        If originalLand = True Then
            BaseColorHex(0) = 90
            BaseColorHex(1) = 80
            BaseColorHex(2) = 70
            BaseColorHex(3) = 60
            BaseColorHex(4) = 50
            BaseColorHex(5) = 40
            BaseColorHex(6) = 30
            BaseColorHex(7) = 20
            BaseColorHex(8) = 10
            BaseColorHex(9) = 0
        Else
            BaseColorHex(0) = 60
            BaseColorHex(1) = 50
            BaseColorHex(2) = 40
            BaseColorHex(3) = 32
            BaseColorHex(4) = 25
            BaseColorHex(5) = 19
            BaseColorHex(6) = 13
            BaseColorHex(7) = 7
            BaseColorHex(8) = 0
            BaseColorHex(9) = 0
        End If

        ' Only heights 0 to 9 can index the ten-entry colour tables; every draw below sits inside
        ' the range test on these bounds, so a height outside them draws nothing.
        StartLevel = 0
        EndLevel = 9

        ' -1 means no colour list, and the defaults above stay in force.
        LargerHex = -1

        ' A positive RuleVar 415 names the land colour list and RuleVar 416 the sea-ramp list; if
        ' a set rule's ID does not resolve to a list, the draw is abandoned rather than falling
        ' back to defaults.
        If game.Data.RuleVar(415) > 0 And originalLand = False Then
            LargerHex = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(415))
            If LargerHex = -1 Then Exit Sub
        End If

        If game.Data.RuleVar(416) > 0 And originalLand = True Then
            LargerHex = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(416))
            If LargerHex = -1 Then Exit Sub
        End If

        If LargerHex > -1 Then

            ' Rows are read from 0 up to and including Length. Columns 0 to 2 are base RGB and 4
            ' to 6 line RGB, given as 0-255 text and scaled to fractions. Column 3 is base alpha,
            ' kept in 0-255, and column 7 is line alpha, scaled so that 255 becomes exactly 1, the
            ' untinted-line switch.
            For d = 0 To game.Data.StringListObj(LargerHex).Length
                j = d
                ' The sea ramp stores rows in reverse: row 0 fills level 9 and row 2 fills level
                ' 7.
                If originalLand = True Then j = 9 - d

                BaseRed(j) = Val(game.Data.StringListObj(LargerHex).Data(d, 0)) / 255
                BaseGreen(j) = Val(game.Data.StringListObj(LargerHex).Data(d, 1)) / 255
                BaseBlue(j) = Val(game.Data.StringListObj(LargerHex).Data(d, 2)) / 255
                BaseColorHex(j) = Val(game.Data.StringListObj(LargerHex).Data(d, 3))

                lineRedHex(j) = Val(game.Data.StringListObj(LargerHex).Data(d, 4)) / 255
                lineGreenHex(j) = Val(game.Data.StringListObj(LargerHex).Data(d, 5)) / 255
                lineBlueHex(j) = Val(game.Data.StringListObj(LargerHex).Data(d, 6)) / 255
                lineTransHex(j) = Val(game.Data.StringListObj(LargerHex).Data(d, 7)) / 255

            Next
        End If

        l = 0

        ' Cell size in pixels for every sprite sheet: 32x24 at Zoom -1, 64x48 at Zoom 0, 128x96
        ' otherwise.
        If Zoom = 0 Then
            CellWidth = 64
            CellHeight = 48
        ElseIf Zoom = -1 Then
            CellWidth = 32
            CellHeight = 24
        Else
            CellWidth = 128
            CellHeight = 96
        End If

        If HexHeightMap.cHeight >= StartLevel And HexHeightMap.cHeight <= EndLevel Then
            ' c is the target alpha for the hex's own height; land at cHeight 2 on the default
            ' ramp gives 40.
            c = BaseColorHex(HexHeightMap.cHeight)

            ' On the interior-sea pass a sea hex uses level 0's alpha, while its colour still
            ' comes from its own cHeight.
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True And forInteriorSea = True Then
                c = BaseColorHex(0)
            End If

            ' The white hex sprite is tinted with the level colour at alpha c/255 (40 gives about
            ' 0.157), and r records 40 as the alpha now present, for later layers to build on.
            If c > 0 And c < 255 Then
                DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), New Rectangle(0, 0, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight), BaseRed(HexHeightMap.cHeight), BaseGreen(HexHeightMap.cHeight), BaseBlue(HexHeightMap.cHeight), c / 255, gBitmap)
                r = c
            End If

            ' On the interior-sea pass, sea hexes get only the base tint.
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True Then
                If forInteriorSea = True Then
                    Exit Sub
                End If
            End If

            ReDim NearMap(6)

            ' Each neighbour gets its own HexHeightMapData from the coordinates this hex reports;
            ' whether it lies on the map is checked separately through neighbourCoord(d).onmap in
            ' the tests below.
            For d = 1 To 6
                NearMap(d) = New HexHeightMapData(game, HexHeightMap.neighbourCoord(d).x, HexHeightMap.neighbourCoord(d).y, HexHeightMap.neighbourCoord(d).map, forInteriorSea)
            Next

            ReDim MaxHeight(6)

            ' Extension segments are decided only for land-ramp hexes above height 0, and only
            ' toward on-map neighbours that are also above 0.
            If originalLand = False Then

                If HexHeightMap.cHeight > 0 Then

                    For d = 1 To 6
                        If HexHeightMap.neighbourCoord(d).onmap = True And NearMap(d).cHeight > 0 Then

                            ' j is the direction one step clockwise past the opposite of d, and dy
                            ' is one step further. For d = 1 the opposite is 4, so j = 5 and dy =
                            ' 6; for d = 3 the opposite is 6, which wraps, so j = 1 and dy = 2.
                            j = d + 3
                            If j > 6 Then j = j - 6
                            j = j + 1
                            If j > 6 Then j = 1

                            dy = j + 1
                            If dy > 6 Then dy = 1

                            ' nDirectionEntry2 is the previous direction (d - 1, with 1 wrapping
                            ' to 6), nPresentDirectionCheck the next one, and nDirectionEntry3 the
                            ' one two back; for d = 1 these are 6, 2 and 5.
                            nDirectionEntry2 = d - 1
                            If nDirectionEntry2 < 1 Then nDirectionEntry2 = 6

                            compoundShadowLvl = nDirectionEntry2 + 3

                            nPresentDirectionCheck = d + 1

                            If nPresentDirectionCheck > 6 Then nPresentDirectionCheck = 1

                            If compoundShadowLvl > 6 Then compoundShadowLvl = compoundShadowLvl - 6

                            nDirectionEntry3 = nDirectionEntry2 - 1
                            If nDirectionEntry3 < 1 Then nDirectionEntry3 = 6

                            ' RiverType is indexed 0 to 5, hence d - 1. The river type index
                            ' counts here only if that river has height 1 or more on this edge;
                            ' otherwise it is treated as -1.
                            cRiverHeight = game.Data.MapObj(0).HexObj(cx, cy).RiverType(d - 1)
                            If cRiverHeight > -1 Then
                                If game.Data.RiverTypeObj(cRiverHeight).GetRiverHeight(game, cx, cy, d - 1) < 1 Then cRiverHeight = -1
                            End If

                            nRiverHeight = game.Data.MapObj(0).HexObj(cx, cy).RiverType(nDirectionEntry2 - 1)
                            If nRiverHeight > -1 Then
                                If game.Data.RiverTypeObj(nRiverHeight).GetRiverHeight(game, cx, cy, nDirectionEntry2 - 1) < 1 Then nRiverHeight = -1
                            End If

                            ' With no raised river on edge d or on the previous edge, extension
                            ' needs the neighbour to have river height applied on its edge j while
                            ' this hex has none on d or on the previous edge.
                            If cRiverHeight = -1 And nRiverHeight = -1 Then

                                If NearMap(d).riverHeightApplied(j) = 1 Then

                                    If HexHeightMap.riverHeightApplied(d) = 0 AndAlso HexHeightMap.riverHeightApplied(nDirectionEntry2) = 0 Then

                                        IteratedLand = True
                                        ' IteratedLand survives only if this hex's first line is
                                        ' strictly above the first line of neighbours d and d - 1
                                        ' whenever those are 1 or more, and the previous, current
                                        ' and next neighbours are all on the map.
                                        If HexHeightMap.lineHeightLevel(1) <= NearMap(nDirectionEntry2).lineHeightLevel(1) And NearMap(nDirectionEntry2).lineHeightLevel(1) >= 1 Then IteratedLand = False
                                        If HexHeightMap.lineHeightLevel(1) <= NearMap(d).lineHeightLevel(1) And NearMap(d).lineHeightLevel(1) >= 1 Then IteratedLand = False
                                        If HexHeightMap.neighbourCoord(d).onmap = False Then IteratedLand = False
                                        If HexHeightMap.neighbourCoord(nDirectionEntry2).onmap = False Then IteratedLand = False
                                        If HexHeightMap.neighbourCoord(nPresentDirectionCheck).onmap = False Then IteratedLand = False

                                        If IteratedLand = True Then
                                            ExtendCail = True
                                            MaxHeight(d) = 1
                                        End If
                                    End If

                                End If
                            Else

                                ' At least one raised river touches edge d or the previous edge;
                                ' the neighbour's own edge j (0-based, j - 1) must also carry a
                                ' raised river before any extension is considered.
                                adjRiverHeight = game.Data.MapObj(0).HexObj(HexHeightMap.neighbourCoord(d).x, HexHeightMap.neighbourCoord(d).y).RiverType(j - 1)
                                If adjRiverHeight > -1 Then
                                    If game.Data.RiverTypeObj(adjRiverHeight).GetRiverHeight(game, HexHeightMap.neighbourCoord(d).x, HexHeightMap.neighbourCoord(d).y, j - 1) < 1 Then adjRiverHeight = -1
                                End If

                                If adjRiverHeight > -1 Then

                                    ' The rules below run in order and overwrite RiverExtend, so
                                    ' their order matters. The equal-height and three-line tests
                                    ' can set it; the height-difference test then clears it unless
                                    ' neighbours d and d - 1 differ by exactly 1; the next two
                                    ' tests can set it again; and every test from the zero-height
                                    ' one onward only clears it, so those have the final say.
                                    RiverExtend = False

                                    ' A candidate edge is one where the higher of the two side
                                    ' neighbours is exactly this hex's height, or where a
                                    ' neighbour two steps around either way has three lines.
                                    If Math.Max(NearMap(nDirectionEntry2).cHeight, NearMap(d).cHeight) = HexHeightMap.cHeight Then RiverExtend = True

                                    If NearMap(nPresentDirectionCheck).maxLines = 3 Then RiverExtend = True
                                    If NearMap(nDirectionEntry3).maxLines = 3 Then RiverExtend = True

                                    If Math.Abs(NearMap(nDirectionEntry2).cHeight - NearMap(d).cHeight) = 1 Then

                                    Else
                                        RiverExtend = False
                                    End If

                                    ' A drop of two or more toward d, with the previous neighbour
                                    ' at or above this hex, re-enables the extension even after
                                    ' the difference test; for example own height 4, neighbour d
                                    ' at 2 and previous neighbour at 4.
                                    If HexHeightMap.cHeight > NearMap(d).cHeight + 1 And HexHeightMap.cHeight <= NearMap(nDirectionEntry2).cHeight Then
                                        RiverExtend = True
                                    End If

                                    ' And binds tighter than Or, so this reads as: a raised river
                                    ' on the previous edge not yet applied there, or a raised
                                    ' river on edge d not yet applied there.
                                    If nRiverHeight > -1 And HexHeightMap.riverHeightApplied(nDirectionEntry2) < 1 Or cRiverHeight > -1 And HexHeightMap.riverHeightApplied(d) < 1 Then
                                        If NearMap(d).riverHeightApplied(j) > 0 Or NearMap(d).riverHeightApplied(dy) > 0 Then
                                            RiverExtend = True
                                        End If

                                    End If

                                    ' A neighbour at height 0 on either side always cancels the
                                    ' extension.
                                    If NearMap(nDirectionEntry2).cHeight = 0 Or NearMap(d).cHeight = 0 Then RiverExtend = False

                                    If nRiverHeight > -1 Then

                                        ' With a river on the previous edge, the neighbour two
                                        ' steps back cancels the extension when it is no higher
                                        ' than the previous neighbour and lower than this hex.
                                        If NearMap(nDirectionEntry3).cHeight <= NearMap(nDirectionEntry2).cHeight And NearMap(nDirectionEntry3).cHeight < HexHeightMap.cHeight Then
                                            RiverExtend = False
                                        End If
                                    End If

                                    ' A neighbour exactly three levels above this hex, on either
                                    ' side, blocks the extension.
                                    If NearMap(d).cHeight - HexHeightMap.cHeight = 3 Then
                                        RiverExtend = False
                                    End If

                                    If NearMap(nDirectionEntry2).cHeight - HexHeightMap.cHeight = 3 Then
                                        RiverExtend = False
                                    End If

                                    ' A hex that has lines but whose first line sits at level 0
                                    ' gets no extension.
                                    If HexHeightMap.maxLines > 0 And HexHeightMap.lineHeightLevel(1) = 0 Then RiverExtend = False

                                    ' When this hex's first line matches a neighbour's first line,
                                    ' the extension is dropped unless the previous edge carries a
                                    ' river; both this block and the next one test only that
                                    ' previous edge.
                                    If HexHeightMap.lineHeightLevel(1) = NearMap(nDirectionEntry2).lineHeightLevel(1) And NearMap(nDirectionEntry2).lineHeightLevel(1) >= 1 Then

                                        If game.Data.MapObj(0).HexObj(cx, cy).RiverType(nDirectionEntry2 - 1) = -1 Then
                                            RiverExtend = False
                                        End If

                                    End If

                                    If HexHeightMap.lineHeightLevel(1) = NearMap(d).lineHeightLevel(1) And NearMap(d).lineHeightLevel(1) >= 1 Then

                                        If game.Data.MapObj(0).HexObj(cx, cy).RiverType(nDirectionEntry2 - 1) = -1 Then
                                            RiverExtend = False
                                        End If

                                    End If

                                    ' A match against a neighbour's second line drops the
                                    ' extension only when neither edge d nor the previous edge has
                                    ' a river.
                                    If HexHeightMap.lineHeightLevel(1) = NearMap(nDirectionEntry2).lineHeightLevel(2) And NearMap(nDirectionEntry2).lineHeightLevel(2) >= 1 Then

                                        If game.Data.MapObj(0).HexObj(cx, cy).RiverType(nDirectionEntry2 - 1) = -1 And game.Data.MapObj(0).HexObj(cx, cy).RiverType(d - 1) = -1 Then
                                            RiverExtend = False
                                        End If

                                    End If

                                    If HexHeightMap.lineHeightLevel(1) = NearMap(d).lineHeightLevel(2) And NearMap(d).lineHeightLevel(2) >= 1 Then

                                        If game.Data.MapObj(0).HexObj(cx, cy).RiverType(nDirectionEntry2 - 1) = -1 And game.Data.MapObj(0).HexObj(cx, cy).RiverType(d - 1) = -1 Then
                                            RiverExtend = False
                                        End If

                                    End If

                                    ' A hex with three lines, or an off-map neighbour d, never
                                    ' gets an extension.
                                    If HexHeightMap.maxLines = 3 Then RiverExtend = False

                                    If HexHeightMap.neighbourCoord(d).onmap = False Then RiverExtend = False

                                    If RiverExtend = True Then
                                        ExtendCail = True
                                        MaxHeight(d) = 1
                                    End If

                                End If

                            End If

                        End If
                    Next

                End If
            End If

            ' Beaches are drawn only for land-ramp hexes and never for an interior sea hex;
            ' pFullyExploredVersion is always True at this point.
            If pFullyExploredVersion = True And originalLand = False And Not (game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True And game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).Interior = True) Then   ' underlying heightmap for some land foundations e.g. beaches

                b = -1

                ' Without a coastline list from RuleVar 417, no beach is drawn.
                If game.Data.RuleVar(417) > 0 Then
                    b = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(417))
                End If

                If b > -1 Then

                    Dim HexSeaObject As Integer
                    Dim LandHexConnect As Integer

                    ' CoastlineObject(d) starts at 1 and drops to 0 for each sea neighbour,
                    ' building the six flags for SPRITE64. HexSeaObject counts sea neighbours, and
                    ' LandHexConnect counts land neighbours that touch sea further round.
                    ReDim CoastlineObject(6)
                    HexSeaObject = 0
                    ReDim UseLine(6)
                    LandHexConnect = 0

                    For d = 1 To 6
                        CoastlineObject(d) = 1
                        UseLine(d) = False

                        If HexHeightMap.neighbourCoord(d).onmap = True Then

                            ' A hex of landscape type 44 skips every neighbour test, so its flags
                            ' stay at 1, both counts stay 0, and no beach is drawn for it.
                            If game.Data.MapObj(0).HexObj(cx, cy).LandscapeType <> 44 Then

                                ' A sea neighbour counts only while this hex's height is 0 or
                                ' above.
                                If NearMap(d).seaHex = True And HexHeightMap.cHeight >= 0 Then

                                    ' set sea links
                                    CoastlineObject(d) = 0
                                    HexSeaObject += 1

                                Else

                                    j = d + 3
                                    If j > 6 Then j = j - 6
                                    j = j + 1
                                    If j > 6 Then j = 1

                                    ' for adjacent links but not sea links
                                    If NearMap(d).neighbourCoord(j).onmap = True And NearMap(d).cHeight >= 0 Then

                                        ' A land neighbour whose own neighbour one step past the
                                        ' opposite direction is sea marks that edge in UseLine.
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(NearMap(d).neighbourCoord(j).x, NearMap(d).neighbourCoord(j).y).LandscapeType).IsSea = True Then

                                            UseLine(d) = True
                                            LandHexConnect += 1

                                        End If

                                    End If

                                    If NearMap(d).neighbourCoord(j).onmap = True And NearMap(d).seaHex = True And HexHeightMap.cHeight >= 0 Then

                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(NearMap(d).neighbourCoord(j).x, NearMap(d).neighbourCoord(j).y).LandscapeType).IsSea = False Then

                                            If game.Data.MapObj(0).HexObj(NearMap(d).neighbourCoord(j).x, NearMap(d).neighbourCoord(j).y).HeightLevel >= 0 Then

                                                UseLine(d) = True
                                                LandHexConnect += 1

                                            End If
                                        End If

                                    End If

                                End If
                            End If
                        End If

                    Next

                    ' Beach colours start from a sandy default and are then replaced from the
                    ' list.
                    If HexSeaObject > 0 Or LandHexConnect > 0 Then

                        CoastLineRed = 0.9
                        CoastLineGreen = 0.8
                        CoastLineBlue = 0.7

                        CoastlineScheme = 175

                        If b > -1 Then

                            ' Each row overwrites the previous one, so the colours and alpha used
                            ' come from the last row read.
                            For d = 0 To game.Data.StringListObj(b).Length
                                j = d
                                If originalLand = True Then j = 9 - d

                                CoastLineRed = Val(game.Data.StringListObj(b).Data(d, 0)) / 255
                                CoastLineGreen = Val(game.Data.StringListObj(b).Data(d, 1)) / 255
                                CoastLineBlue = Val(game.Data.StringListObj(b).Data(d, 2)) / 255
                                CoastlineScheme = Val(game.Data.StringListObj(b).Data(d, 3))

                            Next
                        End If

                        ' When any neighbour is sea, the beach sprite is chosen from the six 0/1
                        ' flags: SPRITE64 turns them into a sprite code, and SHEETX and SHEETY
                        ' give its cell, which is scaled by the cell size. CoastlineScheme is the
                        ' alpha out of 255, so 175 gives about 0.69, and 0 skips the draw.
                        If HexSeaObject > 0 Then

                            For d = 1 To 6
                                UseLine(d) = False
                            Next

                            DirectionComb = game.SPRITE64(CoastlineObject(1), CoastlineObject(2), CoastlineObject(3), CoastlineObject(4), CoastlineObject(5), CoastlineObject(6))

                            If CoastlineScheme > 0 Then
                                DrawSimplePart2ColouredNew(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_BEACH, Zoom), New Rectangle(game.SHEETX(DirectionComb) * CellWidth, game.SHEETY(DirectionComb) * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight), CoastLineRed, CoastLineGreen, CoastLineBlue, CoastlineScheme / 255)
                            End If   ' end of if coastline scheme exists

                        End If   '   hex sea present

                        For d = 1 To 6
                            If UseLine(d) = True Then
                                EndHexLeft = 4
                                EndHexRight = d - 1
                            End If
                        Next

                    End If
                End If
            End If

            ' beaches end

            For l = HexHeightMap.maxLines To 1 Step -1

                ' Lines are processed from the highest index down to 1, each at its own height
                ' level; a level of -999 or below marks an absent line, which is skipped.
                If HexHeightMap.lineHeightLevel(l) > -999 Then

                    ' Fresh arrays for each line, so nothing carries over from the line drawn
                    ' before.
                    ReDim HexUsePresentHeight(6)
                    LineLimitHex = False
                    ReDim HexUsePresentLine(6)
                    ReDim CellPosVertical(6)
                    ReDim NearBaseSpriteHeightLevel(6)
                    ReDim SprLinePos(6)

                    For d = 1 To 6

                        ' An edge whose neighbour is no higher than this line gets 0 in both
                        ' arrays, meaning the contour runs along it. LineLimitHex notes that at
                        ' least one such edge exists; without one, nothing is drawn for this line.
                        If HexHeightMap.neighbourHeight(d) <= HexHeightMap.lineHeightLevel(l) Then
                            HexUsePresentHeight(d) = 0
                            LineLimitHex = True
                            HexUsePresentLine(d) = 0
                        Else
                            HexUsePresentHeight(d) = 1
                            HexUsePresentLine(d) = 1
                        End If

                    Next

                    ' Raised edges are pruned in direction order and the arrays are updated in
                    ' place, so an edge cleared here already counts as lowered when the following
                    ' directions test their neighbours.
                    For d = 1 To 6   ' remove lines when not needed on small sprites

                        If HexUsePresentHeight(d) = 1 Then

                            prevDir = d - 1
                            nextDir = d + 1

                            If prevDir < 1 Then prevDir = 6
                            If nextDir > 6 Then nextDir = 1

                            ' A raised edge between two lowered edges is dropped, and marked in
                            ' SprLinePos, when that neighbour has lines and its line at this index
                            ' sits at a different level.
                            If HexUsePresentHeight(prevDir) = 0 And HexUsePresentHeight(nextDir) = 0 Then

                                If NearMap(d).maxLines > 0 Then
                                    If NearMap(d).lineHeightLevel(l) <> HexHeightMap.lineHeightLevel(l) Then
                                        HexUsePresentLine(d) = 0
                                        HexUsePresentHeight(d) = 0
                                        SprLinePos(d) = True
                                    End If
                                End If

                            End If

                            If HexUsePresentHeight(d) = 1 Then
                                ' j is the direction opposite d, and the two entries are the
                                ' directions either side of it as seen from the neighbour; for d =
                                ' 2, j = 5, before = 4 and now = 6.
                                j = d + 3
                                If j > 6 Then j = j - 6

                                nDirectionEntryBefore = j - 1
                                If nDirectionEntryBefore < 1 Then nDirectionEntryBefore = 6

                                nDirectionEntryNow = j + 1
                                If nDirectionEntryNow > 6 Then nDirectionEntryNow = 1

                                ' Each side of the raised edge must either be lowered or have a
                                ' river of positive height on the neighbour's matching edge.
                                If (HexUsePresentHeight(nextDir) = 0 Or NearMap(d).HexRiverHeight(nDirectionEntryBefore) > 0) And (HexUsePresentHeight(prevDir) = 0 Or NearMap(d).HexRiverHeight(nDirectionEntryNow) > 0) Then

                                    If NearMap(d).maxLines > 0 And (NearMap(d).HexRiverHeight(nDirectionEntryBefore) > 0 Or NearMap(d).HexRiverHeight(nDirectionEntryNow) > 0) Then

                                        ' Only a neighbour less than two levels above this line
                                        ' qualifies; a line at level 3 with a neighbour at height
                                        ' 4 does.
                                        If NearMap(d).cHeight - 2 < HexHeightMap.lineHeightLevel(l) Then

                                            ' The first line is kept when the neighbour's first
                                            ' line is at the same level; otherwise the edge is
                                            ' lowered if either side neighbour has its line at
                                            ' this index at this same level.
                                            If l = 1 And NearMap(d).lineHeightLevel(l) = HexHeightMap.lineHeightLevel(l) Then

                                            Else

                                                If HexHeightMap.lineHeightLevel(l) = NearMap(nextDir).lineHeightLevel(l) Then
                                                    HexUsePresentLine(d) = 0
                                                    SprLinePos(d) = True
                                                    HexUsePresentHeight(d) = 0
                                                End If
                                                If HexHeightMap.lineHeightLevel(l) = NearMap(prevDir).lineHeightLevel(l) Then
                                                    HexUsePresentLine(d) = 0
                                                    SprLinePos(d) = True
                                                    HexUsePresentHeight(d) = 0
                                                End If

                                            End If

                                        End If

                                    End If
                                End If

                            End If

                        End If

                    Next

                    For d = 1 To 6

                        ' NearBaseSpriteHeightLevel picks the edge sprite variant: 0 when both
                        ' side neighbours are level, 1 when the previous one is higher, 2 when the
                        ' next one is higher.
                        NearBaseSpriteHeightLevel(d) = 0

                        If HexUsePresentLine(d) = 1 Then
                            prevDir = d - 1
                            nextDir = d + 1
                            If prevDir < 1 Then prevDir = 6
                            If nextDir > 6 Then nextDir = 1

                            If originalLand = True Then

                                ' On the sea ramp any non-sea side neighbour counts as height 9,
                                ' so a land side always outranks a sea side; a sea neighbour at 2
                                ' on the previous side against land on the next side gives 2
                                ' versus 9, hence variant 2.
                                AltSprX1 = NearMap(prevDir).cHeight
                                AltSprX2 = NearMap(nextDir).cHeight
                                If NearMap(prevDir).seaHex = False Then AltSprX1 = 9
                                If NearMap(nextDir).seaHex = False Then AltSprX2 = 9
                                If AltSprX1 > AltSprX2 Then
                                    NearBaseSpriteHeightLevel(d) = 1
                                End If
                                If AltSprX1 < AltSprX2 Then
                                    NearBaseSpriteHeightLevel(d) = 2
                                End If

                            Else
                                If NearMap(prevDir).cHeight > NearMap(nextDir).cHeight Then NearBaseSpriteHeightLevel(d) = 1
                                If NearMap(prevDir).cHeight < NearMap(nextDir).cHeight Then NearBaseSpriteHeightLevel(d) = 2
                            End If

                            If originalLand = False Then

                                ' On the land ramp a raised river on a side edge overrides the
                                ' comparison when this line sits one level below the hex height. A
                                ' river on the previous edge gives 2 and a river on the next edge
                                ' gives 1; when both apply the next edge wins, because it is
                                ' tested last.
                                riverObjectHere(prevDir) = game.Data.MapObj(0).HexObj(cx, cy).RiverType(prevDir - 1)
                                If riverObjectHere(prevDir) > -1 Then
                                    If game.Data.RiverTypeObj(riverObjectHere(prevDir)).GetRiverHeight(game, cx, cy, prevDir - 1) < 1 Then riverObjectHere(prevDir) = -1
                                End If

                                riverObjectHere(nextDir) = game.Data.MapObj(0).HexObj(cx, cy).RiverType(nextDir - 1)
                                If riverObjectHere(nextDir) > -1 Then
                                    If game.Data.RiverTypeObj(riverObjectHere(nextDir)).GetRiverHeight(game, cx, cy, nextDir - 1) < 1 Then riverObjectHere(nextDir) = -1
                                End If

                                If riverObjectHere(prevDir) > -1 Then
                                    RiverDrop = 1
                                    If HexHeightMap.lineHeightLevel(l) = HexHeightMap.cHeight - RiverDrop Then
                                        NearBaseSpriteHeightLevel(d) = 2
                                    End If
                                End If

                                If riverObjectHere(nextDir) > -1 Then
                                    RiverDrop = 1
                                    If HexHeightMap.lineHeightLevel(l) = HexHeightMap.cHeight - RiverDrop Then
                                        NearBaseSpriteHeightLevel(d) = 1
                                    End If

                                End If

                            End If

                            ' An edge with raised neighbours on both sides, or off the map, draws
                            ' no line of its own.
                            If HexUsePresentHeight(prevDir) > 0 And HexUsePresentHeight(nextDir) > 0 Then HexUsePresentLine(d) = 0
                            If HexHeightMap.neighbourCoord(d).onmap = False Then HexUsePresentLine(d) = 0

                        End If
                    Next

                    lineLimitPresent = False

                    For d = 1 To 6

                        ' Each remaining line edge looks for a line in the neighbour at the same
                        ' level. A match at a different index becomes class 3, with that index
                        ' stored in CellPosVertical, and the edge is drawn with a join piece. No
                        ' match, or a match at the same index, becomes class 2 and uses the
                        ' ordinary sprite piece.
                        If HexUsePresentLine(d) = 1 Then
                            foundLine = 999

                            For j = 1 To NearMap(d).maxLines

                                If NearMap(d).lineHeightLevel(j) = HexHeightMap.lineHeightLevel(l) Then
                                    foundLine = j
                                    Exit For
                                End If
                            Next

                            If foundLine < 999 And foundLine <> l Then ' this line at a separate level to under conditions of a total thick line

                                HexUsePresentLine(d) = 3
                                CellPosVertical(d) = foundLine
                                lineLimitPresent = True
                            Else
                                ' under these conditions we break up a sprite
                                HexUsePresentLine(d) = 2

                            End If
                        End If

                    Next

                    If LineLimitHex = True Then

                        ' Without any class 3 edge, the whole cell is drawn as one sprite chosen
                        ' by the six raised flags.
                        If lineLimitPresent = False Then
                            SpriteCode = game.SPRITE64(HexUsePresentHeight(1), HexUsePresentHeight(2), HexUsePresentHeight(3), HexUsePresentHeight(4), HexUsePresentHeight(5), HexUsePresentHeight(6))

                            ' c is the target alpha for this line's height level, and
                            ' changeHexHeight picks its colours.
                            c = BaseColorHex(HexHeightMap.lineHeightLevel(l))

                            changeHexHeight = HexHeightMap.lineHeightLevel(l)

                            If c > 0 And c < 255 Then

                                ' Only the extra alpha needed is laid down: a layer of alpha a
                                ' over an existing r reaches c when a = 255(c - r)/(255 - r). With
                                ' r = 40 and c = 50 that is 2550/215, about 11.9, stored as 12,
                                ' and r becomes 50. r only ever holds 0 or some c below 255, so
                                ' the divisor is never zero.
                                effectTransparency = (255 * (c - r)) / (255 - r)

                                ' Each line index has its own shadow sheet; indices other than 1
                                ' to 3 draw no shadow.
                                If l = 1 Then
                                    DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth, game.SHEETY(SpriteCode) * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight), BaseRed(changeHexHeight), BaseGreen(changeHexHeight), BaseBlue(changeHexHeight), effectTransparency / 255)
                                End If
                                If l = 2 Then
                                    DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW2, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth, game.SHEETY(SpriteCode) * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight), BaseRed(changeHexHeight), BaseGreen(changeHexHeight), BaseBlue(changeHexHeight), effectTransparency / 255)
                                End If
                                If l = 3 Then
                                    DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW3, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth, game.SHEETY(SpriteCode) * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight), BaseRed(changeHexHeight), BaseGreen(changeHexHeight), BaseBlue(changeHexHeight), effectTransparency / 255)
                                End If

                                r = c
                            End If

                            ' A line alpha of exactly 1 (255 in a string list) draws the line
                            ' sprite untinted; any other value tints it with the line colour at
                            ' that alpha, which for the default land ramp is white at 0.25.
                            If lineTransHex(changeHexHeight) = 1 Then
                                If l = 1 Then
                                    DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth, game.SHEETY(SpriteCode) * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight))
                                End If

                                If l = 2 Then
                                    DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth, game.SHEETY(SpriteCode) * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight))
                                End If

                                If l = 3 Then
                                    DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth, game.SHEETY(SpriteCode) * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight))
                                End If
                            Else

                                If l = 1 Then
                                    DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth, game.SHEETY(SpriteCode) * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight), lineRedHex(changeHexHeight), lineGreenHex(changeHexHeight), lineBlueHex(changeHexHeight), lineTransHex(changeHexHeight))
                                End If

                                If l = 2 Then
                                    DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth, game.SHEETY(SpriteCode) * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight), lineRedHex(changeHexHeight), lineGreenHex(changeHexHeight), lineBlueHex(changeHexHeight), lineTransHex(changeHexHeight))
                                End If

                                If l = 3 Then
                                    DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth, game.SHEETY(SpriteCode) * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight), lineRedHex(changeHexHeight), lineGreenHex(changeHexHeight), lineBlueHex(changeHexHeight), lineTransHex(changeHexHeight))
                                End If

                            End If

                        ElseIf lineLimitPresent = True Then

                            ' In per-segment mode the cell is cut into the seven SegX pieces, so
                            ' class 3 edges can use join pieces while the rest still come from the
                            ' whole sprite. HexHeight keeps the highest alpha any piece reaches,
                            ' starting from r, and becomes r after the loop; every piece computes
                            ' its extra alpha against the same r.
                            HexHeight = r

                            ' d = 0 is the centre piece, which always takes the last branch.
                            For d = 0 To 6

                                If d >= 1 And d <= 3 And HexUsePresentLine(d) = 3 And l > 1 Then

                                    CHx = 0
                                    CHy = 0
                                    CHz = 0

                                    SheetH = (d - 1) * 2
                                    SheetL = 0

                                    If NearBaseSpriteHeightLevel(d) = 1 Then SheetH += 1

                                    If CellPosVertical(d) = 1 And l = 2 Then SheetL = 0
                                    If CellPosVertical(d) = 3 And l = 2 Then SheetL = 1
                                    If CellPosVertical(d) = 1 And l = 3 Then SheetL = 2
                                    If CellPosVertical(d) = 2 And l = 3 Then SheetL = 3

                                    c = BaseColorHex(HexHeightMap.lineHeightLevel(l))
                                    HexCurrentHeight2 = HexHeightMap.lineHeightLevel(l)

                                    If c > 0 And c < 255 Then

                                        ' Same extra-alpha formula as the whole-sprite case,
                                        ' against the r held before this loop.
                                        effectTransparency = (255 * (c - r)) / (255 - r)

                                        ' display the shadow foundation for the line(s)
                                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(SheetL * CellWidth + SegX(d), SheetH * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)), BaseRed(HexCurrentHeight2), BaseGreen(HexCurrentHeight2), BaseBlue(HexCurrentHeight2), effectTransparency / 255)
                                        ' The piece's target alpha raises HexHeight, so the next
                                        ' line layer starts from it.
                                        If c > HexHeight Then
                                            HexHeight = c
                                        End If

                                    End If

                                    If lineTransHex(HexCurrentHeight2) = 1 Then
                                        DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(SheetL * CellWidth + SegX(d), SheetH * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)))
                                    Else
                                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(SheetL * CellWidth + SegX(d), SheetH * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)), lineRedHex(HexCurrentHeight2), lineGreenHex(HexCurrentHeight2), lineBlueHex(HexCurrentHeight2), lineTransHex(HexCurrentHeight2))
                                    End If

                                ElseIf d >= 4 And d <= 6 And HexUsePresentLine(d) = 3 And CellPosVertical(d) = 1 Then

                                    CHx = 0
                                    CHy = 0
                                    CHz = 0

                                    SheetH = (d - 1) * 2
                                    SheetL = 0

                                    If d = 5 Then SheetH += 2
                                    If d = 6 Then SheetH -= 2
                                    If NearBaseSpriteHeightLevel(d) = 2 Then SheetH += 1

                                    If d = 4 Then
                                        If CellPosVertical(d) = 1 And l = 2 Then SheetL = 0
                                        If CellPosVertical(d) = 3 And l = 2 Then SheetL = 1
                                        If CellPosVertical(d) = 1 And l = 3 Then SheetL = 2
                                        If CellPosVertical(d) = 2 And l = 3 Then SheetL = 3
                                    ElseIf d = 5 Or d = 6 Then
                                        If CellPosVertical(d) = 1 And l = 2 Then SheetL = 3
                                        If CellPosVertical(d) = 3 And l = 2 Then SheetL = 2
                                        If CellPosVertical(d) = 1 And l = 3 Then SheetL = 1
                                        If CellPosVertical(d) = 2 And l = 3 Then SheetL = 0
                                    End If

                                    c = BaseColorHex(HexHeightMap.lineHeightLevel(l))
                                    HexCurrentHeight2 = HexHeightMap.lineHeightLevel(l)

                                    If c > 0 And c < 255 Then

                                        effectTransparency = (255 * (c - r)) / (255 - r)

                                        ' display the shadow foundation for the line(s)
                                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(SheetL * CellWidth + SegX(d), SheetH * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)), BaseRed(HexCurrentHeight2), BaseGreen(HexCurrentHeight2), BaseBlue(HexCurrentHeight2), effectTransparency / 255)
                                        If c > HexHeight Then
                                            HexHeight = c
                                        End If

                                    End If

                                    If lineTransHex(HexCurrentHeight2) = 1 Then
                                        DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(SheetL * CellWidth + SegX(d), SheetH * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)))
                                    Else
                                        DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(SheetL * CellWidth + SegX(d), SheetH * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)), lineRedHex(HexCurrentHeight2), lineGreenHex(HexCurrentHeight2), lineBlueHex(HexCurrentHeight2), lineTransHex(HexCurrentHeight2))
                                    End If

                                Else

                                    ' The centre piece and every other edge draw their own SegX
                                    ' piece cut from the whole-hex sprite for the six raised
                                    ' flags, so the cell stays complete around the join pieces.
                                    SpriteCode = game.SPRITE64(HexUsePresentHeight(1), HexUsePresentHeight(2), HexUsePresentHeight(3), HexUsePresentHeight(4), HexUsePresentHeight(5), HexUsePresentHeight(6))

                                    c = BaseColorHex(HexHeightMap.lineHeightLevel(l))
                                    HexCurrentHeight2 = HexHeightMap.lineHeightLevel(l)

                                    If c > 0 And c < 255 Then

                                        effectTransparency = (255 * (c - r)) / (255 - r)

                                        If l = 1 Then
                                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth + SegX(d), game.SHEETY(SpriteCode) * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)), BaseRed(HexCurrentHeight2), BaseGreen(HexCurrentHeight2), BaseBlue(HexCurrentHeight2), effectTransparency / 255)
                                        End If
                                        If l = 2 Then
                                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW2, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth + SegX(d), game.SHEETY(SpriteCode) * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)), BaseRed(HexCurrentHeight2), BaseGreen(HexCurrentHeight2), BaseBlue(HexCurrentHeight2), effectTransparency / 255)
                                        End If
                                        If l = 3 Then
                                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW3, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth + SegX(d), game.SHEETY(SpriteCode) * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)), BaseRed(HexCurrentHeight2), BaseGreen(HexCurrentHeight2), BaseBlue(HexCurrentHeight2), effectTransparency / 255)
                                        End If

                                        If c > HexHeight Then
                                            HexHeight = c
                                        End If

                                    End If

                                    If lineTransHex(HexCurrentHeight2) = 1 Then

                                        If l = 1 Then
                                            DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth + SegX(d), game.SHEETY(SpriteCode) * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)))
                                        End If
                                        If l = 2 Then
                                            DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth + SegX(d), game.SHEETY(SpriteCode) * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)))
                                        End If
                                        If l = 3 Then
                                            DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth + SegX(d), game.SHEETY(SpriteCode) * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)))
                                        End If
                                    Else

                                        If l = 1 Then
                                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth + SegX(d), game.SHEETY(SpriteCode) * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)), lineRedHex(HexCurrentHeight2), lineGreenHex(HexCurrentHeight2), lineBlueHex(HexCurrentHeight2), lineTransHex(HexCurrentHeight2))
                                        End If

                                        If l = 2 Then
                                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth + SegX(d), game.SHEETY(SpriteCode) * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)), lineRedHex(HexCurrentHeight2), lineGreenHex(HexCurrentHeight2), lineBlueHex(HexCurrentHeight2), lineTransHex(HexCurrentHeight2))
                                        End If

                                        If l = 3 Then
                                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(SpriteCode) * CellWidth + SegX(d), game.SHEETY(SpriteCode) * CellHeight + SegY(d), SegWidth(d), SegHeight(d)), New Rectangle(tx + SegX(d), ty + SegY(d), SegWidth(d), SegHeight(d)), lineRedHex(HexCurrentHeight2), lineGreenHex(HexCurrentHeight2), lineBlueHex(HexCurrentHeight2), lineTransHex(HexCurrentHeight2))
                                        End If
                                    End If

                                End If

                            Next

                            ' The next, lower line layer builds on the highest alpha any piece
                            ' reached.
                            r = HexHeight

                        End If

                    End If

                End If

            Next

            ' Extension pass for the directions flagged earlier, drawn last so it sits above all
            ' contour layers; it uses column 4 of the transition sheets.
            If ExtendCail = True And originalLand = False Then   ' underlying heightmap for some land foundations e.g. beaches

                For d = 1 To 6

                    If MaxHeight(d) = 1 And HexHeightMap.cHeight > 0 Then

                        SheetL = 4
                        ' nHex is the sheet row, 0 to 5 for directions 1 to 6, and
                        ' nDirectionEntry2 is again the previous direction.
                        nHex = d - 1

                        nDirectionEntry2 = d - 1
                        If nDirectionEntry2 < 1 Then nDirectionEntry2 = 6

                        ' Column 5 replaces column 4 when this hex and neighbours d and d - 1
                        ' share a height and neighbour d's second line is one level below it; for
                        ' example, all three at height 3 with that line at 2.
                        If HexHeightMap.cHeight = NearMap(d).cHeight And HexHeightMap.cHeight = NearMap(nDirectionEntry2).cHeight And NearMap(d).maxLines > 1 Then
                            If NearMap(d).lineHeightLevel(2) = HexHeightMap.cHeight - 1 Then
                                SheetL = 5
                            End If
                        End If

                        ' The segment uses the level one below this hex; cHeight is above 0 here,
                        ' so the index is at least 0.
                        c = BaseColorHex(HexHeightMap.cHeight - 1)
                        HexCurrentHeight2 = HexHeightMap.cHeight - 1

                        If c > 0 And c < 255 Then

                            effectTransparency = (255 * (c - r)) / (255 - r)

                            ' Unlike the contour layers, a shadow is drawn and r moved only when
                            ' the extra alpha is positive, so a level no darker than what is
                            ' already present adds nothing.
                            If effectTransparency > 0 Then
                                DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(SheetL * CellWidth, nHex * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight), BaseRed(HexCurrentHeight2), BaseGreen(HexCurrentHeight2), BaseBlue(HexCurrentHeight2), effectTransparency / 255)
                                r = c
                            End If

                        End If

                        ' A line alpha of 1 draws untinted, a value between 0 and 1 draws tinted,
                        ' and 0 skips the line entirely here.
                        If lineTransHex(HexCurrentHeight2) = 1 Then
                            DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(SheetL * CellWidth, nHex * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight))
                        ElseIf lineTransHex(HexCurrentHeight2) > 0 Then
                            DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(SheetL * CellWidth, nHex * CellHeight, CellWidth, CellHeight), New Rectangle(tx, ty, CellWidth, CellHeight), lineRedHex(HexCurrentHeight2), lineGreenHex(HexCurrentHeight2), lineBlueHex(HexCurrentHeight2), lineTransHex(HexCurrentHeight2))
                        End If

                    End If
                Next

            End If

        End If
    End Sub
End Class
