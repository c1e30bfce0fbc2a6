' Reshapes the heights held in AreaCode(1) of every hex on map 0, in place, in three passes that
' must run in order. First it rescales all positive heights toward a configured peak. Then it
' raises ridge seeds along borders between regions marked by the TectonicPlates hex variable,
' spreads them with two AIMatrix grids, and pulls the heights under those ridges toward zero.
' Last, it lowers each landmass by a random percentage. Each pass reads the heights the one before
' it wrote. Two small helpers follow: one answers whether a living alien holds a given property,
' the other maps a code to a multiplier.
Partial Public Class EventRelatedClass


    Public Sub ExecMakeMountainBasedOnCorrectHeight(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' dat1 is a string list ID, and the lookups below read settings from that list by key; the
        ' method does nothing if the list is not found.
        Dim GlobalE As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If GlobalE < 0 Then Exit Sub

        Dim Mapwidth As Integer = game.Data.MapObj(0).MapWidth
        Dim Mapheight As Integer = game.Data.MapObj(0).MapHeight

        ' The map and its hex neighbour tables are set on the shared AI object before the AIMatrix
        ' grids below are built from it.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        ' Key "38" holds the target peak height that the tallest hex is scaled to.
        Dim highestalt As Integer = Val(CheckStringlistQuick(dat1, "38", 2, 0))
        '1. build a heightmap, look for the highest mountain
        'and reduce all values according on their height, so the highest point is equal to the highest mountain code

        Dim stop1, tx, ty, i2, tim22, tim23, tim24 As Integer
        Dim stop2, tmpcode, tmpregime, stop23, tempocountdown, SE_Counter As Integer
        Dim moder As Single
        Dim COO As Coordinate


        'from the original area code turn it into a percentage. These percentages will then be multiplied with the set height
        tx = 0
        stop1 = 9999
        ' tim22 starts at 0, so it ends as the largest AreaCode(1) on the map, or 0 if no height
        ' is positive.
        For tx = 0 To Mapwidth
            For ty = 0 To Mapheight
                If game.Data.MapObj(0).HexObj(tx, ty).AreaCode(1) > tim22 Then tim22 = game.Data.MapObj(0).HexObj(tx, ty).AreaCode(1)
                If game.Data.MapObj(0).HexObj(tx, ty).AreaCode(1) < stop1 Then stop1 = game.Data.MapObj(0).HexObj(tx, ty).AreaCode(1)
            Next
        Next

        moder = highestalt / tim22

        For tx = 0 To Mapwidth
            For ty = 0 To Mapheight
                tim23 = game.Data.MapObj(0).HexObj(tx, ty).AreaCode(1)
                If tim23 > 0 Then
                    ' The scale factor is blended by the hex's share of the old maximum, so low
                    ' ground barely changes and the top reaches the target. With highestalt 2000
                    ' and a maximum of 1000, a hex at 1000 becomes 1000 + 1000*1000/1000 = 2000,
                    ' and a hex at 500 becomes 500 + 500*500/1000 = 750.
                    tim24 = tim23 * moder
                    tim24 = tim23 + CInt(((tim24 - tim23) * game.Data.MapObj(0).HexObj(tx, ty).AreaCode(1)) / tim22)
                    game.Data.MapObj(0).HexObj(tx, ty).AreaCode(1) = tim24
                End If
            Next
        Next


        'now we look if there is an existing mountain
        Dim mountainmatrix As AIMatrix = New AIMatrix(game.DC2AIObj)

        ' Each row of this list gives a region value in column 0, a size in column 1 and a
        ' direction code from 1 to 6 in column 2.
        Dim stringnexcount As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 85, 0, 0))
        Dim nexvar As Integer = game.Data.FindLibVar("TectonicPlates", "SE_Random")


        Dim rot As Integer = Val(CheckStringlistQuick(dat1, "19", 2, 0))
        Dim continental As Integer = Val(CheckStringlistQuick(dat1, "18", 2, 0))

        Dim areafound As Integer = Val(CheckStringlistQuick(dat1, "41", 2, 0))

        Dim fillmatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
        'we have to look for the border between the regimes.
        For j = 0 To game.Data.StringListObj(stringnexcount).Length
            tim22 = Val(game.Data.StringListObj(stringnexcount).Data(j, 0))
            tim23 = Val(game.Data.StringListObj(stringnexcount).Data(j, 1))
            tmpcode = Val(game.Data.StringListObj(stringnexcount).Data(j, 2))

            ' This turns the direction by three steps, wrapping within 1 to 6, and stop1 is the
            ' next direction after that. For example, code 5 becomes 2, and stop1 becomes 3.
            tmpcode += 3 : If tmpcode > 6 Then tmpcode -= 6
            stop1 = tmpcode + 1 : If stop1 > 6 Then stop1 -= 6

            tim24 = Val(game.Data.StringListObj(stringnexcount).Data(j, 3))

            'found the regime
            If tim23 > 10 And tmpcode >= 1 And tmpcode <= 6 Then
                Dim mylist As SimpleList = New SimpleList

                'list all hexes with this regime number on the border with the rest
                For tx = 0 To Mapwidth
                    For ty = 0 To Mapheight
                        highestalt = game.Data.MapObj(0).HexObj(tx, ty).GetHexLibVarValue(nexvar)

                        ' A hex of this region is a border candidate when its neighbour in the
                        ' turned direction is off the map. It also counts when that neighbour
                        ' belongs to another region and the neighbour in the next direction is off
                        ' the map or in another region too. Candidates are stored with equal
                        ' weight 100.
                        If highestalt = tim22 Then
                            COO = game.HandyFunctionsObj.HexNeighbour(tx, ty, 0, tmpcode)
                            stop2 = 0
                            If COO.onmap = True Then
                                tmpregime = game.Data.MapObj(0).HexObj(COO.x, COO.y).GetHexLibVarValue(nexvar)
                                If highestalt <> tmpregime Then
                                    stop2 = 1
                                End If
                            Else
                                mylist.Add(tx * 1000 + ty, 100, tx, ty, 0, 0, 0, True, False)
                            End If


                            If stop2 = 1 Then
                                COO = game.HandyFunctionsObj.HexNeighbour(tx, ty, 0, stop1)
                                If COO.onmap = True Then
                                    tmpregime = game.Data.MapObj(0).HexObj(COO.x, COO.y).GetHexLibVarValue(nexvar)
                                    If highestalt <> tmpregime Then
                                        mylist.Add(tx * 1000 + ty, 100, tx, ty, 0, 0, 0, True, False)
                                    End If
                                Else
                                    mylist.Add(tx * 1000 + ty, 100, tx, ty, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    Next
                Next

                If mylist.Counter > -1 Then
                    ' This picks one border hex at random as the ridge centre and gives it a
                    ' strength from 40 to 89. mountainmatrix keeps the largest strength per hex
                    ' across rows, while fillmatrix keeps the last one written.
                    highestalt = mylist.GetRandomSlotbasedOnWeightWithSeed(CInt(game.Data.GameID * Rnd()))
                    stop23 = DrawMod.RandyNumber.Next(40, 90)

                    mountainmatrix.Value(mylist.Data1(highestalt), mylist.Data2(highestalt)) = _
                        Math.Max(mountainmatrix.Value(mylist.Data1(highestalt), mylist.Data2(highestalt)), stop23)
                    fillmatrix.Value(mylist.Data1(highestalt), mylist.Data2(highestalt)) = stop23


                    ' The radius grows with the square root of the region size and is cut to 10–59
                    ' percent. For a size of 400, sqrt(400/π²) ≈ 6.4 rounds to 6, giving 7, and at
                    ' 50 percent 3.5 rounds to 4. The radius is at least 1.
                    tempocountdown = Math.Max(1, CInt((1 + CInt(Math.Sqrt(tim23 / (Math.PI * Math.PI)))) * DrawMod.RandyNumber.Next(10, 60) / 100.0))
                    For i2 = 0 To mylist.Counter
                        If i2 <> highestalt Then
                            ' The distance search is capped at radius + 2, so only candidates
                            ' within the radius get the centre's strength.
                            SE_Counter = game.HandyFunctionsObj.Distance(mylist.Data1(highestalt), mylist.Data2(highestalt), 0, mylist.Data1(i2), mylist.Data2(i2), 0, tempocountdown + 2)
                            If SE_Counter <= tempocountdown Then
                                mountainmatrix.Value(mylist.Data1(i2), mylist.Data2(i2)) = _
                                    Math.Max(mountainmatrix.Value(mylist.Data1(i2), mylist.Data2(i2)), stop23)
                                fillmatrix.Value(mylist.Data1(i2), mylist.Data2(i2)) = stop23
                            End If
                        End If
                    Next
                End If
            End If
        Next

        'now we have the highest hexes along the borders of the regimes.
        'Spread these heights along their lines
        mountainmatrix = mountainmatrix.AverageValuesForAnyRegime(5, False, False)


        mountainmatrix.Percentify()
        mountainmatrix.MultiplyAllValues(3)
        fillmatrix.ExpandAllNonZeroValuesForAnyRegime(4)


        For tx = 0 To Mapwidth
            For ty = 0 To Mapheight
                ' Only hexes that will be changed below, those above 10, are clipped to 100.
                If mountainmatrix.Value(tx, ty) > 10 Then

                    If mountainmatrix.Value(tx, ty) > 100 Then mountainmatrix.Value(tx, ty) = 100
                End If
            Next
        Next

        For tx = 0 To Mapwidth
            For ty = 0 To Mapheight
                If mountainmatrix.Value(tx, ty) > 10 Then
                    ' The amount is the largest of 50, (100 − areafound) × 5 and the hex height,
                    ' scaled by both grids as percentages. For example, with areafound 60 that
                    ' gives max(50, 200, 300) = 300 for a height of 300; at 100 and 60 percent it
                    ' becomes 180, so the height drops to 120.
                    tim22 = Math.Abs(Math.Max(Math.Max(50, (100 - areafound) * 5), game.Data.MapObj(0).HexObj(tx, ty).AreaCode(1))) * (mountainmatrix.Value(tx, ty) / 100) * (fillmatrix.Value(tx, ty) / 100)


                    tim23 = game.Data.MapObj(0).HexObj(tx, ty).AreaCode(1)
                    ' Heights move toward zero but never cross ±10, and heights from −10 to 10
                    ' stay as they are.
                    If tim23 < -10 Then
                        tim23 += tim22
                        If tim23 > -10 Then tim23 = -10
                    ElseIf tim23 > 10 Then
                        tim23 -= tim22
                        If tim23 < 10 Then tim23 = 10
                    End If

                    game.Data.MapObj(0).HexObj(tx, ty).AreaCode(1) = tim23

                End If
            Next
        Next


        '3. take continents and define areas with no mountains in it
        Dim rollback As Integer = areafound

        areafound -= 20
        ' Only when the area setting minus 20 is still above 10 do landmasses get lowered; the
        ' random cut is then drawn below that reduced value.
        If areafound > 10 Then
            Dim autom As AIMatrix = game.DC2AIObj.SetLandIDMatrixAreaCode(1)
            highestalt = autom.ReturnHighestValueInMatrix
            ' ct marks which landmass IDs have been handled, so each landmass is lowered only
            ' once.
            Dim ct() As Boolean = New Boolean(highestalt + 100) {}

            For tx = 0 To Mapwidth
                For ty = 0 To Mapheight
                    If autom.Value(tx, ty) > 0 Then
                        If ct(autom.Value(tx, ty)) = False Then
                            ct(autom.Value(tx, ty)) = True


                            tim22 = DrawMod.RandyNumber.Next(0, areafound)
                            ' The cut is halved, or divided by 4, 6 or 10 after successive rolls
                            ' below 1800, 900 and 450. A larger rot*4 + continental makes those
                            ' rolls fail more often, so the cut stays larger.
                            If DrawMod.RandyNumber.Next(0, rot * 4 + continental) < 1800 Then
                                If DrawMod.RandyNumber.Next(0, rot * 4 + continental) < 900 Then
                                    If DrawMod.RandyNumber.Next(0, rot * 4 + continental) < 450 Then
                                        tim22 /= 10
                                    Else
                                        tim22 /= 6
                                    End If
                                Else
                                    tim22 /= 4
                                End If
                            Else
                                tim22 /= 2
                            End If

                            stop2 = 0
                            If DrawMod.RandyNumber.Next(0, rot * 4 + continental) < 1000 Then stop2 = 1

                            For tx2 = 0 To Mapwidth
                                For ty2 = 0 To Mapheight
                                    If autom.Value(tx, ty) = autom.Value(tx2, ty2) Then
                                        ' Hexes are skipped at random only when stop2 was rolled
                                        ' and the saved area setting is above 80; the higher it
                                        ' is, the more hexes are skipped.
                                        If rollback - 80 > DrawMod.RandyNumber.Next(0, 15) And stop2 = 1 Then Continue For

                                        If game.Data.MapObj(0).HexObj(tx2, ty2).AreaCode(1) > 0 Then
                                            tmpcode = game.Data.MapObj(0).HexObj(tx2, ty2).AreaCode(1)
                                            ' Positive heights lose tim22 percent; for example,
                                            ' 500 with a cut of 8 becomes 460.
                                            tmpcode -= CInt(tmpcode * tim22 / 100.0)
                                            game.Data.MapObj(0).HexObj(tx2, ty2).AreaCode(1) = tmpcode
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    End If
                Next
            Next

        End If

        areafound = rollback

    End Sub


    Function Helper_ExistLifeFormWithProperty(ByVal propertyId As Integer) As Boolean
        Dim typ, typcount, tes, i4 As Integer
        ' The first list links alien IDs in column 0 to property IDs in column 1; the second holds
        ' per-alien data, whose column 17 is read through GetData.
        Dim SLAlien As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 104, 0, 0))
        Dim SLAlienDet As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 119, 0, 0))
        'Array is base 0 
        For i4 = 0 To game.Data.StringListObj(SLAlienDet).Length
            typ = Val(game.Data.StringListObj(SLAlienDet).Data(i4, 0)) 'AlienID
            typcount = Val(game.Data.StringListObj(SLAlienDet).Data(i4, 1)) 'properties id

            ' This returns at the first matching alien whose column-17 value is below 1. An alien
            ' ID listed more than once is checked at each of its rows.
            If typcount = propertyId Then
                tes = Val(game.Data.StringListObj(SLAlien).GetData(0, typ, 17)) 'dead?
                If tes < 1 Then
                    'its alive
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    Function HeavyMetalMod(Nr As Integer) As Single
        ' Codes 1 to 4 give falling multipliers from 6 to 2, codes 9 and 10 give 0.5 and 0.25, and
        ' any other code gives 1.
        If Nr = 1 Then Return 6
        If Nr = 2 Then Return 4
        If Nr = 3 Then Return 3
        If Nr = 4 Then Return 2
        If Nr = 9 Then Return 0.5
        If Nr = 10 Then Return 0.25
        Return 1
    End Function

End Class
