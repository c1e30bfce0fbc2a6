''' <summary>
''' Shows the combat preparation window for the selected target hex, where the player picks which
''' friendly units join a regular attack, ranged attack, air attack or air recon, chosen by
''' EditObj.OrderType. The constructor saves and overrides the map display modes, then calls Setup
''' and then View. Setup flags every eligible unit, collects it into EL and prunes the shared
''' EditObj.TempUnitList. View redraws the whole window from EL, TempUnitList and the
''' CombatPreviewStats output. Clicks on bullseye hexes or unit icons toggle membership in
''' TempUnitList and call View again; Switch changes the order type, so it must run Setup before
''' View. Escape, Cancel, Attack and Map all put back HideUnit and SpreadUnit.
''' </summary>
Public Class CombatSelectWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Subpart ids of the buttons that View creates. Zero means no button exists, and View removes
    ''' any non-zero one before it builds new ones, so buttons never pile up across redraws.
    ''' </summary>
    Private okid As Integer
    Private cancelid As Integer
    Private mapButId As Integer
    Private oktextid As Integer
    Private UL As UnitList
    Private DL As UnitList

    ''' <summary>
    ''' Snapshot of the selection and temporary coordinate lists, taken in the constructor when the
    ''' window opens.
    ''' </summary>
    Private oldUnitSelected As Integer
    Private oldSelectx As Integer
    Private oldSelecty As Integer
    ''' <summary>
    ''' HideUnit and SpreadUnit as they were found on entry. SpreadUnit is held here in an Integer
    ''' and turned back into a Boolean with CBool when it is restored.
    ''' </summary>
    Private oldMode1 As Integer
    Private oldMode2 As Integer
    Private oldTempCoordList As CoordList
    Private oldTempCoordLastMoveList As CoordList
    Private rlistobj As ListClass
    Private rlist2obj As ListClass

    Private rlistid As Integer
    Private rlist2id As Integer
    Private switchId As Integer
    ''' <summary>
    ''' Units eligible for the current order type, rebuilt by each Setup call. Bullseye clicks can
    ''' only add units listed here, and the Map button marks exactly these units as selectable.
    ''' </summary>
    Private EL As UnitList

    Public Sub New(ByRef tGame As GameClass)
        ' Creates a 1280 by 768 window; View later redraws a background of the same size.
        MyBase.New(tGame, 1280, 768, 8)

        ' The display modes are saved before they are overwritten, because every exit path writes
        ' these saved values back.
        oldMode1 = game.EditObj.HideUnit
        oldMode2 = game.EditObj.SpreadUnit
        ' Forces HideUnit to 1 and SpreadUnit on while the window is open.
        game.EditObj.HideUnit = 1
        game.EditObj.SpreadUnit = True

        oldUnitSelected = game.EditObj.UnitSelected
        oldSelectx = game.SelectX : oldSelecty = game.SelectY
        oldTempCoordList = game.EditObj.TempCoordList
        oldTempCoordLastMoveList = game.EditObj.TempCoordListLastMove
        ' Setup and View both read TempUnitList.counter, so the list must exist first. An existing
        ' list is kept, so earlier picks survive, but Setup then drops any pick that is no longer
        ' eligible.
        If IsNothing(game.EditObj.TempUnitList) = True Then game.EditObj.TempUnitList = New UnitList

        ' Setup must run before View, because View lays out the eligible and attacking panels from
        ' EL and from the pruned TempUnitList.
        Me.Setup()

        Me.View()

    End Sub

    ''' <summary>
    ''' Builds EL for the current order type and sets tempCanAttack on each unit it adds. It
    ''' finishes by removing from TempUnitList every unit that did not qualify, so View and the
    ''' attack only ever see valid attackers. It is run again after Switch changes the order type.
    ''' </summary>
    Public Sub Setup()
        ' Starts with an empty EL, so units found under a previous order type do not carry over.
        EL = New UnitList


        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim d As Integer
        Dim e As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim originhex As Coordinate
        Dim tcoord As Coordinate
        Dim i As Integer
        Dim unitnr As Integer
        Dim j As Integer
        Dim k As Integer
        Dim scanX As Integer
        Dim scanY As Integer
        Dim mdist As Integer
        Dim tx2 As Integer
        Dim ty2 As Integer
        Dim tx1 As Integer
        Dim ty1 As Integer
        Dim sfnr As Integer
        Dim acttype As Integer
        Dim actratio As Integer
        Dim acttemplength As Integer
        Dim unitgroup As Integer
        Dim tempBoolean As Boolean
        Dim minAirfieldLevel As Integer
        Dim facing As Integer


        ' Clears both attack flags on every unit before the scan, so only units found in this pass
        ' end up with tempCanAttack set.
        For a = 0 To game.Data.UnitCounter
            game.Data.UnitObj(a).tempCanAttack = False
            game.Data.UnitObj(a).tempCanAttack2 = False
        Next a


        ' The target hex that every eligibility test below measures against.
        originhex.x = game.SelectX : originhex.y = game.SelectY

        ' Regular attacks only consider units standing in the six hexes next to the target, in
        ' directions 1 to 6.
        If game.EditObj.OrderType = 2 Then          'for regular attacks
            For a = 1 To 6
                tcoord = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, a)
                If tcoord.onmap = True Then
                    For c = 0 To game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).UnitCounter
                        unitnr = game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).UnitList(c)
                        ' A unit qualifies only if its absolute power points reach the
                        ' RuleVar(307) threshold and CanDoLandAttack accepts it against the target
                        ' hex.
                        If game.Data.RuleVar(307) <= game.HandyFunctionsObj.GetPowerPtsAbsolute(unitnr, False, True) Then
                            If game.HandyFunctionsObj.CanDoLandAttack(unitnr, originhex) = True Then
                                Me.EL.add(unitnr, -1, -1, -1)
                                game.Data.UnitObj(unitnr).tempCanAttack = True
                            End If
                        End If
                    Next c
                End If
            Next a
        End If

        ' Ranged attacks scan the whole map, because artillery can fire from any distance up to
        ' its maximum range.
        If game.EditObj.OrderType = 11 Then         'for artillery
            tx1 = originhex.x : ty1 = originhex.y
            For tx = 0 To game.Data.MapObj(0).MapWidth
                For ty = 0 To game.Data.MapObj(0).MapHeight
                    scanX = tx
                    scanY = ty
                    ' Hexes owned by another regime or holding no units are skipped; the unit's
                    ' own regime is checked again below.
                    If game.Data.MapObj(0).HexObj(scanX, scanY).Regime = game.Data.Turn And game.Data.MapObj(0).HexObj(scanX, scanY).UnitCounter > -1 Then
                        For j = 0 To game.Data.MapObj(0).HexObj(scanX, scanY).UnitCounter
                            unitnr = game.Data.MapObj(0).HexObj(scanX, scanY).UnitList(j)
                            If game.Data.UnitObj(unitnr).Regime = game.Data.Turn Then
                                ' Units with a maximum artillery range of 0 cannot fire at all.
                                ' For the others, the hex distance to the target must not exceed
                                ' that range, and CanDoArtAttack must accept the unit.
                                k = game.HandyFunctionsObj.GetMaxArtRange(unitnr, 0)
                                If k > 0 Then
                                    mdist = game.HandyFunctionsObj.Distance(tx1, ty1, 0, scanX, scanY, 0, 899)
                                    If mdist <= k Then
                                        If game.HandyFunctionsObj.CanDoArtAttack(unitnr, originhex, False) = True Then
                                            Me.EL.add(unitnr, -1, -1, -1)
                                            game.Data.UnitObj(unitnr).tempCanAttack = True
                                        End If
                                    End If
                                End If
                            End If
                        Next j
                    End If
                Next ty
            Next tx
        End If

        ' Air attack (14) and air recon (33) use the same eligibility test: the air range must
        ' cover the distance and CanDoAirStrike must accept the unit.
        If game.EditObj.OrderType = 14 Or game.EditObj.OrderType = 33 Then          'for air attacks
            tx2 = originhex.x : ty2 = originhex.y
            For tx1 = 0 To game.Data.MapObj(0).MapWidth
                For ty1 = 0 To game.Data.MapObj(0).MapHeight
                    scanX = tx1 : scanY = ty1
                    If game.Data.MapObj(0).HexObj(scanX, scanY).Regime = game.Data.Turn And game.Data.MapObj(0).HexObj(scanX, scanY).UnitCounter > -1 Then
                        For j = 0 To game.Data.MapObj(0).HexObj(scanX, scanY).UnitCounter
                            unitnr = game.Data.MapObj(0).HexObj(scanX, scanY).UnitList(j)
                            If game.Data.UnitObj(unitnr).Regime = game.Data.Turn Then
                                k = game.HandyFunctionsObj.GetMaxAirRange(unitnr)
                                If k > 0 Then
                                    mdist = game.HandyFunctionsObj.Distance(tx2, ty2, 0, scanX, scanY, 0, 899)
                                    If mdist <= k Then
                                        If game.HandyFunctionsObj.CanDoAirStrike(unitnr, originhex) = True Then
                                            ' tempBoolean marks the unit as excluded for lacking
                                            ' an airfield. With a minimum level of 0 there is no
                                            ' requirement. Otherwise the unit's hex needs a
                                            ' location whose tempAirfieldLevel is at least that
                                            ' minimum; for example, a minimum of 2 against a level
                                            ' 1 airfield excludes the unit, and so does a hex with
                                            ' no location at all.
                                            tempBoolean = False
                                            minAirfieldLevel = game.HandyFunctionsObj.SE1_GetUnitMinimumAirfieldLevel(unitnr)
                                            If minAirfieldLevel > 0 Then
                                                If game.Data.MapObj(0).HexObj(scanX, scanY).Location > -1 Then
                                                    If game.Data.LocObj(game.Data.MapObj(0).HexObj(scanX, scanY).Location).tempAirfieldLevel < minAirfieldLevel Then tempBoolean = True
                                                Else
                                                    tempBoolean = True
                                                End If
                                            End If
                                            If tempBoolean = False Then
                                                Me.EL.add(unitnr, -1, -1, -1)
                                                game.Data.UnitObj(unitnr).tempCanAttack = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next j
                    End If
                Next ty1
            Next tx1
        End If

        ' Walks TempUnitList from the last entry down to the first, so removing an entry does not
        ' shift the ones still to be checked.
        For unitnr = game.EditObj.TempUnitList.counter To 0 Step -1
            ' A pick is dropped if it is not in the new EL or if it carries tempCanAttack2.
            If Me.EL.CheckIfPresent(game.EditObj.TempUnitList.unr(unitnr)) = False Or game.Data.UnitObj(game.EditObj.TempUnitList.unr(unitnr)).tempCanAttack2 = True Then
                game.EditObj.TempUnitList.remove(game.EditObj.TempUnitList.unr(unitnr))
            End If
        Next unitnr

    End Sub

    ''' <summary>
    ''' Tooltips come first from the subparts under the cursor, then from the rectangles registered
    ''' with AddMouse. The first hit wins, and edge pixels count as outside because the comparisons
    ''' are strict.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        MyBase.HandleToolTip(x, y)


        Dim i As Integer
        Dim j As Integer


        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    ' DescriptInfo receives coordinates relative to the subpart, so the subpart
                    ' can pick a description for the exact spot under the cursor.
                    Me.SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))

                    If Me.SubPartList(i).Descript > "" Then
                        game.EditObj.TipButton = True : game.EditObj.TipTitle = "" : game.EditObj.TipText = SubPartList(i).Descript
                        Exit Sub
                    End If
                End If
            Next i
        End If

        For j = 0 To MouseCounter
            If x > (MouseRect(j).X) And x < (MouseRect(j).X + MouseRect(j).Width) AndAlso y > (MouseRect(j).Y) And y < (MouseRect(j).Y + MouseRect(j).Height) Then
                ' Only unit icons register a MouseData above zero (10000 plus the unit number), so
                ' only they raise the TipButton flag. Plain information regions show title and
                ' text without it.
                If MouseData(j) > 0 Then game.EditObj.TipButton = True
                game.EditObj.TipTitle = MouseTitle(j)
                game.EditObj.TipText = MouseText(j)
                Exit Sub
            End If
        Next j

    End Sub



    ''' <summary>
    ''' Redraws the whole window from scratch. It shows the title, a bullseye of the target and its
    ''' neighbours, visible enemy units, eligible units not yet chosen, offensive and defensive
    ''' modifiers, the odds box, chosen attackers, a combat totals table and the buttons. Mouse
    ''' regions and buttons are rebuilt each time, so it can be called after any change to
    ''' TempUnitList or the order type.
    ''' </summary>
    Public Sub View()

        Dim a As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim str1 As String
        Dim tooltipBody As String
        Dim tempint As Integer
        Dim unitxy1 As Coordinate
        Dim tc As Coordinate
        Dim d As Integer
        Dim mdist As Integer
        Dim ux As Integer
        Dim uy As Integer
        Dim unitcounter As Integer
        Dim code As Integer
        Dim tcoord As Coordinate
        Dim tsize As SizeF
        Dim noOfFriendlyOrAttacking As Integer
        Dim noOfEnemy As Integer
        Dim counter As Integer
        Dim barwidth As Integer
        Dim f As String
        Dim tex As Integer
        Dim tey As Integer
        Dim bitm As Bitmap
        Dim ll As Integer
        Dim mm As Integer
        Dim unitgr As Boolean
        Dim tunit As Integer
        Dim bitm1 As Bitmap
        Dim tempcoord As Coordinate
        Dim tempstack As Integer
        Dim tempstack2 As Integer
        Dim uxyb As Coordinate
        Dim foundUnit As Boolean
        Dim iscounter As Integer
        Dim bkranged As Integer
        Dim onMap As Boolean
        Dim unitFacing As Integer
        Dim outp As SimpleStringList
        Dim sourceReg As Rectangle, drawReg As Rectangle
        Dim tstr As String
        Dim maxstars As Single
        Dim tempcolor As Color
        Dim modBarGraphScore As Double
        Dim sfnr As Integer
        Dim unitnr As Integer
        Dim colcounter As Integer
        Dim dist1 As Integer
        Dim locrecon As Integer
        Dim reconPts As Integer
        Dim tempboolean As Boolean
        Dim displayhalf As Single
        Dim displayver As Single
        Dim iupperlimit As Single
        Dim estQty As Integer
        Dim maxrow2 As Integer
        Dim tempval1 As Integer
        Dim tempval2 As Integer
        Dim tempint2 As Integer
        Dim acttype As Integer
        Dim actratio As Integer
        Dim unitgroup As Integer

        ' Removes the buttons from the previous draw and clears every mouse region, because all of
        ' them are added again below at their current positions and with current texts.
        If Me.cancelid > 0 Then
            Me.RemoveSubPart(cancelid) : cancelid = 0
        End If
        If Me.okid > 0 Then
            Me.RemoveSubPart(okid) : okid = 0
        End If
        If Me.switchId > 0 Then
            Me.RemoveSubPart(switchId) : switchId = 0
        End If
        If Me.mapButId > 0 Then
            Me.RemoveSubPart(mapButId) : mapButId = 0
        End If
        Me.ClearMouse()

        Me.NewBackGroundAndClearAll(1280, 768, 8)

        Dim g As Graphics = Graphics.FromImage(Me.OwnBitmap)
        g.Clear(Color.Transparent)

        ' Draws the frame and the darkened strips behind the upper and lower panels. The black
        ' block drawn next, at 443,220, sits behind the bullseye map.
        DrawMod.DrawMessFrame(Me.OwnBitmap, g, 70, 60, 1140, 678, -1)

        'combatStats background
        DrawMod.DrawBlock(g, 79, 66, 1115, 212, 0, 0, 0, 128)
        DrawMod.DrawBlock(g, 79, 66, 1115, 188, 0, 0, 0, 128)
        DrawMod.DrawBlock(g, 79, 499, 1115, 234, 0, 0, 0, 128)


        DrawMod.DrawBlock(g, 443, 220, 410, 320, 0, 0, 0, 255)

        Dim tileMapBitmap As Bitmap = BitmapStore.GetBitmap(game.SE1_COMPLEXFRAME, 0)
        DrawMod.DrawSimple(g, tileMapBitmap, 408, 205)

        ' outp holds every number the window shows about the fight. Modifier rows carry Data3 of 0
        ' or 1, odds weights carry Data3 of -1, and per-unit ammo rows carry Data1 of -1.
        outp = game.HandyFunctionsObj.CombatPreviewStats(game.SelectX, game.SelectY)
        Const maxRowA As Integer = 8
        Const maxRowB As Integer = 28
        Dim maxRow As Integer
        Dim oneRow As Boolean = False
        Dim oneRow2 As Boolean = False
        ' The panels use large 76 pixel icons when neither side has more than 8 units (maxRowA),
        ' and 37 pixel icons otherwise. Own side here means the units in the selected hex; enemy
        ' side means the eligible list.
        noOfFriendlyOrAttacking = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter + 1
        noOfEnemy = Me.EL.counter + 1
        maxRow = Math.Max(noOfFriendlyOrAttacking, noOfEnemy)
        If maxRow > maxRowA Then oneRow = False Else oneRow = True
        If maxRow > maxRowB Then oneRow2 = True Else oneRow2 = False

        Dim titleSize As New SizeF
        'Window title
        tstr = "???"
        ' Any order type other than 2, 11, 14 or 33 keeps the title "???".
        If game.EditObj.OrderType = 2 Then tstr = "Regular Attack"
        If game.EditObj.OrderType = 11 Then tstr = "Ranged Attack"
        If game.EditObj.OrderType = 14 Then tstr = "Air Attack"
        If game.EditObj.OrderType = 33 Then tstr = "Air Recon"

        titleSize = g.MeasureString(tstr, game.BradatroFont1)

        DrawMod.DrawBlock(g, 450, 80, 376, 50, 0, 0, 0, 155)
        DrawMod.DrawRectangle(g, 450, 80, 376, 50, 255, 255, 255, 85, 2)
        ' The title is centred on x = 640 by moving left by half its measured width; a 200 pixel
        ' wide title starts at 540.
        DrawMod.DrawTextColouredBradatro(g, tstr, game.BradatroFont1, CSng(640 - titleSize.Width / 2), 90, Color.White, False)

        ' Bullseye coordinates inside its own 400 by 400 bitmap. The centre hex goes at 136,152
        ' and the neighbours are placed relative to it.
        Dim stackBully As Integer = 152
        Dim stackBulx As Integer = 136
        Dim stackLeftY As Integer = stackBully
        Dim stackLeftX As Integer = stackBulx
        Dim BullseyeMain As Bitmap = New Bitmap(400, 400, Imaging.PixelFormat.Format32bppPArgb)
        BullseyeMain.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim gMain As Graphics = Graphics.FromImage(BullseyeMain)
        ' SourceCopy makes Clear write real transparency into the new bitmap; SourceOver is then
        ' restored so the hex tiles blend normally.
        gMain.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        gMain.Clear(Color.Transparent)
        gMain.CompositingMode = Drawing2D.CompositingMode.SourceOver


        ' A single 128 by 96 scratch tile is reused: each hex is rendered into it and then copied
        ' onto the bullseye.
        Dim bullHex As Bitmap = New Bitmap(128, 96, Imaging.PixelFormat.Format32bppPArgb)
        bullHex.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim gHex As Graphics = Graphics.FromImage(bullHex)

        ' Renders the target hex first, at the centre of the bullseye.
        game.CustomBitmapObj.DrawHex(game.SelectX, game.SelectY, 0, False, False, False, gHex, 0, 0, 0, 1, False, True, True, Nothing, False)

        'examines the map
        DrawMod.DrawSimple(gMain, bullHex, stackBulx, stackBully)
        'plot hexes
        For a = 1 To 6
            ' Neighbour n is placed around the centre. Direction 1 is 96 up and direction 4 is 96
            ' down. Directions 2 and 3 are 106 to the right and 48 up or down; directions 5 and 6
            ' are 106 to the left and 48 down or up. Neighbours off the map leave a gap.
            ' HandleMouseClick repeats these exact offsets for its hit test.
            tcoord = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, a)
            If tcoord.onmap = True Then
                stackBulx = stackLeftX : stackBully = stackLeftY
                If a = 1 Then stackBully = stackBully - 96
                If a = 2 Then stackBulx = stackBulx + 96 + 10 : stackBully = stackBully - 48
                If a = 3 Then stackBulx = stackBulx + 96 + 10 : stackBully = stackBully + 48
                If a = 4 Then stackBully = stackBully + 96
                If a = 5 Then stackBulx = stackBulx - 96 - 10 : stackBully = stackBully + 48
                If a = 6 Then stackBulx = stackBulx - 96 - 10 : stackBully = stackBully - 48
                game.CustomBitmapObj.DrawHex(tcoord.x, tcoord.y, 0, False, False, False, gHex, 0, 0, 0, 1, False, True, True, Nothing, False)
                'put to Menu
                DrawMod.DrawSimple(gMain, bullHex, stackBulx, stackBully)
            End If
        Next a


        ' The bullseye goes onto the window at 438,175, so the centre hex lands at 574,327. These
        ' are the tbx and tby values HandleMouseClick uses.
        g.DrawImage(BullseyeMain, 438, 175)
        ' The temporary bitmaps and their Graphics objects are released once they have been
        ' copied.
        BullseyeMain.Dispose() : BullseyeMain = Nothing
        gMain.Dispose() : gMain = Nothing
        bullHex.Dispose() : bullHex = Nothing
        gHex.Dispose() : gHex = Nothing

        counter = 0

        'Units Group
        tey = 842 : tex = 534
        ' Everything after this needs a selected hex; without one the window keeps only what has
        ' been drawn so far. tey is the horizontal origin and tex the vertical origin of the enemy
        ' panel, at 842,534.
        If game.SelectX = -1 Then Exit Sub
        tempint = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        sfnr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
        iscounter = -1
        unitcounter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
        ' Only the first 16 units of the target stack are counted and drawn.
        If unitcounter > 15 Then unitcounter = 15
        For i = 0 To unitcounter
            tunit = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i)
            If game.HandyFunctionsObj.CanWeSeeUnit(tunit, game.Data.Turn, -1, -1) > 0 Then
                iscounter = iscounter + 1
            End If
        Next
        ' The enemy panel is drawn only when the hex has a landscape type and a sprite, Product is
        ' above 6 and RuleVar(410) is positive.
        If tempint > -1 And sfnr > -1 Then
            If game.Data.Product > 6 And game.Data.RuleVar(410) > 0 Then
                bitm = BitmapStore.GetBitmap(Me.game.SE1_SUPERIMPOSEBACKGROUND, 0)
                DrawMod.DrawSimple(g, bitm, tey, tex)
                'adds header
                bitm = BitmapStore.GetBitmap(Me.game.SE1_SIDEBARHEADER, 0)
                DrawMod.DrawSimple(g, bitm, tey + 120, tex - 20)
                tstr = "Enemy Forces"
                tsize = g.MeasureString(tstr, Me.game.BradatroFont4)
                DrawMod.DrawTextColouredBradatro(g, tstr, Me.game.BradatroFont4, CSng(tey + 120 + 70 - tsize.Width / 2), tex - 10, Color.White, False)
                counter = iscounter
                iscounter = -1
                unitcounter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
                If unitcounter > 15 Then unitcounter = 15
                For i = 0 To unitcounter
                    tunit = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i)
                    If game.HandyFunctionsObj.CanWeSeeUnit(tunit, game.Data.Turn, -1, -1) > 0 Then
                        iscounter = iscounter + 1
                        ' Large layout puts 4 icons per row, 84 pixels apart, in two rows. For
                        ' example, the sixth visible unit (iscounter 5) lands at x = 842+22+84 =
                        ' 948 and y = 534+25+84 = 643.
                        If oneRow = True Then
                            If iscounter <= 3 Then
                                ux = tey + 22 + iscounter * (76 + 8)
                                uy = tex + 25
                            Else
                                ux = tey + 22 + (iscounter - 4) * (76 + 8)
                                uy = tex + 25 + 76 + 8
                            End If
                            unitgr = False : If game.EditObj.UnitSelected = tunit Then unitgr = True
                            game.CustomBitmapObj.DrawUnitBig(tunit, unitgr, g, ux, uy, True, -1, -1, -1, False, False)
                            ' When recon minus hide gives an x below 2, the enemy's name is
                            ' withheld and the tooltip says "Unknown Unit".
                            tcoord = game.HandyFunctionsObj.GetReconMinusHide(tunit, game.Data.Turn, False)
                            If tcoord.x < 2 Then
                                Me.AddMouse(New Rectangle(ux, uy, 76, 76), "ENEMY UNIT: " & "Unknown Unit", "An enemy unit that is being targetted", 10000 + tunit, -1)
                            Else
                                Me.AddMouse(New Rectangle(ux, uy, 76, 76), "ENEMY UNIT: " & game.Data.UnitObj(tunit).Name, "An enemy unit that is being targetted", 10000 + tunit, -1)
                            End If
                        Else
                            ' Small layout puts 7 icons per row, 48 pixels apart, in up to four
                            ' rows 45 pixels apart. Units past the 28th are not drawn.
                            If iscounter < 28 Then
                                If iscounter <= 6 Then
                                    ux = tey + 22 + iscounter * (37 + 11)
                                    uy = tex + 25
                                ElseIf iscounter <= 13 Then
                                    ux = tey + 22 + (iscounter - 7) * (37 + 11)
                                    uy = tex + 25 + 45
                                ElseIf iscounter <= 20 Then
                                    ux = tey + 22 + (iscounter - 14) * (37 + 11)
                                    uy = tex + 25 + 45 + 45
                                Else
                                    ux = tey + 22 + (iscounter - 21) * (37 + 11)
                                    uy = tex + 25 + 45 + 45 + 45
                                End If
                                unitgr = False : If game.EditObj.UnitSelected = tunit Then unitgr = True
                                game.CustomBitmapObj.DrawUnit(tunit, unitgr, g, ux, uy, True, -1, -1, -1, False, -1, False)
                                Me.AddMouse(New Rectangle(ux, uy, 37, 37), "ENEMY UNIT", "Click to see its troop details.", 10000 + tunit, -1)
                            End If
                        End If
                    End If
                Next i
            End If
        End If


        counter = 0
        ' The eligible forces panel is at 64,30 and lists units in EL that have not already been
        ' chosen, so each unit appears in exactly one of the eligible and attacking panels.
        tey = 64 : tex = 30
        If game.SelectX = -1 Then Exit Sub

        'adds background
        bitm = BitmapStore.GetBitmap(Me.game.SE1_SUPERIMPOSEBACKGROUND, 0)
        DrawMod.DrawSimple(g, bitm, tey, tex)
        'adds header
        bitm = BitmapStore.GetBitmap(Me.game.SE1_SIDEBARHEADER, 0)
        DrawMod.DrawSimple(g, bitm, tey + 120, tex - 20)
        tstr = "Eligible Forces"
        tsize = g.MeasureString(tstr, Me.game.BradatroFont4)
        DrawMod.DrawTextColouredBradatro(g, tstr, Me.game.BradatroFont4, CSng(tey + 120 + 70 - tsize.Width / 2), tex - 10, Color.White, False)


        iscounter = -1
        bkranged = 4
        For i = 0 To Me.EL.counter
            unitnr = Me.EL.unr(i)
            If Not game.EditObj.TempUnitList.CheckIfPresent(unitnr) Then
                iscounter = iscounter + 1

                If oneRow = True Then
                    If iscounter <= 3 Then
                        ux = tey + 22 + iscounter * (76 + 8)
                        uy = tex + 25
                    Else
                        ux = tey + 22 + (iscounter - 4) * (76 + 8)
                        uy = tex + 25 + 76 + 8
                    End If
                    unitgr = False : If game.EditObj.UnitSelected = unitnr Then unitgr = True
                    game.CustomBitmapObj.DrawUnitBig(unitnr, unitgr, g, ux, uy, True, -1, -1, -1, False, False)

                    ' Units flagged with tempCanAttack2 are dimmed and get MouseData -1, so
                    ' clicking them does nothing; their tooltip quotes EL.data for that unit.
                    If game.Data.UnitObj(unitnr).tempCanAttack2 = False Then
                        Me.AddMouse(New Rectangle(ux, uy, 76, 76), "FRIENDLY UNIT: " & game.Data.UnitObj(unitnr).Name, "Left click to select / de-select in attack participation.", 10000 + unitnr, -1)
                    Else
                        DrawMod.DrawBlock(g, ux, uy, 76, 76, 0, 0, 0, 110)
                        Me.AddMouse(New Rectangle(ux, uy, 76, 76), "NOT ENOUGH AMMO UNIT: " & game.Data.UnitObj(unitnr).Name, "Unit only has " & Me.EL.data(i).ToString & "% of the Ammo needed to participate in this Ranged Attack.", -1, -1)
                    End If
                Else
                    If iscounter < 28 Then
                        If iscounter <= 6 Then
                            ux = tey + 22 + iscounter * (37 + 11)
                            uy = tex + 25
                        ElseIf iscounter <= 13 Then
                            ux = tey + 22 + (iscounter - 7) * (37 + 11)
                            uy = tex + 25 + 45
                        ElseIf iscounter <= 20 Then
                            ux = tey + 22 + (iscounter - 14) * (37 + 11)
                            uy = tex + 25 + 45 + 45
                        Else
                            ux = tey + 22 + (iscounter - 21) * (37 + 11)
                            uy = tex + 25 + 45 + 45 + 45
                        End If
                        unitgr = False : If game.EditObj.UnitSelected = unitnr Then unitgr = True
                        game.CustomBitmapObj.DrawUnit(unitnr, unitgr, g, ux, uy, True, -1, -1, -1, False, -1, False)
                        Me.AddMouse(New Rectangle(ux, uy, 37, 37), "FRIENDLY UNIT: " & game.Data.UnitObj(unitnr).Name, "Left click to select / de-select in attack participation.", 10000 + unitnr, -1)
                    End If
                End If
            End If
        Next
        Dim kills As Integer = 0
        Dim cas As Integer = 0
        ' Draws two modifier grids from outp. The offensive grid (d = 1) starts at x 83 and the
        ' defensive grid (d = 0) at x 871, both at y 255.
        For d = 1 To 0 Step -1
            counter = 0 : tey = 83 : If d = 0 Then tey = 871
            tex = 255 : If d = 1 Then str1 = "Estimation of offensive mods"
            If d = 0 Then str1 = "Estimation of defensive mods"
            DrawMod.DrawTextColouredBradatro(g, str1, Me.game.BradatroFont4, tey, tex, Color.White, False)
            tex = tex + 25
            colcounter = 1
            For i = 0 To outp.Counter
                ' Only entries for this side with a non-zero value and a positive Data4 are shown.
                If outp.Data3(i) = d AndAlso outp.Data2(i) <> 0 AndAlso outp.Data4(i) > 0 Then
                    unitnr = outp.Data1(i)
                    ' Id is split at its first "#" into the tooltip title (upper-cased) and the
                    ' tooltip body; Id is expected to be "title#body".
                    j = InStr(outp.Id(i), "#")
                    str1 = Left(outp.Id(i), j - 1) : tooltipBody = Mid(outp.Id(i), j + 1)
                    bitm = BitmapStore.GetBitmap(Me.game.COMBATICONS, 0)
                    ' Data1 picks the icon from the 32 pixel wide COMBATICONS strip: icon n is
                    ' taken from x = 32*(n-1), so icon 1 is the leftmost.
                    DrawMod.DrawSimplePart2(g, bitm, New Rectangle(32 * (unitnr - 1), 0, 32, 32), New Rectangle(tey, tex, 32, 32))
                    'draw text
                    If unitnr >= 25 AndAlso unitnr <= 28 Then
                        tstr = outp.Data2(i).ToString
                        ' Values of 10000 and up are shown in thousands with one decimal, so 12500
                        ' appears as 12.5K.
                        If outp.Data2(i) >= 10000 Then
                            modBarGraphScore = Math.Round(outp.Data2(i) / 1000, 1)

                            tstr = modBarGraphScore.ToString() & "K"
                        End If
                        If unitnr = 26 Then kills = outp.Data2(i)
                        If unitnr = 28 Then cas = outp.Data2(i)
                        DrawMod.DrawTextColouredBradatro(g, tstr, Me.game.BradatroFont4, tey + 29, tex + 6, Color.White, False)

                    Else
                        ' Other modifiers are shown as signed percentages: 12500 becomes "+12.5K%"
                        ' and -20 stays "-20%". Positive values are drawn green and negative ones
                        ' red.
                        tstr = outp.Data2(i).ToString & "%"
                        If outp.Data2(i) >= 10000 Then
                            modBarGraphScore = Math.Round(outp.Data2(i) / 1000, 1)
                            tstr = (modBarGraphScore).ToString() & "K%"

                        End If
                        If outp.Data2(i) > 0 Then
                            tstr = "+" & tstr 'positive
                        End If
                        If outp.Data4(i) = 0 Then
                            DrawMod.DrawTextColouredBradatro(g, "?", Me.game.BradatroFont4, tey + 29, tex + 6, Color.LightGray, False)
                        ElseIf outp.Data2(i) > 0 Then                          'positive
                            DrawMod.DrawTextColouredBradatro(g, tstr, Me.game.BradatroFont4, tey + 29, tex + 6, Color.PaleGreen, False)
                        ElseIf outp.Data2(i) < 0 Then                          'negative
                            DrawMod.DrawTextColouredBradatro(g, tstr, Me.game.BradatroFont4, tey + 29, tex + 6, Color.PaleVioletRed, False)
                        Else
                            DrawMod.DrawTextColouredBradatro(g, tstr, Me.game.BradatroFont4, tey + 29, tex + 6, Color.White, False)
                        End If
                    End If

                    Me.AddMouse(New Rectangle(tey, tex, 70, 32), str1.ToUpper, tooltipBody, -1, -1)
                    ' Modifiers fill four columns 80 pixels apart. After the fourth, x goes back
                    ' to the side's start and y moves down 32 pixels.
                    If colcounter = 1 Then
                        tey = tey + 32 + 48
                        colcounter = 2
                    ElseIf colcounter = 2 Then
                        tey = tey + 32 + 48
                        colcounter = 3
                    ElseIf colcounter = 3 Then
                        tey = tey + 32 + 48
                        colcounter = 4
                    Else
                        colcounter = 1
                        tey = 83 : If d = 0 Then tey = 871
                        tex = tex + 32
                    End If
                End If
            Next i
        Next d

        'combat odds
        counter = 0
        Dim killedAtt As Integer = 0 : Dim killedDef As Integer = 0
        Dim retreatAtt As Integer = 0 : Dim retreatDef As Integer = 0
        ' Reads the four odds weights, kills and retreats for each side, from the outp entries
        ' marked with Data3 = -1.
        For i = 0 To outp.Counter
            If outp.Data3(i) = -1 Then
                If outp.Id(i) = "killedAtt" Then killedAtt = outp.Weight(i)
                If outp.Id(i) = "killedDef" Then killedDef = outp.Weight(i)
                If outp.Id(i) = "retreatAtt" Then retreatAtt = outp.Weight(i)
                If outp.Id(i) = "retreatDef" Then retreatDef = outp.Weight(i)
            End If
        Next
        Dim oddsText As String
        Dim tCol As Color
        Dim odds As Single
        ' kills and cas come from icons 26 and 28. If the expected casualties are zero but kills
        ' are positive, no ratio is drawn; if both are missing it reads "unknown odds". In both of
        ' these cases tCol keeps its default, whose R, G and B are 0.
        oddsText = "odds " & kills.ToString & " : " & cas.ToString
        If kills > 0 And cas < 1 Then
            oddsText = "No return fire expected"
        ElseIf kills < 1 Or cas < 1 Then
            oddsText = "unknown odds"
        ElseIf kills >= cas Then
            odds = CSng(Math.Round(kills / cas, 1))
            ' A kill weight counts three times a retreat weight. Zero on one side is replaced with
            ' 1, and the other side is doubled, so the division below never divides by zero.
            killedAtt = killedAtt * 3 : killedDef = killedDef * 3
            killedAtt = killedAtt + retreatAtt : killedDef = killedDef + retreatDef
            If killedAtt > 0 Or killedDef > 0 Then
                If killedDef < 1 Then killedDef = killedDef + 1 : killedAtt = killedAtt * 2
                If killedAtt < 1 Then killedDef = killedDef * 2 : killedAtt = killedAtt + 1
                ' The weight ratio is added twice to the kill ratio and the total is divided by
                ' three. Example: kills 60 and cas 20 give 3.0; killedAtt 1 and killedDef 2 become
                ' 3 and 6, the ratio is 2, and (3+2+2)/3 rounds to 2.3, shown as "odds 2.3 : 1".
                odds = CSng(odds + CDbl(killedDef) / CDbl(killedAtt))
                odds = CSng(odds + CDbl(killedDef) / CDbl(killedAtt))
                odds = CSng(odds / 3)
            Else
                ' When neither side has any kill or retreat weight, each of the two weight terms
                ' counts as 1.
                odds = CSng(odds + 1)
                odds = CSng(odds + 1)
                odds = CSng(odds / 3)
            End If
            ' Large odds are compressed in steps and capped at 50. For example, 25 becomes
            ' 20+25*0.75 = 38.75, then passes 30 and becomes 20+38.75*0.5 = 39.375. That is not
            ' above 40, so it is shown as 39, since odds above 5 are rounded to whole numbers.
            If odds > 20 Then odds = CSng(20 + CDbl(odds) * 0.75)
            If odds > 30 Then odds = CSng(20 + CDbl(odds) * 0.5)
            If odds > 40 Then odds = CSng(20 + CDbl(odds) * 0.25)
            If odds > 50 Then odds = 50
            odds = CSng(Math.Round(odds, 1))
            If odds > 5 Then odds = CSng(CInt(odds))
            ' The favourable colour turns greener as the odds rise, with bands below 1.5, 2, 3, 5
            ' and 10.
            If odds < 1.5 Then
                tCol = Color.FromArgb(255, 210, 200, 50)
            ElseIf odds < 2 Then
                tCol = Color.FromArgb(255, 170, 200, 50)
            ElseIf odds < 3 Then
                tCol = Color.FromArgb(255, 130, 200, 50)
            ElseIf odds < 5 Then
                tCol = Color.FromArgb(255, 90, 200, 50)
            ElseIf odds < 10 Then
                tCol = Color.FromArgb(255, 50, 200, 50)
            Else
                tCol = Color.FromArgb(255, 0, 210, 50)
            End If
            oddsText = "odds  " & odds.ToString & " : 1"

        ElseIf cas > kills Then
            ' When expected casualties exceed kills, the ratio is inverted and shown as "1 : x",
            ' with colours running from yellow towards red as x grows.
            odds = CSng(Math.Round(cas / kills, 1))
            If odds > 5 Then odds = CSng(CInt(odds))
            If odds < 1.5 Then
                tCol = Color.FromArgb(255, 220, 210, 50)
            ElseIf odds < 2 Then
                tCol = Color.FromArgb(255, 220, 170, 50)
            ElseIf odds < 3 Then
                tCol = Color.FromArgb(255, 220, 130, 50)
            ElseIf odds < 5 Then
                tCol = Color.FromArgb(255, 220, 90, 50)
            ElseIf odds < 10 Then
                tCol = Color.FromArgb(255, 220, 50, 50)
            Else
                tCol = Color.FromArgb(255, 220, 10, 50)
            End If
            oddsText = "odds  1 : " & odds.ToString
        End If
        ' The odds box is tinted with tCol over a faint dark block.
        DrawMod.DrawBlock(g, 468, 559, 344, 60, 0, 0, 0, 55)
        DrawMod.DrawBlock(g, 468, 559, 344, 60, tCol.R, tCol.G, tCol.B, 105)
        DrawMod.DrawRectangle(g, 468, 559, 344, 60, 255, 255, 255, 105, 2)
        Me.AddMouse(New Rectangle(468, 559, 344, 60), "Combat Odds", "This gives an idea in whose favour the battle will go, not necc who will win the battle. Note that this is just an estimate. Also note that you can still win a battle even if the odds are bad. Bad odds just mean you'll probably suffer more casualties.", -1, -1)
        ' If the text measured in introFont2 is wider than 300 pixels, it is drawn in introFont1
        ' at y 571 so it fits the 344 pixel box.
        tsize = g.MeasureString(oddsText, Me.game.introFont2)
        If tsize.Width > 300 Then
            DrawMod.DrawTextColouredBradatroCenter(g, oddsText, Me.game.introFont1, 640, 571, Color.White, False)
        Else
            DrawMod.DrawTextColouredBradatroCenter(g, oddsText, Me.game.introFont2, 640, 564, Color.White, False)
        End If

        counter = 0
        ' The attacking forces panel at 64,534 lists TempUnitList in its current order.
        tey = 64
        tex = 534

        If game.SelectX = -1 Then Exit Sub

        'adds background
        bitm = BitmapStore.GetBitmap(Me.game.SE1_SUPERIMPOSEBACKGROUND, 0)
        DrawMod.DrawSimple(g, bitm, tey, tex)
        'adds header
        bitm = BitmapStore.GetBitmap(Me.game.SE1_SIDEBARHEADER, 0)
        DrawMod.DrawSimple(g, bitm, tey + 120, tex - 20)
        tstr = "Attacking Forces"
        tsize = g.MeasureString(tstr, Me.game.BradatroFont4)
        DrawMod.DrawTextColouredBradatro(g, tstr, Me.game.BradatroFont4, CSng(tey + 120 + 70 - tsize.Width / 2), tex - 10, Color.White, False)

        iscounter = -1
        For i = 0 To game.EditObj.TempUnitList.counter
            iscounter = iscounter + 1
            unitnr = game.EditObj.TempUnitList.unr(i)


            If oneRow = True Then
                If iscounter <= 3 Then
                    ux = tey + 22 + iscounter * (76 + 8)
                    uy = tex + 25
                Else
                    ux = tey + 22 + (iscounter - 4) * (76 + 8)
                    uy = tex + 25 + 76 + 8
                End If
                foundUnit = False
                ' Ammunition defaults to 100%. An outp row with Data1 = -1 and Data2 equal to the
                ' unit carries the percentage in Weight, and any value below 100 marks the unit as
                ' impaired.
                barwidth = 100
                For j = 0 To outp.Counter
                    If outp.Data1(j) = -1 Then
                        If outp.Data2(j) = unitnr Then
                            barwidth = outp.Weight(j)
                            If barwidth < 100 Then foundUnit = True
                        End If
                    End If
                Next j
                unitgr = False : If game.EditObj.UnitSelected = unitnr Then unitgr = True
                ' Impaired units are darkened and show their ammunition percentage in a label over
                ' the icon; the tooltip explains that their artillery will not fire.
                If foundUnit = True Then
                    game.CustomBitmapObj.DrawUnitBig(unitnr, unitgr, g, ux, uy, True, -1, -1, -1, False, False)
                    DrawMod.DrawBlock(g, ux, uy, 76, 76, 0, 0, 0, 96)
                    DrawMod.DrawBlock(g, ux + 15, uy + 10, 46, 20, 0, 0, 0, 128)
                    DrawMod.DrawTextColouredBradatroCenter(g, barwidth.ToString & "%", Me.game.BradatroFont4, ux + 15 + 23, uy + 12, Color.White, False)
                    Me.AddMouse(New Rectangle(ux, uy, 76, 76), "FRIENDLY UNIT (IMPAIRED): " & game.Data.UnitObj(unitnr).Name, "Not 100% Ammunitions available hence artillery in this Unit will not fire." & vbNewLine & "Ammunitions avalaible: " & barwidth.ToString & "%." & vbNewLine & "Left click to select / de-select in attack participation.", 10000 + unitnr, -1)
                Else
                    game.CustomBitmapObj.DrawUnitBig(unitnr, unitgr, g, ux, uy, True, -1, -1, -1, False, False)
                    Me.AddMouse(New Rectangle(ux, uy, 76, 76), "FRIENDLY UNIT: " & game.Data.UnitObj(unitnr).Name, "Left click to select / de-select in attack participation.", 10000 + unitnr, -1)
                End If
            Else
                If iscounter < 28 Then
                    If iscounter <= 6 Then
                        ux = tey + 22 + iscounter * (37 + 11)
                        uy = tex + 25
                    ElseIf iscounter <= 13 Then
                        ux = tey + 22 + (iscounter - 7) * (37 + 11)
                        uy = tex + 25 + 45
                    ElseIf iscounter <= 20 Then
                        ux = tey + 22 + (iscounter - 14) * (37 + 11)
                        uy = tex + 25 + 45 + 45
                    Else
                        ux = tey + 22 + (iscounter - 21) * (37 + 11)
                        uy = tex + 25 + 45 + 45 + 45
                    End If
                    unitgr = False : If game.EditObj.UnitSelected = unitnr Then unitgr = True
                    game.CustomBitmapObj.DrawUnit(unitnr, unitgr, g, ux, uy, True, -1, -1, -1, False, -1, False)
                End If
            End If
            ' This 37 pixel region is added for every chosen unit, after either layout, with the
            ' same MouseData as any larger region, so a click anywhere on the icon toggles the
            ' same unit.
            Me.AddMouse(New Rectangle(ux, uy, 37, 37), "FRIENDLY UNIT: " & game.Data.UnitObj(unitnr).Name, "Left click to select / de-select in attack participation.", 10000 + unitnr, -1)
        Next i


        counter = 0
        tey = 842 : tex = 30


        ' Builds the combat totals table. The header row is followed by one row per unit group,
        ' with the attacker total in the first value and the defender total in the second.
        Dim rlist As ListClass = New ListClass

        ' sf and sf2 add up Qty times the type Ratio for attackers and defenders, indexed by unit
        ' group 0 to 99.
        Dim sf(99) As Integer
        Dim sf2(99) As Integer

        rlist.add("UNITGROUP", -1, "ATTACKER", "DEFENDER", "", "", -1, Nothing, -1)
        Dim tempinpower1 As Integer = 0 : Dim tempinpower2 As Integer = 0
        ' facing(1..6) records which sides of the target the chosen attackers stand on, for the
        ' stack limit below.
        Dim facing(6) As Integer
        'Fills sf with the attacking units
        Dim oppositeRegime As Integer
        ' Recon points are measured against the regime that owns the target hex. If the current
        ' turn owns it, oppositeRegime is -1 and no recon is summed.
        oppositeRegime = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime
        If oppositeRegime = game.Data.Turn Then oppositeRegime = -1
        For i = 0 To game.EditObj.TempUnitList.counter
            unitnr = game.EditObj.TempUnitList.unr(i)
            ' Distance from the target to the attacker, used below for the artillery range check.
            dist1 = game.HandyFunctionsObj.Distance(game.SelectX, game.SelectY, 0, game.Data.UnitObj(unitnr).X, game.Data.UnitObj(unitnr).Y, 0, 899)
            For j = 0 To game.Data.UnitObj(unitnr).SFCount
                sfnr = game.Data.UnitObj(unitnr).SFList(j)
                ' locrecon sums subformation quantities and reconPts sums quantity times the
                ' attacker hex's ReconPts for the opposing regime; together they form a
                ' quantity-weighted average.
                If oppositeRegime > -1 Then
                    locrecon += game.Data.SFObj(sfnr).Qty
                    reconPts = reconPts + game.Data.SFObj(sfnr).Qty * game.Data.MapObj(0).HexObj(game.Data.UnitObj(unitnr).X, game.Data.UnitObj(unitnr).Y).ReconPts(oppositeRegime)
                End If
                acttype = game.Data.SFObj(sfnr).Type
                actratio = game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(acttype).Ratio
                unitgroup = game.Data.SFTypeObj(acttype).UnitGroup
                tempboolean = True
                ' For ranged attacks only subformations whose type ArtRange reaches the target
                ' count; for air orders only units flagged in Setup count. Each counted
                ' subformation also adds Frontage times Qty to the attacker's stack points.
                If game.EditObj.OrderType = 11 Then 'Attack = Artillery ; checks if unit is in range
                    If game.Data.SFTypeObj(acttype).ArtRange < dist1 Then tempboolean = False
                End If
                If game.EditObj.OrderType = 14 Then 'Attack = Air Attac ; checks if unit is in range
                    If game.Data.UnitObj(unitnr).tempCanAttack = False Then tempboolean = False
                End If
                If game.EditObj.OrderType = 33 Then 'Attack = Air Recon ; checks if unit is in range
                    If game.Data.UnitObj(unitnr).tempCanAttack = False Then tempboolean = False
                End If

                If tempboolean = True Then
                    sf(unitgroup) = sf(unitgroup) + actratio
                    tempinpower1 = tempinpower1 + game.Data.SFTypeObj(acttype).Frontage * game.Data.SFObj(sfnr).Qty
                End If

                ' HexFacing gives the side of the target the attacker lies on; values outside 1 to
                ' 6 are ignored.
                k = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, 0, game.Data.UnitObj(unitnr).X, game.Data.UnitObj(unitnr).Y, 0)
                If k >= 1 And k <= 6 Then facing(k) = 1

            Next j
        Next i


        ' Turns the sum into a weighted average. Example: quantities 10 and 30 at recon 50 and 100
        ' give (500+3000)/40 = 87.5, which CInt rounds to 88. With no quantity the result is 0.
        If locrecon > 0 Then reconPts = CInt(reconPts / locrecon) Else reconPts = 0

        If game.Data.UnitObj(unitnr).Regime = game.Data.Turn Or game.Data.FOWOn = False Or game.Data.Round = 0 Then
            tc.x = 3
        Else
            tc = game.HandyFunctionsObj.GetReconMinusHide(unitnr, game.Data.Turn, False)
        End If


        ' The stack points already in the target hex for this turn are added on top, using the
        ' art, air or ground stack that matches the order type.
        If game.EditObj.OrderType = 11 Then
            tempinpower1 = tempinpower1 + game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStackArt(game.Data.Turn)
        ElseIf game.EditObj.OrderType = 14 Then
            tempinpower1 = tempinpower1 + game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStackAir(game.Data.Turn)
        ElseIf game.EditObj.OrderType = 33 Then
            tempinpower1 = tempinpower1 + game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStackAir(game.Data.Turn)
        Else
            tempinpower1 = tempinpower1 + game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStack(game.Data.Turn)
        End If

        'enemy defenders
        Dim CanSeeSomething As Boolean = False
        For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
            unitnr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i)
            ' Only defenders the current turn can see are counted.
            If game.HandyFunctionsObj.CanWeSeeUnit(unitnr, game.Data.Turn, -1, -1) > 0 Then
                For j = 0 To game.Data.UnitObj(unitnr).SFCount
                    sfnr = game.Data.UnitObj(unitnr).SFList(j)
                    acttype = game.Data.SFObj(sfnr).Type
                    actratio = game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(acttype).Ratio
                    unitgroup = game.Data.SFTypeObj(acttype).UnitGroup
                    tc = game.HandyFunctionsObj.GetReconMinusHide(unitnr, game.Data.Turn, False)

                    ' Subformations need recon minus hide above 1 to be counted; otherwise the
                    ' second column will show "?".
                    If tc.x > 1 Then
                        estQty = game.Data.SFObj(sfnr).Qty
                        ' At level 2, for a foreign unit under fog of war, the quantity is
                        ' estimated rather than shown exactly. From level 3 on, or with fog off,
                        ' the true quantity is used.
                        If tc.x < 3 And game.Data.FOWOn = True And game.Data.UnitObj(unitnr).Regime <> game.Data.Turn Then
                            If tc.x = 2 Then
                                estQty = game.Data.SFObj(sfnr).Qty
                                game.HandyFunctionsObj.RandomizeForUnit(unitnr, j)
                                ' displayhalf is tc.y scaled by RuleVar(56) minus RuleVar(55). The
                                ' multiplier is a random value from displayhalf up to 2 minus
                                ' displayhalf, so 0.5 gives 0.5 to 1.5, and a true quantity of 20
                                ' shows as 10 to 30. The estimate is never below 1.
                                displayhalf = tc.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                displayver = (1 - displayhalf) * 2 : iupperlimit = (CSng(Rnd() * displayver + displayhalf))
                                estQty = CInt(iupperlimit * estQty)
                                If estQty < 1 Then estQty = 1
                                actratio = estQty * game.Data.SFTypeObj(acttype).Ratio
                                ' Randomize reseeds the generator after the estimate, following
                                ' the RandomizeForUnit call made before Rnd.
                                Randomize()
                            End If
                        End If
                        sf2(unitgroup) = sf2(unitgroup) + actratio
                        tempinpower2 = tempinpower2 + game.Data.SFTypeObj(acttype).Frontage * estQty
                    Else
                        ' Despite its name, this flag is set when some subformation was too poorly
                        ' seen to count, and it turns the defender figures into "?".
                        CanSeeSomething = True
                    End If
                Next j
            End If
        Next i

        'GiveDataToComparison
        actratio = 0
        ' Adds one row for each unit group used by either side, labelled TempString(400 + group).
        ' actratio is reused here to count those rows.
        For i = 0 To 99
            If sf(i) > 0 Or sf2(i) > 0 Then
                actratio = actratio + 1
                ' A group with nothing seen on the defender side shows "?" instead of 0 whenever
                ' some defender was hidden.
                If sf2(i) = 0 And CanSeeSomething = True Then
                    rlist.add(game.Data.TempString(400 + i), -1, Trim(Str(sf(i))), "?", "", "", -1, Nothing, -1)
                Else
                    rlist.add(game.Data.TempString(400 + i), -1, Trim(Str(sf(i))), Trim(Str(sf2(i))), "", "", -1, Nothing, -1)
                End If
            End If
        Next i
        ' If no group has any strength, a single row for group 0 is shown with "?" for the
        ' defender.
        If actratio = 0 Then
            i = 0 : rlist.add(game.Data.TempString(400 + i), -1, Trim(Str(sf(i))), "?", "", "", -1, Nothing, -1)
        End If
        'Keep Only x first User variable
        maxrow2 = 4
        tempval1 = 0 : tempval2 = 0
        ' Keeps the header and the first unit-group rows. Entries after index maxrow2 have their
        ' values summed with Val and are replaced by one "Other" row.
        If rlist.ListCount > maxrow2 Then
            For i = maxrow2 + 1 To rlist.ListCount
                tempval1 = tempval1 + CInt(Val(rlist.ListValue(i)))
                tempval2 = tempval2 + CInt(Val(rlist.ListValue2(i)))
            Next i
            rlist.ListCount = maxrow2
            rlist.add("Other", -1, Trim(Str(tempval1)), Trim(Str(tempval2)), "", "", -1, Nothing, -1)
        End If

        'Stack Points
        tempint2 = 0
        ' Counts how many sides the attackers come from, with a minimum of 2. The ground attack
        ' limit is RuleVar(31) times that count; attacking from 3 sides allows 3 times
        ' RuleVar(31).
        For i = 1 To 6
            If facing(i) > 0 Then tempint2 = tempint2 + 1
        Next i
        If tempint2 < 2 Then tempint2 = 2
        tempint = CInt(game.Data.RuleVar(31) * tempint2)
        ' acttype is reused to hold the defender's stack limit, RuleVar(30).
        acttype = CInt(game.Data.RuleVar(30))

        ' Ranged attacks use RuleVar(834) as the attacker's limit, and both air orders use
        ' RuleVar(833), so the facing count does not apply to them.
        If game.EditObj.OrderType = 11 Then       'Attack = Artillery
            tempint = CInt(game.Data.RuleVar(834))
        End If
        If game.EditObj.OrderType = 14 Then               'Attack = Air-Attack
            tempint = CInt(game.Data.RuleVar(833))
        End If
        If game.EditObj.OrderType = 33 Then               'Attack = Air-Recon
            tempint = CInt(game.Data.RuleVar(833))
        End If


        ' Stack points are shown as current / limit for each side. The defender's current value
        ' becomes "?" when it is zero and some defender was hidden.
        If tempinpower2 = 0 And CanSeeSomething = True Then
            rlist.add("Stack Points", -1, Trim(Str(tempinpower1)) & " / " & Trim(Str(tempint)), "? / " & Trim(Str(acttype)), "", "", -1, Nothing, -1)
        Else
            rlist.add("Stack Points", -1, Trim(Str(tempinpower1)) & " / " & Trim(Str(tempint)), Trim(Str(tempinpower2)) & " / " & Trim(Str(acttype)), "", "", -1, Nothing, -1)
        End If

        ' The attacker column shows the hex's MaxRecon capped at RuleVar(56), and the defender
        ' column shows the averaged reconPts, both out of RuleVar(56).
        rlist.add("Recon Points", -1, Trim(Str(Math.Min(game.Data.RuleVar(56), game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).MaxRecon))) & " / " & Trim(Str(game.Data.RuleVar(56))), Trim(Str(reconPts)) & " / " & Trim(Str(game.Data.RuleVar(56))), "", "", -1, Nothing, -1)

        'DrawConsole
        bitm = BitmapStore.GetBitmap(Me.game.SE1_SUPERIMPOSEBACKGROUND, 0)
        DrawMod.DrawSimple(g, bitm, tey, tex)
        'adds header
        bitm = BitmapStore.GetBitmap(Me.game.SE1_SIDEBARHEADER, 0)
        DrawMod.DrawSimple(g, bitm, tey + 120, tex - 20)
        tstr = "Combat Totals"
        tsize = g.MeasureString(tstr, Me.game.BradatroFont4)
        DrawMod.DrawTextColouredBradatro(g, tstr, Me.game.BradatroFont4, CSng(tey + 120 + 70 - tsize.Width / 2), tex - 10, Color.White, False)

        ' Through case-insensitive naming this reuses maxRow, so the totals list is given 8
        ' visible rows.
        iscounter = -1 : maxrow = 7
        ' The list is painted once into a bitmap and copied onto the window, not added as a
        ' subpart, so it does not react to clicks.
        Dim tlistobj As ListSubPartClass = New ListSubPartClass(rlist, maxrow + 1, 330, -1, game, False, "", False, False, 0, True, 200, False, Me.OwnBitmap, tey + 20, tex + 25, True, Me.game.BradatroFont4, 18, False, False)
        bitm = tlistobj.Paint()
        DrawMod.DrawSimple(g, bitm, tey + 20, tex + 25)


        Dim tstr1 As String = "ATTACK"
        Dim tstr2 As String = "Click to start the attack [Space]"
        Dim tstr3 As String = "Select some attackers in order to be able to attack [Space]"
        If game.EditObj.OrderType = 11 Then 'Attack = Artillery ; checks if unit is in range
            tstr1 = "RANGED ATTACK"
            tstr2 = "Click to start the ranged attack [Space]"
            tstr3 = "Select some ranged-fire capable attackers in order to be able to ranged attack [Space]"
        End If
        If game.EditObj.OrderType = 14 Then 'Attack = Air Attack ; checks if unit is in range
            tstr1 = "AIR ATTACK"
            tstr2 = "Click to start the air attack [Space]"
            tstr3 = "Select some air units to join in this air attack [Space]"
        End If
        If game.EditObj.OrderType = 33 Then 'Attack = Air Recon ; checks if unit is in range
            tstr1 = "AIR RECON"
            tstr2 = "Click to start the air recon [Space]"
            tstr3 = "Select some air units to join in this air recon [Space]"
        End If


        ' The attack button is live only when at least one attacker is chosen. Otherwise the
        ' alternative flag is set and the hint asks the player to pick units. The label and hint
        ' text follow the order type.
        If game.EditObj.TempUnitList.counter > -1 Then
            Me.okid = Me.AddSubPart(New TextButtonPartClass(tstr1, 350, tstr2, Me.OwnBitmap, 468, 631, False, True, 85, 13, Me.game.BradatroFont1, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 468, 631, 350, 85, 1)
        Else
            Me.okid = Me.AddSubPart(New TextButtonPartClass(tstr1, 350, tstr3, Me.OwnBitmap, 468, 631, True, True, 85, 13, Me.game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 468, 631, 350, 85, 1)

        End If


        ' Cancel, Switch and Map are rebuilt on every View; their ids are compared in
        ' HandleMouseClick.
        Me.cancelid = Me.AddSubPart(New TextButtonPartClass("Cancel", 150, "Click to return to main screen [Esc]", Me.OwnBitmap, 680, 142, False, False, 65, 13, Me.game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 680, 142, 150, 65, 1)
        Me.switchId = Me.AddSubPart(New TextButtonPartClass("Switch", 150, "Switch between Regular Attack and Ranged Attack preperation", Me.OwnBitmap, 450, 142, False, False, 65, 13, Me.game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 450, 142, 150, 65, 1)
        Me.mapButId = Me.AddSubPart(New TextButtonPartClass("Map", 70, "Select elgible Units on the Map instead.", Me.OwnBitmap, 605, 142, False, False, 65, 13, Me.game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 605, 142, 70, 65, 1)
        g.Dispose() : g = Nothing



    End Sub

    ''' <summary>
    ''' Escape cancels the preparation and Space starts the attack, but only when TempUnitList has
    ''' at least one unit. Any other key returns an empty result.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim a As Integer
        Dim rc As New WindowReturnClass

        Try
            ' Escape clears tempCanAttack, puts back the saved display modes, throws away the
            ' chosen attackers and closes with command 6.
            If nr = Keys.Escape Then
                For a = 0 To game.Data.UnitCounter
                    game.Data.UnitObj(a).tempCanAttack = False
                Next a
                game.EditObj.HideUnit = oldMode1
                game.EditObj.SpreadUnit = CBool(oldMode2)
                game.EditObj.TempUnitList = New UnitList
                rc.AddCommand(6, 0)
                rc.SetFlag(True)
                Return rc

            ElseIf nr = Keys.Space And game.EditObj.TempUnitList.counter > -1 Then
                ' Space keeps TempUnitList as the attacking force and points both the target and
                ' the order coordinates at the selected hex.
                For a = 0 To game.Data.UnitCounter
                    game.Data.UnitObj(a).tempCanAttack = False
                Next a
                game.EditObj.HideUnit = oldMode1
                game.EditObj.SpreadUnit = CBool(oldMode2)
                game.EditObj.TargetX = game.SelectX
                game.EditObj.TargetY = game.SelectY
                game.EditObj.OrderX = game.SelectX
                game.EditObj.OrderY = game.SelectY
                rc.AddCommand(6, 0)
                rc.SetFlag(True)
                Return rc

            End If
        Catch
        End Try

        ' Any exception in the handlers above is swallowed, so the caller receives a result with
        ' no command.
        Return rc

    End Function

    ''' <summary>
    ''' Handles clicks in three passes: bullseye hexes, then unit icons, then buttons. The first hit
    ''' returns; each change to the attackers calls View and sets the flag.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Coordinate
        Dim a As Integer
        Dim tunitnr As Integer
        Dim i2 As Integer
        Dim j As Integer
        Dim rc As New WindowReturnClass

        tunitnr = -1
        Dim tbx As Integer
        Dim tby As Integer
        Dim tscale As Integer
        Dim c As Coordinate
        Dim j2 As Integer
        Dim k As Integer
        Dim k2 As Integer
        'BullsEye
        tbx = 574 : tby = 327
        i.x = Me.game.SelectX : i.y = Me.game.SelectY : i.onmap = True
        ' Repeats View's neighbour offsets around the centre hex's window position 574,327, so
        ' each 128 by 96 rectangle covers the tile drawn for that neighbour. The centre hex itself
        ' is not clickable.
        For i2 = 1 To 6
            c = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, i2)
            If c.onmap = True Then
                j2 = tbx : k2 = tby
                If i2 = 1 Then k2 = k2 - 96
                If i2 = 2 Then j2 = j2 + 96 + 10 : k2 = k2 - 48
                If i2 = 3 Then j2 = j2 + 96 + 10 : k2 = k2 + 48
                If i2 = 4 Then k2 = k2 + 96
                If i2 = 5 Then j2 = j2 - 96 - 10 : k2 = k2 + 48
                If i2 = 6 Then j2 = j2 - 96 - 10 : k2 = k2 - 48
                ' Only neighbour hexes owned by the current turn can yield a unit.
                If x >= j2 And x < j2 + 128 AndAlso y >= k2 And y < k2 + 96 AndAlso game.Data.MapObj(0).HexObj(c.x, c.y).Regime = game.Data.Turn Then
                    ' The offset inside the tile is passed to ClickOnHexGivesUnit with Zoom set to
                    ' 1; the previous zoom is restored straight after.
                    tscale = game.EditObj.Zoom : game.EditObj.Zoom = 1
                    tunitnr = game.HandyFunctionsObj.ClickOnHexGivesUnit(c.x, c.y, game.EditObj.MapSelected, False, b, x - j2, y - k2, False, False)
                    game.EditObj.Zoom = tscale
                    If tunitnr > -1 Then
                        ' A unit already chosen is removed. A new one is added only if Setup put
                        ' it in EL.
                        If game.EditObj.TempUnitList.CheckIfPresent(tunitnr) Then
                            game.EditObj.TempUnitList.remove(tunitnr)
                            Me.View()
                            rc.SetFlag(True)
                            Return rc
                        Else
                            If tunitnr > -1 Then
                                ' The unit must be in EL, built by Setup for the current order
                                ' type, and must not carry tempCanAttack2.
                                If Me.EL.CheckIfPresent(tunitnr) = True Then
                                    If game.Data.UnitObj(tunitnr).tempCanAttack2 = True Then tunitnr = -1
                                Else
                                    tunitnr = -1
                                End If
                            End If
                            If tunitnr > -1 Then
                                Me.game.EditObj.TempUnitList.add(tunitnr, -1, -1, -1)
                                Me.View()
                                rc.SetFlag(True)
                                Return rc
                            End If
                        End If
                    End If
                End If
            End If
        Next i2

        'units window


        For j = 0 To Me.MouseCounter
            ' MouseData above zero limits this to unit icons (10000 plus the unit number).
            ' Modifier icons, the odds box and dimmed units use -1.
            If Me.MouseData(j) > 0 AndAlso x > Me.MouseRect(j).X And x < Me.MouseRect(j).X + Me.MouseRect(j).Width AndAlso y > Me.MouseRect(j).Y And y < Me.MouseRect(j).Y + Me.MouseRect(j).Height AndAlso Me.MouseData(j) >= 0 Then
                j2 = Me.MouseData(j) - 10000
                ' Enemy icons use the same 10000 offset, so the regime test lets them fall through
                ' without changing anything. Friendly icons toggle in or out of TempUnitList.
                If game.Data.UnitObj(j2).Regime = game.Data.Turn Then
                    If game.EditObj.TempUnitList.CheckIfPresent(j2) = False Then
                        game.EditObj.TempUnitList.add(j2, -1, -1, -1)
                    Else
                        game.EditObj.TempUnitList.remove(j2)
                    End If
                    Me.View()
                    rc.SetFlag(True)
                    Return rc
                End If
            End If
        Next j


        If Me.SubPartCounter > -1 Then
            For i2 = 0 To Me.SubPartCounter
                If x > Me.SubPartX(i2) And x < Me.SubPartX(i2) + Me.SubPartW(i2) AndAlso y > Me.SubPartY(i2) And y < Me.SubPartY(i2) + Me.SubPartH(i2) Then
                    k = Me.SubPartID(i2)

                    ' The attack button works like Space: it clears the flags, restores the modes
                    ' and aims the order at the selected hex, keeping TempUnitList.
                    If k = Me.okid Then
                        For a = 0 To game.Data.UnitCounter
                            game.Data.UnitObj(a).tempCanAttack = False
                        Next a
                        game.EditObj.HideUnit = oldMode1
                        game.EditObj.SpreadUnit = CBool(oldMode2)

                        'moves units towards target hex
                        game.EditObj.TargetX = game.SelectX
                        game.EditObj.TargetY = game.SelectY
                        game.EditObj.OrderX = game.SelectX
                        game.EditObj.OrderY = game.SelectY

                        rc.AddCommand(6, 0)
                        rc.SetFlag(True)
                        Return rc

                    ElseIf k = Me.mapButId Then
                        ' Map closes the window with command 5,14 and PopupValue 30. Only the
                        ' units in EL are marked TempUnitSelectable, so picks on the map are
                        ' limited to the units eligible here.
                        game.EditObj.PopupValue = 30
                        game.EditObj.HideUnit = oldMode1
                        game.EditObj.SpreadUnit = CBool(oldMode2)
                        For a = 0 To game.Data.UnitCounter
                            Me.game.Data.UnitObj(a).TempUnitSelectable = False
                        Next a
                        For a = 0 To Me.EL.counter
                            Me.game.Data.UnitObj(Me.EL.unr(a)).TempUnitSelectable = True
                        Next a
                        rc.AddCommand(5, 14)
                        rc.SetFlag(True)
                        Return rc


                    ElseIf k = Me.cancelid Then
                        ' Cancel does the same as Escape: it clears the flags, restores the modes
                        ' and discards the chosen attackers.
                        For a = 0 To game.Data.UnitCounter
                            game.Data.UnitObj(a).tempCanAttack = False
                        Next a
                        game.EditObj.HideUnit = oldMode1
                        game.EditObj.SpreadUnit = CBool(oldMode2)
                        game.EditObj.TempUnitList = New UnitList
                        rc.AddCommand(6, 0)
                        rc.SetFlag(True)
                        Return rc

                    ElseIf k = Me.switchId Then
                        ' Switching the order type always empties TempUnitList, because
                        ' eligibility differs by type.
                        game.EditObj.TempUnitList = New UnitList
                        ' With air enabled, the order cycles 2, 11, 14, 33 and back to 2; without
                        ' air it alternates between 2 and 11, and an order of 14 or 33 stays as it
                        ' is.
                        If Me.game.EventRelatedObj.Helper_AirEnabled() = True Then    'air is on
                            If game.EditObj.OrderType = 2 Then
                                game.EditObj.OrderType = 11
                            ElseIf game.EditObj.OrderType = 11 Then
                                game.EditObj.OrderType = 14
                            ElseIf game.EditObj.OrderType = 14 Then
                                game.EditObj.OrderType = 33
                            ElseIf game.EditObj.OrderType = 33 Then
                                game.EditObj.OrderType = 2
                            End If
                        Else
                            If game.EditObj.OrderType = 2 Then
                                game.EditObj.OrderType = 11
                            ElseIf game.EditObj.OrderType = 11 Then
                                game.EditObj.OrderType = 2
                            End If
                        End If
                        ' Setup must run before View so EL and the unit flags match the new order
                        ' type.
                        Me.Setup()
                        Me.View()
                        rc.SetFlag(True)
                        Return rc
                    End If
                End If
            Next i2
            ' A click that hits no bullseye hex, unit icon or button returns a result with its
            ' flag set to False.
            rc.SetFlag(False)
            Return rc
        End If

        rc.SetFlag(False)
        Return rc

    End Function

End Class
