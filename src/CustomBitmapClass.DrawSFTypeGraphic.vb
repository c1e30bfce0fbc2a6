' Builds a transparent bitmap for a given SF type by layering every matching graphic row from an
' SE_Data string list, tinted in the regime's colours. The rows are scanned twice with the same
' condition checks. The first pass sizes the canvas from the largest cell dimensions and the
' smallest pair of side margins. The second pass crops each qualifying cell out of its event
' picture and draws it, plain or coloured. Colour choice depends on whether the unit is militia,
' has a light setting, or uses the regime's second colour set.
Partial Public Class CustomBitmapClass

    Public Function DrawSFTypeGraphic(sfTypeNr As Integer, isMilitia As Boolean, cultureGroupId As Integer, regimeNr As Integer, fromUnr As Integer, subCultureId As Integer) As Bitmap
        ' With designer data below 199, subculture matching is disabled here and orderInt stays 0
        ' in both loops, so the type 3 subculture checks never reject a row.
        If CInt(Val(game.Data.Designer)) < 199 Then subCultureId = 0
        Dim testInt As Integer, testInt2 As Integer, testInt3 As Integer, orderInt As Integer, createBool As Boolean
        Dim testInt4 As Integer, testInt5 As Integer, testInt6 As Integer, testInt7 As Integer, testInt8 As Integer, testInt9 As Integer, testInt10 As Integer
        Dim testInt11 As Integer, testInt12 As Integer, testInt13 As Integer, testInt14 As Integer, setrouteBitmap As Integer
        Dim isSecondCol As Boolean = False
        ' A linked historical unit whose TempVar1 is 1, or a theater value of 2 on the SF type,
        ' switches tinting to the regime's Red2/Green2/Blue2 colours further down.
        If fromUnr > -1 And fromUnr <= game.Data.UnitCounter Then
            If game.Data.UnitObj(fromUnr).Historical > -1 Then
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(fromUnr).Historical).TempVar1 = 1 Then
                    isSecondCol = True
                End If
            End If
        End If
        If game.Data.SFTypeObj(sfTypeNr).Theater = 2 Then
            isSecondCol = True
        End If

        ' testInt15 indexes the string list of graphic rows: column 0 selects the group, 2–9 hold
        ' two conditions, 10 the event picture, 11–12 the grid cell, 13–14 the cell size, 15 the
        ' tint mode, 16–17 the trim margins and 25 the subculture.
        Dim testInt15 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 441, 0, 0)) '441 = SE_Data
        ' Only rows whose column 0 equals this SF type variable take part in either pass.
        setrouteBitmap = game.Data.SFTypeObj(sfTypeNr).SFTypeVar(89)

        Dim width As Integer
        Dim spaceBX As Integer = 0
        Dim drawWidth As Integer
        ' The culture group passed in is replaced when variable 61 is below 1 and variable 81 is
        ' positive, which changes which type 3 conditions succeed.
        If game.Data.SFTypeObj(sfTypeNr).SFTypeVar(61) < 1 And game.Data.SFTypeObj(sfTypeNr).SFTypeVar(81) > 0 Then
            cultureGroupId = 105
        End If
        ' Base tint is the regime colour raised by 30 and capped at 255, e.g. Red 100 gives 130
        ' and Red 240 gives 255.
        Dim rnew0 As Integer = Math.Min(255, game.Data.RegimeObj(regimeNr).Red + 30)
        Dim gnew0 As Integer = Math.Min(255, game.Data.RegimeObj(regimeNr).Green + 30)
        Dim bnew0 As Integer = Math.Min(255, game.Data.RegimeObj(regimeNr).Blue + 30)

        Dim lightOn As Integer = 0
        ' Militia units with a positive historical value 13 blend in the colour from that row of
        ' string list 200, columns 7 to 9.
        If isMilitia = True And fromUnr > -1 Then
            lightOn = game.Data.HistoricalUnitObj(game.Data.UnitObj(fromUnr).Historical).GiveHisVarValue(13)
            If lightOn > 0 Then
                Dim lightID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0)) '200 is SE_Data
                Dim lightRed As Integer = Val(DrawMod.TGame.Data.StringListObj(lightID).GetData(0, lightOn, 7))
                Dim lightGreen As Integer = Val(DrawMod.TGame.Data.StringListObj(lightID).GetData(0, lightOn, 8))
                Dim lightBlue As Integer = Val(DrawMod.TGame.Data.StringListObj(lightID).GetData(0, lightOn, 9))
                ' First step moves the tint 40% toward the light colour: with tint 130 and light
                ' 200, 130 + floor(70 * 0.4) = 158.
                rnew0 = rnew0 + Math.Floor((lightRed - rnew0) * 0.4)
                gnew0 = gnew0 + Math.Floor((lightGreen - gnew0) * 0.4)
                bnew0 = bnew0 + Math.Floor((lightBlue - bnew0) * 0.4)
                ' Then the light colour is added to three quarters of the result, e.g. 200 + 118.5
                ' = 318.5, which the clamp below reduces to 255.
                rnew0 = Math.Floor(lightRed + ((3 * rnew0) / 4))
                gnew0 = Math.Floor(lightGreen + ((3 * gnew0) / 4))
                bnew0 = Math.Floor(lightBlue + ((3 * bnew0) / 4))
                rnew0 = Math.Max(0, Math.Min(255, rnew0))
                gnew0 = Math.Max(0, Math.Min(255, gnew0))
                bnew0 = Math.Max(0, Math.Min(255, bnew0))
            End If
        End If
        ' r0/g0/b0 is a paler tint, two parts base colour to one part 180: tint 130 gives (260 +
        ' 180) / 3 ≈ 146.7, stored as 147.
        Dim r0 As Integer = (rnew0 + rnew0 + 180) / 3
        Dim g0 As Integer = (gnew0 + gnew0 + 180) / 3
        Dim b0 As Integer = (bnew0 + bnew0 + 180) / 3

        ' For the second colour set the pale tint is weighted two parts 180 to one part colour, so
        ' it stays closer to grey than the primary one.
        If isSecondCol = True Then
            rnew0 = Math.Min(255, game.Data.RegimeObj(regimeNr).Red2 + 30)
            gnew0 = Math.Min(255, game.Data.RegimeObj(regimeNr).Green2 + 30)
            bnew0 = Math.Min(255, game.Data.RegimeObj(regimeNr).Blue2 + 30)
            r0 = (rnew0 + 180 + 180) / 3
            g0 = (gnew0 + 180 + 180) / 3
            b0 = (bnew0 + 180 + 180) / 3
        End If

        ' The margins start at 99 so the first qualifying row with a smaller left+right sum
        ' replaces them; the smallest sum found sets the trim.
        testInt12 = 99
        testInt13 = 99
        For n = 0 To game.Data.StringListObj(testInt15).Length
            'test all lines
            testInt = Val(game.Data.StringListObj(testInt15).Data(n, 0))
            orderInt = 0
            ' Column 25 is only read for designer data 199 and above; it is the subculture a row
            ' requires, 0 meaning none.
            If CInt(Val(game.Data.Designer)) >= 199 Then
                orderInt = Val(game.Data.StringListObj(testInt15).Data(n, 25))
            End If
            If testInt = setrouteBitmap Then
                'if matches, then check subconditions: if route is blocked, check all condition against sftype
                testInt2 = Val(game.Data.StringListObj(testInt15).Data(n, 10))

                If testInt2 > -1 Then
                    'if the path graphic is there, go through the 2 conditions
                    createBool = True
                    ' Two condition slots per row, each four columns wide: variable index, type,
                    ' value A, value B. Type 0 or below is skipped, and any type not handled below
                    ' also passes.
                    For n2 = 0 To 1
                        testInt8 = Val(game.Data.StringListObj(testInt15).Data(n, 3 + (n2 * 4)))
                        If testInt8 > 0 Then
                            testInt3 = Val(game.Data.StringListObj(testInt15).Data(n, 2 + (n2 * 4)))
                            testInt9 = Val(game.Data.StringListObj(testInt15).Data(n, 4 + (n2 * 4)))
                            testInt10 = Val(game.Data.StringListObj(testInt15).Data(n, 5 + (n2 * 4)))
                            If testInt8 = 1 Then
                                If game.Data.SFTypeObj(sfTypeNr).SFTypeVar(testInt3) <> testInt9 Then createBool = False
                            ElseIf testInt8 = 2 Then
                                If game.Data.SFTypeObj(sfTypeNr).SFTypeVar(testInt3) < testInt9 Or game.Data.SFTypeObj(sfTypeNr).SFTypeVar(testInt3) > testInt10 Then createBool = False
                            ElseIf testInt8 = 3 Then
                                ' Type 3 matches the culture group against A or B and ties
                                ' subculture to column 25 both ways: a row with a subculture needs
                                ' that exact one, and a unit with a subculture needs a row that
                                ' has one. For example, subCultureId 3 only passes rows whose
                                ' column 25 is 3.
                                If cultureGroupId <> testInt9 And cultureGroupId <> testInt10 Then createBool = False
                                If orderInt > 0 Then
                                    If subCultureId <> orderInt Then createBool = False
                                End If
                                If subCultureId > 0 Then
                                    If orderInt < 1 Then createBool = False
                                End If
                            ElseIf testInt8 = 4 Then
                                If game.Data.SFTypeObj(sfTypeNr).SFTypeVar(testInt3) < testInt9 Then createBool = False
                            ElseIf testInt8 = 5 Then
                                If game.Data.SFTypeObj(sfTypeNr).SFTypeVar(testInt3) > testInt9 Then createBool = False
                            End If
                        End If
                        If createBool = False Then Exit For
                    Next n2
                    If createBool = True Then
                        'this type of SE has an graphic (route) with conditions being filled
                        testInt5 = Val(game.Data.StringListObj(testInt15).Data(n, 13))
                        testInt6 = Val(game.Data.StringListObj(testInt15).Data(n, 14))

                        testInt7 = Val(game.Data.StringListObj(testInt15).Data(n, 16))
                        testInt14 = Val(game.Data.StringListObj(testInt15).Data(n, 17))


                        ' A row contributes to sizing only if both its cell width (13) and height
                        ' (14) are positive; the canvas takes the largest of each.
                        If testInt5 > 0 And testInt6 > 0 Then
                            If testInt5 > spaceBX Then spaceBX = testInt5
                            If testInt6 > width Then width = testInt6
                            If testInt7 + testInt14 < testInt12 + testInt13 Then
                                testInt12 = testInt7
                                testInt13 = testInt14
                            End If
                        End If
                    End If
                End If
            End If
        Next n

        'Now draw the bitmap

        If spaceBX > 0 And width > 0 Then
            ' Canvas width is the cell width minus both margins, e.g. cell 64 with margins 5 and 7
            ' gives 52.
            drawWidth = spaceBX - (testInt12 + testInt13)
            Dim width2 As Integer = width
            Dim g As Graphics
            ' The returned bitmap is premultiplied ARGB cleared to transparent, so areas no layer
            ' covers stay see-through; the caller receives it and Graphics is released below.
            Dim newBitmap As New System.Drawing.Bitmap(drawWidth, width2, Imaging.PixelFormat.Format32bppPArgb)
            g = Graphics.FromImage(newBitmap)
            g.Clear(Color.Transparent)
            For n = 0 To game.Data.StringListObj(testInt15).Length
                'test all lines
                testInt = Val(game.Data.StringListObj(testInt15).Data(n, 0))
                orderInt = 0
                If CInt(Val(game.Data.Designer)) >= 199 Then
                    orderInt = Val(game.Data.StringListObj(testInt15).Data(n, 25))
                End If
                If testInt = setrouteBitmap Then
                    'if matches, then check subconditions: if route is blocked, check all condition against sftype
                    createBool = True
                    For n2 = 0 To 1
                        testInt8 = Val(game.Data.StringListObj(testInt15).Data(n, 3 + (n2 * 4)))
                        If testInt8 > 0 Then
                            testInt3 = Val(game.Data.StringListObj(testInt15).Data(n, 2 + (n2 * 4)))
                            testInt9 = Val(game.Data.StringListObj(testInt15).Data(n, 4 + (n2 * 4)))
                            testInt10 = Val(game.Data.StringListObj(testInt15).Data(n, 5 + (n2 * 4)))
                            If testInt8 = 1 Then
                                If game.Data.SFTypeObj(sfTypeNr).SFTypeVar(testInt3) <> testInt9 Then createBool = False
                            ElseIf testInt8 = 2 Then
                                If game.Data.SFTypeObj(sfTypeNr).SFTypeVar(testInt3) < testInt9 Or game.Data.SFTypeObj(sfTypeNr).SFTypeVar(testInt3) > testInt10 Then createBool = False
                            ElseIf testInt8 = 3 Then
                                If cultureGroupId <> testInt9 And cultureGroupId <> testInt10 Then createBool = False
                                If orderInt > 0 Then
                                    If subCultureId <> orderInt Then createBool = False
                                End If
                                If subCultureId > 0 Then
                                    If orderInt < 1 Then createBool = False
                                End If
                            ElseIf testInt8 = 4 Then
                                If game.Data.SFTypeObj(sfTypeNr).SFTypeVar(testInt3) < testInt9 Then createBool = False
                            ElseIf testInt8 = 5 Then
                                If game.Data.SFTypeObj(sfTypeNr).SFTypeVar(testInt3) > testInt9 Then createBool = False
                            End If
                        End If
                        If createBool = False Then Exit For
                    Next n2
                    ' The same conditions are re-evaluated, but rows with non-positive sizes are
                    ' drawn here even though they were ignored when sizing.
                    If createBool = True And Val(game.Data.StringListObj(testInt15).Data(n, 10)) > -1 Then
                        'this type of SE has an graphic (route) with conditions being filled
                        testInt2 = Val(game.Data.StringListObj(testInt15).Data(n, 10))

                        testInt3 = Val(game.Data.StringListObj(testInt15).Data(n, 11))
                        testInt4 = Val(game.Data.StringListObj(testInt15).Data(n, 12))
                        testInt11 = Val(game.Data.StringListObj(testInt15).Data(n, 15))
                        ' Cells sit in a grid with one-pixel gutters, e.g. cell column 2 with
                        ' width 64 starts at 1 + 2 * 65 = 131; the first rectangle adds the left
                        ' margin to that start.
                        Dim offsetX As Integer = 1 + (testInt3 * (spaceBX + 1))
                        Dim offsetY As Integer = 1 + (testInt4 * (width + 1))
                        ' Tint mode 2 uses the stronger tint. For militia it draws the untinted
                        ' picture first and then the tint at 0.5, while other units get the tint
                        ' at 1.
                        If testInt11 = 2 Then
                            If isMilitia = True Then
                                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.Data.EventPicNr(testInt2), 0), New Rectangle(offsetX + testInt12, offsetY, drawWidth, width2), New Rectangle(0, 0, drawWidth, width2))
                                DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(DrawMod.TGame.Data.EventPicNr(testInt2), 0), New Rectangle(offsetX + testInt12, offsetY, drawWidth, width2), New Rectangle(0, 0, drawWidth, width2), rnew0 / 256, gnew0 / 256, bnew0 / 256, 0.5)
                            Else
                                DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(DrawMod.TGame.Data.EventPicNr(testInt2), 0), New Rectangle(offsetX + testInt12, offsetY, drawWidth, width2), New Rectangle(0, 0, drawWidth, width2), rnew0 / 256, gnew0 / 256, bnew0 / 256, 1)
                            End If
                        ElseIf testInt11 = 1 Then
                            ' Tint mode 1 uses the paler tint, at 0.25 for militia and 1
                            ' otherwise.
                            If isMilitia = True Then
                                DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(DrawMod.TGame.Data.EventPicNr(testInt2), 0), New Rectangle(offsetX + testInt12, offsetY, drawWidth, width2), New Rectangle(0, 0, drawWidth, width2), r0 / 256, g0 / 256, b0 / 256, 0.25)
                            Else
                                DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(DrawMod.TGame.Data.EventPicNr(testInt2), 0), New Rectangle(offsetX + testInt12, offsetY, drawWidth, width2), New Rectangle(0, 0, drawWidth, width2), r0 / 256, g0 / 256, b0 / 256, 1)
                            End If
                        Else
                            ' Any other tint mode draws the picture without colouring.
                            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.Data.EventPicNr(testInt2), 0), New Rectangle(offsetX + testInt12, offsetY, drawWidth, width2), New Rectangle(0, 0, drawWidth, width2))
                        End If
                    End If
                End If
            Next n
            ' The Graphics object is disposed before the bitmap is returned, so the returned image
            ' is ready to use without further drawing state.
            g.Dispose()
            g = Nothing
            Return newBitmap
        End If
        ' Nothing is returned when no row met its conditions with a positive cell size, so callers
        ' must handle a missing graphic.
        Return Nothing
    End Function
End Class
