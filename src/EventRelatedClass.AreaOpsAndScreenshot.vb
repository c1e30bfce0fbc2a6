' Hex-map operations run by event commands, each reading and rewriting one integer AreaCode slot
' on every hex of map 0: blurring, dividing, adding, clamping, range replacement, border finding
' and flood expansion. Most take the same five-argument shape, so the parameter names do not
' always match their use. ExecScreenshot renders a slot's values into a JPEG through
' Screenshotgrid and then Screenshot1. ExecCopyAreaToHex copies a slot into a hex library
' variable. ExecNewMapSize replaces the map, ExecSetShrowd maps codes to visibility and game-mode
' flags, and ExecGiveSupplyDisperse shares a pool of supply points among units the move prediction
' can reach.
Imports WindowsApplication1.NewEnums

Partial Public Class EventRelatedClass


    Public Sub ExecAreaBlur2(ByVal target As Integer, ByVal percent As Integer, ByVal slot2 As Integer, ByVal tminval2 As Integer, ByVal datastring As String)
        ' The number of blur passes. Each pass reads the values the previous pass committed, so
        ' the blur spreads one ring further per pass.
        Dim count As Integer = 2
        'HexNr_2 = Slot2, tmod = Percent
        Dim x1, x2, y1, y2, xcount, ycount, tdist, newX1, newY1, newX2, newY2, newXcount, newYcount As Integer
        Dim tdist_2 As Integer = 1
        Dim tOK As Boolean
        Dim tOK3 As Boolean
        Dim ownvalue As Integer
        Dim totValue As Integer
        Dim totWeight As Integer
        Dim temparray(,) As Integer
        ' Per-pass output buffer. Reads come from HexObj and writes go here, so within a pass
        ' every hex is computed from unchanged neighbour values.
        ReDim temparray(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ' Clamp percent to 0..100. It is the weight of the neighbourhood average against the hex's
        ' own value.
        If percent > 100 Then
            percent = 100
        End If
        If percent < 0 Then
            percent = 0
        End If
        For i As Integer = 1 To count
            tdist_2 = 1
            For xcount = 0 To game.Data.MapObj(0).MapWidth
                For ycount = 0 To game.Data.MapObj(0).MapHeight
                    temparray(xcount, ycount) = game.Data.MapObj(0).HexObj(xcount, ycount).AreaCode(target)
                Next
            Next
            For xcount = 0 To game.Data.MapObj(0).MapWidth
                For ycount = 0 To game.Data.MapObj(0).MapHeight
                    tOK = False
                    ' slot2 = -1 blurs every hex. Otherwise a hex is blurred only if its slot2
                    ' value is at least tminval2.
                    If slot2 = -1 Then
                        tOK = True
                    ElseIf game.Data.MapObj(0).HexObj(xcount, ycount).AreaCode(slot2) >= tminval2 Then
                        tOK = True
                    End If
                    If tOK = True Then
                        ownvalue = game.Data.MapObj(0).HexObj(xcount, ycount).AreaCode(target)
                        ' Bounding box of radius tdist_2, clipped to the map edges. The Distance
                        ' test below then keeps only hexes within that distance.
                        newX1 = xcount - tdist_2
                        newY1 = ycount - tdist_2
                        newX2 = xcount + tdist_2
                        newY2 = ycount + tdist_2
                        If newX1 < 0 Then newX1 = 0
                        If newY1 < 0 Then newY1 = 0
                        If newX2 > game.Data.MapObj(0).MapWidth Then newX2 = game.Data.MapObj(0).MapWidth
                        If newY2 > game.Data.MapObj(0).MapHeight Then newY2 = game.Data.MapObj(0).MapHeight
                        totValue = 0
                        totWeight = 0
                        For newXcount = newX1 To newX2
                            For newYcount = newY1 To newY2
                                ' tOK3 is always True here, so every hex in the box reaches the
                                ' distance check.
                                tOK3 = True
                                If tOK3 = True Then
                                    If game.HandyFunctionsObj.Distance(xcount, ycount, 0, newXcount, newYcount, 0, tdist_2) <= tdist_2 Then
                                        totValue = totValue + game.Data.MapObj(0).HexObj(newXcount, newYcount).AreaCode(target)
                                        totWeight = totWeight + 1
                                    End If
                                End If
                            Next
                        Next
                        ' Zero sums are skipped, which leaves a hex whose neighbourhood is all
                        ' zero unchanged.
                        If totWeight > 0 And totValue > 0 Then
                            totValue = CInt(totValue / totWeight)
                            ' Worked example: own value 10, neighbourhood average 4, percent 50
                            ' gives CInt(2) + CInt(5) = 7. CInt uses banker's rounding, so 2.5
                            ' becomes 2.
                            totValue = CInt(totValue * percent / 100) + CInt(ownvalue * (100 - percent) / 100)
                            ' Only a smaller, still positive result replaces the value, so this
                            ' blur can only lower values. It never raises them and never drops
                            ' them to zero.
                            If totValue < temparray(xcount, ycount) And totValue > 0 Then
                                temparray(xcount, ycount) = totValue
                            End If
                        End If
                    End If
                Next
            Next
            ' Commit the pass buffer back to the map before the next pass snapshots it again.
            For xcount = 0 To game.Data.MapObj(0).MapWidth
                For ycount = 0 To game.Data.MapObj(0).MapHeight
                    game.Data.MapObj(0).HexObj(xcount, ycount).AreaCode(target) = temparray(xcount, ycount)
                Next
            Next
        Next
    End Sub

    Public Sub ExecSetShrowd(ByVal vally As Integer, ByVal tmod As Integer, ByVal slot2 As Integer, ByVal tval2 As Integer, ByVal datastring As String)
        ' The specific codes 3, 4, 11, 12, 21, 22 and 2 are tested before the catch-all ranges, so
        ' their order matters. For example, 5 falls into the ">= 1" branch, while 2 gets shroud
        ' without peek.
        If vally = 3 Then
            game.Data.FOWOn = True
            game.Data.ShrowdOn = True
            game.Data.ShrowdPeek = True
        ElseIf vally = 4 Then
            game.Data.FOWOn = True
            game.Data.ShrowdOn = False
            game.Data.ShrowdPeek = False
        ElseIf vally = 11 Then
            ' Codes 11, 12, 21 and 22 change only their own flag and leave the fog and shroud
            ' settings as they were.
            game.Data.PasswordsOn = True
        ElseIf vally = 12 Then
            game.Data.PasswordsOn = False
        ElseIf vally = 21 Then
            game.Data.PBEM = True
        ElseIf vally = 22 Then
            game.Data.PBEM = False
        ElseIf vally = 2 Then
            'FOG OF WAR and SHROUD BUT NO PRE-PEEK
            game.Data.FOWOn = True
            game.Data.ShrowdOn = True
            game.Data.ShrowdPeek = False
        ElseIf vally <= 0 Then
            'FOG OF WAR OFF
            game.Data.ShrowdOn = False
            game.Data.FOWOn = False
            game.Data.ShrowdPeek = False
        ElseIf vally >= 1 Then
            'FOG OF WAR ON
            game.Data.ShrowdOn = True
            game.Data.FOWOn = True
            game.Data.ShrowdPeek = False
        End If
    End Sub


    Public Sub ExecAreaDivide(ByVal slot As Integer, ByVal tmod As Integer, ByVal slot2 As Integer, ByVal tval2 As Integer, ByVal datastring As String)
        Dim tx As Integer
        Dim ty As Integer
        For tx = 0 To game.Data.MapObj(0).MapWidth
            For ty = 0 To game.Data.MapObj(0).MapHeight
                ' A negative slot2 divides every hex. Otherwise only hexes whose slot2 value
                ' equals tval2 are divided.
                If slot2 < 0 Then
                    ' CInt rounds half to even, so 7/2 = 3.5 becomes 4 and 5/2 = 2.5 becomes 2.
                    game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot) = CInt(game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot) / tmod)
                Else
                    If game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot2) = tval2 Then
                        game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot) = CInt(game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot) / tmod)
                    End If
                End If
            Next
        Next
    End Sub

    Public Sub ExecAreaMinMax(ByVal slot As Integer, ByVal tmin As Integer, ByVal tmax As Integer, ByVal tval2 As Integer, ByVal datastring As String)
        Dim tx As Integer
        Dim ty As Integer
        For tx = 0 To game.Data.MapObj(0).MapWidth
            For ty = 0 To game.Data.MapObj(0).MapHeight
                ' Min is applied first and Max second, so if tmin > tmax every hex ends at tmin.
                game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot) = Math.Min(tmax, game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot))
                game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot) = Math.Max(tmin, game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot))
            Next
        Next
    End Sub

    Public Sub ExecAreaAdd(ByVal slot As Integer, ByVal tmod As Integer, ByVal slot2 As Integer, ByVal tval2 As Integer, ByVal datastring As String)
        Dim tx As Integer
        Dim ty As Integer
        For tx = 0 To game.Data.MapObj(0).MapWidth
            For ty = 0 To game.Data.MapObj(0).MapHeight
                ' A negative slot2 adds tmod everywhere. Otherwise it adds only where slot2 equals
                ' tval2. A negative tmod subtracts.
                If slot2 < 0 Then
                    game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot) += tmod
                Else
                    If game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot2) = tval2 Then
                        game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot) += tmod
                    End If
                End If
            Next
        Next
    End Sub
    Public Sub ExecAreaRangeChange(ByVal slot As Integer, ByVal minVal As Integer, ByVal maxVal As Integer, ByVal newVal As Integer, ByVal datastring As String)
        Dim tx As Integer
        Dim ty As Integer
        Dim value As Integer
        For tx = 0 To game.Data.MapObj(0).MapWidth
            For ty = 0 To game.Data.MapObj(0).MapHeight
                value = game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot)
                ' Both bounds are inclusive. With minVal 3, maxVal 5 and newVal 0, values 3, 4 and
                ' 5 become 0.
                If value >= minVal And value <= maxVal Then
                    game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot) = newVal
                End If
            Next
        Next
    End Sub
    Public Sub ExecAreaToStringlist(ByVal slot As Integer, ByVal stringlistID As Integer, ByVal maxVal As Integer, ByVal newVal As Integer, ByVal datastring As String)
        Dim tx As Integer
        Dim ty As Integer
        Dim tstringListNr As Integer
        Dim tstringlistValue As Integer
        Dim value As Integer
        Dim index As Integer
        Dim tlist As SimpleList
        ' The id is turned into a string-list index. -1 means no list has that id, and nothing is
        ' done.
        tstringListNr = game.HandyFunctionsObj.GetStringListByID(stringlistID)
        If tstringListNr = -1 Then Exit Sub
        ' Remove rows from the last one down while Length is not -1. Length acts as the last row
        ' index, so -1 means the list is empty.
        While game.Data.StringListObj(tstringListNr).Length > -1
            game.Data.StringListObj(tstringListNr).RemoveRow(game.Data.StringListObj(tstringListNr).Length)
        End While
        tlist = New SimpleList
        For tx = 0 To game.Data.MapObj(0).MapWidth
            For ty = 0 To game.Data.MapObj(0).MapHeight
                value = game.Data.MapObj(0).HexObj(tx, ty).AreaCode(slot)
                ' Tally the distinct slot values: Id holds the value and Weight counts how many
                ' hexes have it.
                index = tlist.FindNr(value, -1, -1, -1, -1, -1)
                If index = -1 Then
                    tlist.Add(value, 1, 0, 0, 0, 0, 0, True, False)
                Else
                    tlist.Weight(index) = tlist.Weight(index) + 1
                End If
            Next
        Next
        ' Rows come out in whatever order SimpleList.Sort gives. Column 0 is the value and column
        ' 1 is its hex count. Counter is the last index, so the loop is inclusive.
        tlist.Sort()
        For tx = 0 To tlist.Counter
            game.Data.StringListObj(tstringListNr).SetItem(tx, 0, tlist.Id(tx).ToString)
            game.Data.StringListObj(tstringListNr).SetItem(tx, 1, tlist.Weight(tx).ToString)
        Next
    End Sub

    ''Graafix
    Public Sub ExecScreenshot(ByVal slot As Integer, ByVal filename As String, ByVal tval2 As Integer, ByVal tmode As Integer, ByVal datastring As String)
        ' Screenshots are written only when this rule variable is 1 or more.
        If game.Data.RuleVar(eInt.LogWriteDuringGame) < 1 Then Exit Sub
        ' The file is opened before the Try, so both the success path and the Catch can close it.
        ' An existing file of the same name is overwritten.
        Dim fs As New IO.FileStream(game.AppPath & "logs/" & filename & ".jpg", IO.FileMode.Create)
        Dim newWidth As Integer
        Dim newHeight As Integer
        Try
            ' 40 by 32 pixels per hex, plus margins for the half-hex offset of odd columns and the
            ' caption. A map with MapWidth 9 gives 9*40+80 = 440 pixels wide.
            Using bm = New Bitmap(game.Data.MapObj(0).MapWidth * 40 + 80, game.Data.MapObj(0).MapHeight * 32 + 68, Imaging.PixelFormat.Format24bppRgb)
                bm.SetResolution(DPIx, DPIy)
                Dim g As Graphics = Graphics.FromImage(bm)
                Try
                    ' The caption goes 15 pixels above the bottom edge, in the margin below the
                    ' grid.
                    DrawText(g, "Matrix : " & filename, New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), 10, bm.Height - 15)
                    ' The grid is drawn first so the numbers from Screenshot1 appear on top of the
                    ' hex images.
                    Screenshotgrid(g, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 0, 0)
                    Screenshot1(g, slot, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                Finally
                    If IsNothing(g) = False Then
                        g.Dispose()
                        g = Nothing
                    End If
                End Try
                bm.Save(fs, System.Drawing.Imaging.ImageFormat.Jpeg)
                fs.Close()
            End Using
        Catch ex As Exception
            fs.Close()
        End Try
    End Sub
    Sub Screenshotgrid(ByRef g As Graphics, ByVal width As Integer, ByVal height As Integer, ByVal left As Integer, ByVal top As Integer)
        Dim tbitmap As Bitmap = Nothing
        For xcount As Integer = 0 To width
            For ycount As Integer = 0 To height
                tbitmap = game.CustomBitmapObj.DrawHex(xcount + left, ycount + top, 0, False, False, False, Nothing, 0, 0, 255, 0, False, True, False, Nothing, False)
                ' Even columns sit on the 32-pixel rows and odd columns are shifted down 16
                ' pixels, matching the hex staggering. Screenshot1 uses the same offsets so the
                ' text lines up. The "xcount = 0" test is already covered by Mod 2.
                If xcount = 0 Or xcount Mod 2 = 0 Then
                    DrawMod.DrawScaled(g, tbitmap, xcount * 40, ycount * 32, 40, 32, False)
                    DrawMod.DrawRectangle(g, xcount * 40, ycount * 32, 40, 32, 255, 255, 255, 255, 1)

                Else
                    DrawMod.DrawScaled(g, tbitmap, xcount * 40, ycount * 32 + 16, 40, 32, False)
                    DrawMod.DrawRectangle(g, xcount * 40, ycount * 32 + 16, 40, 32, 255, 255, 255, 255, 1)

                End If
            Next
        Next
    End Sub
    Sub Screenshot1(ByRef g As Graphics, ByRef areaslotnr As Integer, ByVal width As Integer, ByVal height As Integer)
        Dim hexbegin As Integer
        Dim count As Integer
        Dim hexbegin2 As Integer
        Dim showhex As String
        Dim count2 As Integer
        Dim MapObjTNr(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Using hexFont As New Font("Times New Roman", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        For count = 0 To width
            For count2 = 0 To height
                ' Str puts a leading space before non-negative numbers, so the text starts one
                ' character in from the hex corner.
                showhex = Str(game.Data.MapObj(0).HexObj(count, count2).AreaCode(areaslotnr))
                If count = 0 Or count Mod 2 = 0 Then
                    DrawTextOutline(g, showhex, hexFont, count * 40 + 2, count2 * 32 + 2)
                Else
                    DrawTextOutline(g, showhex, hexFont, count * 40 + 2, count2 * 32 + 2 + 16)
                End If
            Next
        Next
        End Using
    End Sub

    Public Sub ExecAreaFindBorders(ByVal slot As Integer, ByVal tval1 As Integer, ByVal tval2 As Integer, ByVal tmode As Integer, ByVal datastring As String)
        Dim xcount As Integer
        Dim ycount As Integer
        Dim neighbourCount As Integer
        Dim basevalue As Integer
        Dim tValue As Integer
        Dim tTarget As Integer
        Dim edit As Boolean
        Dim editArray(,) As Integer
        ReDim editArray(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For xcount = 0 To game.Data.MapObj(0).MapWidth
            For ycount = 0 To game.Data.MapObj(0).MapHeight
                tValue = game.Data.MapObj(0).HexObj(xcount, ycount).AreaCode(slot)
                ' VB's And binds tighter than Or, so a hex qualifies if its value equals tval1, or
                ' if tval1 is -1 and its value is positive. The same rule applies to tval2 for the
                ' neighbour.
                If tValue = tval1 Or tval1 = -1 And tValue > 0 Then
                    ' Six neighbour directions, numbered 0 to 5 in this loop. Neighbours that fall
                    ' off the map are skipped.
                    For neighbourCount = 0 To 5
                        Dim neighbour As Coordinate = game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount)
                        If neighbour.onmap Then
                            tTarget = game.Data.MapObj(0).HexObj(game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount).x, game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount).y).AreaCode(slot)
                            If tTarget = tval2 Or tval2 = -1 And tTarget > 0 Then
                                ' Only pairs with different values count as a border, which
                                ' matters when both filters are -1.
                                If tValue <> tTarget Then
                                    ' Mode 1 marks both hexes of each border pair. Mode 2 marks
                                    ' only the qualifying source hex.
                                    If tmode = 1 Then
                                        'Highlight borders between tval1 and tval2
                                        editArray(xcount, ycount) = 1
                                        editArray(game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount).x, game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount).y) = 1
                                    ElseIf tmode = 2 Then
                                        'Highlight location of tval1nearby tval2
                                        editArray(xcount, ycount) = 1
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next
        ' In modes 1 and 2 the slot is overwritten with a 0/1 mask. Any other mode scans the map
        ' but changes nothing.
        If tmode = 1 Or tmode = 2 Then
            For xcount = 0 To game.Data.MapObj(0).MapWidth
                For ycount = 0 To game.Data.MapObj(0).MapHeight
                    game.Data.MapObj(0).HexObj(xcount, ycount).AreaCode(slot) = editArray(xcount, ycount)
                Next
            Next
        End If

    End Sub


    Public Sub ExecAreaExpand(ByVal slot As Integer, ByVal tmod As Integer, ByVal slot2 As Integer, ByVal tval2 As Integer, ByVal datastring As String)
        Dim xcount As Integer
        Dim ycount As Integer
        Dim neighbourCount As Integer
        Dim edit As Boolean
        Dim editLoop As Integer
        Dim loopCount As Integer
        Dim editArray(,) As Integer
        Dim basevalue As Integer
        Dim tvalue As Integer
        Dim tTarget As Integer
        Dim totAdd As Integer
        Dim totValue As Integer
        Dim maxCount As Integer

        ' editArray records the pass in which each hex was filled. 0 means not yet filled by this
        ' expansion, and pass n writes n+1. Only hexes whose mark equals the current editLoop
        ' expand, so cells filled in a pass wait until the next one.
        ReDim editArray(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ' Caps the number of passes at the larger map dimension. It is tripled in the random mode,
        ' where blocked fills slow the spread.
        maxCount = Math.Max(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        If slot2 = -2 Then
            maxCount = maxCount * 3
        End If
        Do
            totAdd = 0
            loopCount += 1
            For xcount = 0 To game.Data.MapObj(0).MapWidth
                For ycount = 0 To game.Data.MapObj(0).MapHeight
                    basevalue = game.Data.MapObj(0).HexObj(xcount, ycount).AreaCode(slot)
                    ' In pass 0, every positive hex with mark 0 is a seed. Later passes expand
                    ' only the hexes filled in the pass before.
                    If basevalue > 0 And editArray(xcount, ycount) = editLoop Then
                        For neighbourCount = 1 To 6
                            Dim neighbour As Coordinate = game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount)
                            If neighbour.onmap Then
                                If editArray(game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount).x, game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount).y) = 0 Then
                                    tvalue = game.Data.MapObj(0).HexObj(game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount).x, game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount).y).AreaCode(slot)
                                    ' Only empty (0) hexes are filled, so existing positive areas
                                    ' are never overwritten.
                                    If tvalue = 0 Then
                                        edit = False
                                        ' With tvalue 0, tmod > 0 always allows the fill, since
                                        ' basevalue is positive. tmod < 0 needs basevalue of at
                                        ' least 2, so a chain 5, 4, 3, 2, 1 stops before reaching
                                        ' 0. tmod = 0 copies the value unchanged.
                                        If tmod > 0 Then
                                            If tvalue < basevalue Then
                                                edit = True
                                            End If
                                        ElseIf tmod < 0 Then
                                            If tvalue < basevalue - 1 Then
                                                edit = True
                                            End If
                                        ElseIf tmod = 0 AndAlso tvalue = 0 Then
                                            edit = True
                                        End If
                                        ' slot2 above -1 requires the source hex, not the
                                        ' neighbour, to have slot2 equal to tval2. slot2 = -2
                                        ' blocks a fill when a roll of 0..100 falls below tval2,
                                        ' so tval2 = 30 blocks 30 of the 101 outcomes.
                                        If slot2 > -1 Then
                                            If game.Data.MapObj(0).HexObj(xcount, ycount).AreaCode(slot2) <> tval2 Then edit = False
                                        ElseIf slot2 = -2 Then
                                            If RandyNumber.Next(0, 101) < tval2 Then edit = False
                                        End If
                                        If edit = True Then
                                            totAdd += 1
                                            editArray(game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount).x, game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount).y) = editLoop + 1
                                            ' The filled hex gets the source's value plus tmod.
                                            ' Seed 5 with tmod -1 gives rings of 4, 3, 2 and 1.
                                            game.Data.MapObj(0).HexObj(game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount).x, game.HandyFunctionsObj.HexNeighbour(xcount, ycount, 0, neighbourCount).y).AreaCode(slot) = game.Data.MapObj(0).HexObj(xcount, ycount).AreaCode(slot) + tmod
                                        End If
                                    End If
                                End If

                            End If
                        Next
                    End If
                Next
            Next
            editLoop += 1
            ' The loop stops when a pass fills nothing or the pass cap is reached.
            If loopCount >= maxCount Then
                totAdd = 0
            End If
        Loop While totAdd > 0

    End Sub

    Public Sub ExecCopyAreaToHex(ByVal slot As Integer, ByVal libName As String, ByVal varName As String, ByVal percentAp As Integer, ByVal datastring As String)
        'Hexnr_2 = libname, tmod = varname
        Dim tvalue As Integer
        Dim tOK2 As Boolean
        Dim tOK As Boolean
        Dim xcount As Integer
        Dim ycount As Integer
        Dim hexlibvarcount As Integer
        Dim tlibvarslot As Integer

        ' Look for an existing hex-type library variable whose library name and variable name both
        ' match, ignoring case and outer spaces. On a match, Exit For leaves tlibvarslot on that
        ' variable.
        For tlibvarslot = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(tlibvarslot).libId.libSlot > -1 And game.Data.LibVarObj(tlibvarslot).type = LibVarType.Hex Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(tlibvarslot).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If Trim(LCase(game.Data.LibVarObj(tlibvarslot).name)) = Trim(LCase(varName)) Then
                        tOK2 = True
                        Exit For
                    End If
                End If
            End If
        Next
        For xcount = 0 To game.Data.MapObj(0).MapWidth
            For ycount = 0 To game.Data.MapObj(0).MapHeight
                tvalue = game.Data.MapObj(0).HexObj(xcount, ycount).AreaCode(slot)
                ' With no match, the variable is created on the first hex and the last libvar slot
                ' is taken as the new one. tOK2 makes sure this happens only once.
                If tOK2 = False Then
                    ExecSetHexLibvar(libName, varName, tvalue, 0, "")
                    tlibvarslot = game.Data.LibVarCounter
                    tOK2 = True
                End If
                tOK = False
                ' Update this hex's entry for the variable if it has one, otherwise add one with
                ' the slot value.
                For hexlibvarcount = 0 To game.Data.MapObj(0).HexObj(xcount, ycount).HexLibVarCounter
                    If game.Data.MapObj(0).HexObj(xcount, ycount).HexLibVarSlotNr(hexlibvarcount) = tlibvarslot Then
                        game.Data.MapObj(0).HexObj(xcount, ycount).HexLibVarValue(hexlibvarcount) = tvalue
                        tOK = True
                    End If
                Next
                If tOK = False Then
                    game.Data.MapObj(0).HexObj(xcount, ycount).AddHexLibVar(tlibvarslot, tvalue)
                End If
            Next
        Next
    End Sub

    Public Sub ExecNewMapSize(ByVal w As Integer, ByVal h As Integer, ByVal maploop As Integer, ByVal percentAp As Integer, ByVal datastring As String)
        'HexNr_2 = Width, Hexby = height
        w -= 1
        h -= 1
        game.Data.MapObj(0) = New MapClass(0, -1, w, h)
        ' Values other than 0 or 1 leave MapLoop as the new MapClass set it.
        If maploop = 1 Then game.Data.MapObj(0).MapLoop = True
        If maploop = 0 Then game.Data.MapObj(0).MapLoop = False
    End Sub

    Public Sub ExecGiveSupplyDisperse(ByVal x As Integer, ByVal y As Integer, ByVal pts As Integer, ByVal percentAp As Integer, ByVal datastring As String)
        Dim tunit As Integer
        Dim txcount, tycount, newX, newY, totSupplyLoss, totNeeded, newNeeded As Integer
        Dim tmod As Single
        Dim tlist As New SimpleList

        ' Fills EditObj.TempValue with movement costs from (x, y) for the current regime. The
        ' range passed is RuleVar(3) scaled by percentAp percent, and the results are scaled back
        ' below.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3) * percentAp / 100), x, y, 0, True, True, True, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
        For tunit = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(tunit).Regime = game.Data.Turn Then
                ' Only own, placed, non-predefined units on map 0 are considered. newX holds the
                ' map index and newY the cost read for the unit's hex.
                If game.Data.UnitObj(tunit).PreDef = -1 And game.Data.UnitObj(tunit).X > -1 And game.Data.UnitObj(tunit).Map = 0 Then
                    txcount = game.Data.UnitObj(tunit).X
                    tycount = game.Data.UnitObj(tunit).Y
                    newX = game.Data.UnitObj(tunit).Map
                    newY = game.EditObj.TempValue(newX).Value(txcount, tycount)
                    ' Costs of 999 or more are treated as unreached. A cost of 30 with percentAp
                    ' 50 scales to 30*100/50 = 60 before being compared with RuleVar(3).
                    If newY < 999 Then
                        newY = CInt(newY * 100 / percentAp)
                        If newY <= game.Data.RuleVar(3) Then
                            ' Need is missing inbound supply. For an HQ it is reduced by the gap
                            ' between SupplyReq and SupplyOut, and it is floored at zero.
                            newNeeded = game.Data.UnitObj(tunit).SupplyInReq - game.Data.UnitObj(tunit).SupplyIn
                            If game.Data.UnitObj(tunit).IsHQ = True Then
                                newNeeded = newNeeded - (game.Data.UnitObj(tunit).SupplyReq - game.Data.UnitObj(tunit).SupplyOut)
                            End If
                            If 0 > newNeeded Then newNeeded = 0
                            ' Thresholds are tested from the highest rule variable down, so the
                            ' farthest band gets 25% of the need, the next 50% and the next 75%.
                            If newY >= CInt(game.Data.RuleVar(53)) Then
                                newNeeded = CInt(newNeeded * 0.25)
                            ElseIf newY >= CInt(game.Data.RuleVar(52)) Then
                                newNeeded = CInt(newNeeded * 0.5)
                            ElseIf newY >= CInt(game.Data.RuleVar(51)) Then
                                newNeeded = CInt(newNeeded * 0.75)
                            End If
                            totNeeded = totNeeded + newNeeded
                            tlist.Add(tunit, newNeeded, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            End If
        Next
        If tlist.Counter > -1 Then
            ' Share factor, capped at 1 so no unit gets more than its adjusted need. With pts 50
            ' and needs 40 and 60, tmod is 0.5, giving 20 and 30.
            tmod = pts / totNeeded
            If tmod > 1 Then tmod = 1
            For tunit = 0 To tlist.Counter
                ' In this loop newY holds the unit index and totNeeded holds that unit's share.
                newY = tlist.Id(tunit)
                totNeeded = CInt(tlist.Weight(tunit) * tmod)
                game.Data.UnitObj(newY).Supply = game.Data.UnitObj(newY).Supply + totNeeded
                game.Data.UnitObj(newY).SupplyIn = game.Data.UnitObj(newY).SupplyIn + totNeeded
            Next
        End If

    End Sub

End Class
