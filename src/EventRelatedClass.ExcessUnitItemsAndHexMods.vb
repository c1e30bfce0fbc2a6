' Reconciles a unit's historical record with what the unit actually has, and computes percentage
' modifiers for gathering resources on a map hex. Helper_RemoveExcessUnitFeats lowers historical
' per-item counts to match the unit's summed SF quantities. LIS_ClearExcessUnitItems trims the
' unit's item list to what its SF types allow. Each GetHex…Mod function returns a
' ModifierPlusText: moddy is a percentage where 100 means no effect, and texty has one line per
' penalty. Each returns a plain 100 when Designer parses below 186. The hex functions multiply
' 0-to-1 factors from the shared curves GetHeavyMetalMod, GetAcidityMod and GetSalinityMod, and
' some also use GetHexRadMod.
Imports irrKlang
Imports SharpDX
Imports WindowsApplication1.HandyFunctionsClass

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Adds up the historical counts (historical variable id + 100) for every id in the SE_Data 402
    ''' list and compares the total with the sum of Qty over the unit's SFs. If history is larger,
    ''' it lowers one historical count per excess unit, picking ids by weight. Example: history
    ''' holds 3 of id 5 and 1 of id 7, so the total is 4. With SF quantities summing to 2, the
    ''' excess is 2, and two decrements are drawn from weights 3 and 1.
    ''' </summary>
    Sub Helper_RemoveExcessUnitFeats(ByVal unr As Integer)
        Dim excessCount, a, psId As Integer
        Dim psList As SimpleList
        Dim his As Integer = game.Data.UnitObj(unr).Historical
        ' The string list is looked up before the check for Historical = -1, so the lookup runs
        ' even for units with no historical record.
        Dim sl As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 402, 0, 0))
        'checks whether the historical ps quantity is higher than the ps quantity of the unit, then removes the excess at random
        If his = -1 Then Exit Sub

        Dim qty, unitQty As Integer
        Dim hisQty As Integer = 0
        psList = New SimpleList
        ' Column 0 of each row holds an id. Only ids with a positive historical count go into
        ' psList, weighted by that count, so the draw favours items held in larger numbers.
        For a = 0 To game.Data.StringListObj(sl).Length
            psId = Val(game.Data.StringListObj(sl).Data(a, 0))
            qty = game.Data.HistoricalUnitObj(his).GiveHisVarValue(psId + 100)
            hisQty += qty
            If qty > 0 Then psList.AddWeight(psId, qty, 0, 0, 0, 0, 0, True, False, False)
        Next

        unitQty = 0
        ' Counts Qty across all of the unit's SFs, whatever their type.
        For a = 0 To game.Data.UnitObj(unr).SFCount
            unitQty += game.Data.SFObj(game.Data.UnitObj(unr).SFList(a)).Qty
        Next

        ' A zero or negative difference means the unit has at least as much as history records, so
        ' nothing changes.
        excessCount = hisQty - unitQty
        If excessCount <= 0 Then Exit Sub

        For a = 1 To excessCount
            ' The seed comes from the current round times the unit number. The drawn value is then
            ' used as the historical id.
            psId = psList.GetRandomSlotbasedOnWeightWithSeed(game.Data.Round * unr)
            ' Lowering the drawn weight and purging weights at zero or below keeps psList in step
            ' with the historical counts being decremented.
            psList.Weight(psId) -= 1
            psList.removeWeight0orLower()
            qty = game.Data.HistoricalUnitObj(his).GiveHisVarValue(psId + 100)
            qty -= 1
            game.Data.HistoricalUnitObj(his).SetHisVarValue(100 + psId, qty)
            ' Stops once psList is empty, so any excess left over after the listed ids run out is
            ' not applied.
            If psList.Counter <= -1 Then Exit For
        Next
    End Sub


    ''' <summary>
    ''' Builds an allowance list from the unit's SFs, then subtracts from the unit's item list
    ''' whatever it holds beyond that allowance. Each SF type can name one item id and a per-SF
    ''' quantity for three slots: vars 45/52, 47/53 and 50/54. Example: an SF with Qty 4 whose type
    ''' has var45 = 12 and var52 = 1 allows 4 of item 12. A unit holding 6 of item 12 loses 2.
    ''' </summary>
    Public Sub LIS_ClearExcessUnitItems(unr As Integer)
        'does check whether the unitsf quantity is higher than the historical unit item quantity.  if it is, then the excess unit item is removed

        If game.Data.UnitObj(unr).Historical = -1 Then Exit Sub
        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).Type >= tHistUnitType.SHQ Then Exit Sub '8 climbingequip , 9 sleeping is acceptable item

        Dim a As Integer
        Dim Suq As New SimpleList 'acceptable stuff quantity
        For a = 0 To game.Data.UnitObj(unr).SFCount
            Dim hislis As Integer = game.Data.UnitObj(unr).SFList(a)
            Dim qua As Integer = game.Data.SFObj(hislis).Qty
            Dim suty As Integer = game.Data.SFObj(hislis).Type
            Dim accid As Integer
            Dim acqua As Integer

            'weapon
            accid = game.Data.SFTypeObj(suty).SFTypeVar(45)
            ' The per-SF quantity is scaled by the SF's Qty, so the allowance grows with the size
            ' of the stack.
            acqua = game.Data.SFTypeObj(suty).SFTypeVar(52)
            acqua *= qua
            If acqua > 0 Then Suq.AddWeight(accid, acqua, 0, 0, 0, 0, accid, True, False, False)

            'armor
            accid = game.Data.SFTypeObj(suty).SFTypeVar(47)
            acqua = game.Data.SFTypeObj(suty).SFTypeVar(53)
            acqua *= qua
            If acqua > 0 Then Suq.AddWeight(accid, acqua, 0, 0, 0, 0, accid, True, False, False)

            'clothing
            accid = game.Data.SFTypeObj(suty).SFTypeVar(50)
            acqua = game.Data.SFTypeObj(suty).SFTypeVar(54)
            acqua *= qua
            If acqua > 0 Then Suq.AddWeight(accid, acqua, 0, 0, 0, 0, accid, True, False, False)

        Next
        Suq.removeWeight0orLower()

        ' The excess is worked out on the result of Clone. Items missing from Suq keep their full
        ' weight there, so they are removed entirely. Items within their allowance drop to zero or
        ' below and are purged, so they stay untouched.
        Dim current As SimpleList = game.Data.UnitObj(unr).items.list.Clone
        current.RemoveWeight(Suq)
        current.removeWeight0orLower()

        ' The unit's real list is changed only when some item is held beyond its allowance.
        If current.Counter > -1 Then
            game.Data.UnitObj(unr).items.list.RemoveWeight(current)
            game.Data.UnitObj(unr).items.list.removeWeight0orLower()
        End If

    End Sub


    ''' <summary>
    ''' Reads the hex's "rad" library variable and sorts it into a level from 0 to 9. The thresholds
    ''' double from 50 up to 12800. Level 0, meaning a value of 50 or less, returns 100 with no
    ''' text.
    ''' </summary>
    Function GetHexRadMod(ax As Integer, ay As Integer) As ModifierPlusText
        Dim mtext As ModifierPlusText
        mtext.texty = ""

        If Val(game.Data.Designer) < 186 Then
            mtext.moddy = 100
            Return mtext
        End If

        Dim lvar As Integer
        Dim s1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim exp As Integer = Val(game.Data.StringListObj(s1).GetData(0, 68, 2))

        lvar = game.Data.MapObj(0).HexObj(ax, ay).GetHexLibVarValue(game.Data.FindLibVar("rad", "SE_Random"))

        ' Example: a rad value of 500 is above 400 but not above 800, so it becomes level 4.
        If lvar > 12800 Then
            lvar = 9
        ElseIf lvar > 6400 Then
            lvar = 8
        ElseIf lvar > 3200 Then
            lvar = 7
        ElseIf lvar > 1600 Then
            lvar = 6
        ElseIf lvar > 800 Then
            lvar = 5
        ElseIf lvar > 400 Then
            lvar = 4
        ElseIf lvar > 200 Then
            lvar = 3
        ElseIf lvar > 100 Then
            lvar = 2
        ElseIf lvar > 50 Then
            lvar = 1
        Else
            lvar = 0
        End If

        If lvar < 1 Then
            mtext.moddy = 100
            Return mtext
        End If

        ' Dividing twice by the square root equals dividing 100 by the level. Level 4 gives 25,
        ' level 1 gives 100 and level 9 gives about 11.
        Dim modi As Integer = 100 / (Math.Sqrt(lvar)) / (Math.Sqrt(lvar))

        mtext.moddy = modi

        Return mtext

    End Function

    ''' <summary>
    ''' Applies only the heavy-metal curve to the value in row 68, and softens it so the result
    ''' never falls below 34. Example: a reading of 600 gives a curve value of 0.5, so acidmod =
    ''' 0.34 + 0.33 = 0.67, shown as "-33%".
    ''' </summary>
    Function GetHexWaterMiningMod(ax As Integer, ay As Integer) As ModifierPlusText

        Dim modi As ModifierPlusText
        modi.texty = ""

        If Val(game.Data.Designer) < 186 Then
            modi.moddy = 100
            Return modi
        End If

        Dim acidmod As Single

        Dim s1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim exp As Integer = Val(game.Data.StringListObj(s1).GetData(0, 68, 2))

        acidmod = (0.34F + (GetHeavyMetalMod(exp) * 0.66F))
        If acidmod > 1 Then acidmod = 1

        modi.moddy = (acidmod * 100)
        If acidmod < 1 Then
            modi.texty = "Dissolved heavy metals Mod: " & CInt(acidmod * 100 - 100).ToString & "%"
        End If
        Return modi

    End Function

    ''' <summary>
    ''' Landscape type 44 is handled entirely by GetHexGlacierIceMod. Otherwise the result
    ''' multiplies three factors: snow depth, a softened acidity factor from row 69 that never goes
    ''' below 0.25, and the hex radiation factor.
    ''' </summary>
    Public Function GetHexSnowIceMod(ax As Integer, ay As Integer) As ModifierPlusText

        Dim modi As ModifierPlusText
        modi.texty = ""

        If Val(game.Data.Designer) < 186 Then
            modi.moddy = 100
            Return modi
        End If

        Dim el As Integer
        If game.Data.MapObj(0).HexObj(ax, ay).LandscapeType = 44 Then Return GetHexGlacierIceMod(ax, ay)

        Dim s1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim exp As Integer = Val(game.Data.StringListObj(s1).GetData(0, 69, 2))
        el = exp

        Dim lvar As Integer = game.Data.MapObj(0).HexObj(ax, ay).GetHexLibVarValue(game.Data.FindLibVar("snow", "SE_Data"))
        Dim depthmod As Single = 1
        ' Depth at or above 100 counts fully. Below that the factor is sqrt(depth)/10, so depth 25
        ' gives 0.5 and depth 0 gives 0, which zeroes the whole modifier.
        If lvar < 100 Then depthmod = Math.Sqrt(lvar) * 10 / 100

        Dim acidmod As Single = 1
        acidmod = 0.25F + (GetAcidityMod(el) * 0.75F)
        Dim radmod As Single = GetHexRadMod(ax, ay).moddy / 100
        ' Example: depth 25 (0.5), pH 40 (acidity 0.8, so 0.25 + 0.6 = 0.85) and radiation level 1
        ' (1.0) give 0.5 × 0.85 × 1 × 100 = 42.5.
        modi.moddy = (depthmod * acidmod * radmod * 100)

        If depthmod < 1 Then
            modi.texty = "Snow depth Modifier: " & CInt(depthmod * 100 - 100).ToString & "%"
        End If

        ' A line break is added only when text already exists, so the penalty lines appear in a
        ' fixed order with no leading blank line.
        If acidmod < 1 And modi.texty.Length > 1 Then modi.texty &= vbCrLf
        If acidmod < 1 Then
            modi.texty &= "PH Modifier: " & CInt(acidmod * 100 - 100).ToString & "%"
        End If

        If radmod < 1 And modi.texty.Length > 1 Then modi.texty &= vbCrLf
        If radmod < 1 Then
            modi.texty &= "Radiation Mod: " & CInt(radmod * 100 - 100).ToString & "%"
        End If

        Return modi

    End Function

    ''' <summary>
    ''' Multiplies the acidity factor from row 71 by the heavy-metal factor from row 67. Glacier ice
    ''' applies no depth or radiation factor.
    ''' </summary>
    Public Function GetHexGlacierIceMod(ax As Integer, ay As Integer) As ModifierPlusText

        Dim modi As ModifierPlusText
        modi.texty = ""

        If Val(game.Data.Designer) < 186 Then
            modi.moddy = 100
            Return modi
        End If

        Dim s1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim slr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        Dim exp As Integer = Val(game.Data.StringListObj(s1).GetData(0, 67, 2))
        Dim ph As Integer = Val(game.Data.StringListObj(s1).GetData(0, 71, 2))
        Dim heme As Integer = Val(game.Data.StringListObj(slr).GetData(0, 130, 2))

        Dim acidmod As Single = GetAcidityMod(ph)
        Dim hemem As Single = GetHeavyMetalMod(exp)

        modi.moddy = (acidmod * hemem * 100)

        If acidmod < 1 Then
            modi.texty = "PH Modifier: " & CInt(acidmod * 100 - 100).ToString & "%"
        End If

        If hemem < 1 And modi.texty.Length > 1 Then modi.texty &= vbCrLf
        If hemem < 1 Then
            modi.texty &= "Dissolved heavy metals Mod: " & CInt(hemem * 100 - 100).ToString & "%"
        End If

        Return modi

    End Function

    ''' <summary>
    ''' A sea hex is rated directly. A land hex is rated as the best of its up to six on-map sea
    ''' neighbours, each scored by calling this function again. That nested call rates the neighbour
    ''' directly because the neighbour is sea.
    ''' </summary>
    Public Function GetHexSeaWaterMod(ax As Integer, ay As Integer) As ModifierPlusText

        Dim modi As ModifierPlusText
        modi.texty = ""

        If Val(game.Data.Designer) < 186 Then
            modi.moddy = 100
            Return modi
        End If

        Dim salt As Integer = game.Data.FindLibVar("Salinity", "SE_Random")
        Dim s1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim slr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        Dim exp As Integer = Val(game.Data.StringListObj(s1).GetData(0, 67, 2))
        Dim ph As Integer = Val(game.Data.StringListObj(s1).GetData(0, 71, 2))
        Dim heme As Integer = Val(game.Data.StringListObj(slr).GetData(0, 130, 2))

        Dim salm, acidm, hemem, radm As Single

        Dim salty As Integer
        Dim besthexx As Integer = 0
        Dim besthexy As Integer = -1
        Dim besty As Integer

        If game.HandyFunctionsObj.IsHexSea(ax, ay, 0) = False Then
            Dim a As Integer
            Dim newhex As Coordinate

            ' besthexx holds the best neighbour score so far, and besthexy/besty hold that
            ' neighbour's coordinates. A score must beat 0 to be picked, so sea neighbours that
            ' all score 0 lead to "No Sea Hex available."
            For a = 1 To 6
                newhex = game.HandyFunctionsObj.HexNeighbour(ax, ay, 0, a)
                If newhex.onmap Then
                    If game.HandyFunctionsObj.IsHexSea(newhex.x, newhex.y, 0) Then
                        Dim tem As Integer = GetHexSeaWaterMod(newhex.x, newhex.y).moddy
                        If tem > besthexx Then
                            besthexx = tem
                            besthexy = newhex.x
                            besty = newhex.y
                        End If
                    End If
                End If
            Next
        Else
            besthexy = ax
            besty = ay
        End If

        If besthexy = -1 Then
            modi.moddy = 0
            modi.texty = "No Sea Hex available."
            Return modi
        End If

        ax = besthexy
        ay = besty


        salty = game.Data.MapObj(0).HexObj(ax, ay).GetHexLibVarValue(salt)

        salm = GetSalinityMod(salty)
        acidm = GetAcidityMod(ph)
        ' Heavy metals scale with the hex's salinity divided by the SE_Random row 130 value.
        ' Math.Max keeps the divisor at least 1. Example: a reading of 400, salinity 300 and a
        ' divisor of 200 give 600 ppb, so the factor is 0.5.
        hemem = GetHeavyMetalMod((exp * salty) / Math.Max(1, heme))
        radm = GetHexRadMod(ax, ay).moddy / 100

        modi.moddy = (salm * acidm * hemem * radm * 100)

        If salm < 1 Then
            modi.texty = "Salinity Modifier: " & CInt(salm * 100 - 100).ToString & "%"
        End If

        If acidm < 1 And modi.texty.Length > 1 Then modi.texty &= vbCrLf
        If acidm < 1 Then
            modi.texty &= "PH Modifier: " & CInt(acidm * 100 - 100).ToString & "%"
        End If

        If hemem < 1 And modi.texty.Length > 1 Then modi.texty &= vbCrLf
        If hemem < 1 Then
            modi.texty &= "Dissolved heavy metals Mod: " & CInt(hemem * 100 - 100).ToString & "%"
        End If

        If radm < 1 And modi.texty.Length > 1 Then modi.texty &= vbCrLf
        If radm < 1 Then
            modi.texty &= "Radiation Mod: " & CInt(radm * 100 - 100).ToString & "%"
        End If

        Return modi

    End Function

    ''' <summary>
    ''' Rates river water over the hex's six sides. Each side with a river is judged as a pair: this
    ''' hex and the neighbour across that side. The pair's salinity factor is the better of the two
    ''' hexes' factors, and its raw salinity is the higher of the two. Across all river sides, the
    ''' best factor sets salm and the lowest of the raw values sets sslt. A hex with no river sides
    ''' keeps salm 0, so it returns 0.
    ''' </summary>
    Function GetHexRiverWaterMod(ax As Integer, ay As Integer) As ModifierPlusText

        Dim modi As ModifierPlusText
        modi.texty = ""

        If Val(game.Data.Designer) < 186 Then
            modi.moddy = 100
            Return modi
        End If

        Dim salt As Integer = game.Data.FindLibVar("Salinity", "SE_Random")
        Dim s1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim slr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        Dim exp As Integer = Val(game.Data.StringListObj(s1).GetData(0, 67, 2))
        Dim el As Integer = Val(game.Data.StringListObj(s1).GetData(0, 70, 2))

        Dim heme As Integer = Val(game.Data.StringListObj(slr).GetData(0, 130, 2))

        Dim salm, acidm, hemem, radm As Single

        Dim sslt, a As Integer

        salm = 0
        sslt = 999999
        Dim newhex As Coordinate

        For a = 1 To 6

            ' RiverType is indexed 0 to 5, while HexNeighbour takes directions 1 to 6, hence a -
            ' 1.
            If game.Data.MapObj(0).HexObj(ax, ay).RiverType(a - 1) > -1 Then
                newhex = game.HandyFunctionsObj.HexNeighbour(ax, ay, 0, a)
                Dim limy As Single = GetSalinityMod(game.Data.MapObj(0).HexObj(ax, ay).GetHexLibVarValue(salt))
                Dim tooy As Integer = game.Data.MapObj(0).HexObj(ax, ay).GetHexLibVarValue(salt)
                If newhex.onmap Then
                    ' A neighbour that is off the map does not take part; only this hex's own
                    ' salinity is used for that side.
                    limy = Math.Max(limy, GetSalinityMod(game.Data.MapObj(0).HexObj(newhex.x, newhex.y).GetHexLibVarValue(salt)))
                    tooy = Math.Max(tooy, game.Data.MapObj(0).HexObj(newhex.x, newhex.y).GetHexLibVarValue(salt))
                End If
                If limy > salm Then
                    salm = limy
                End If
                If sslt > tooy Then sslt = tooy

            End If
        Next

        ' A value still at 999999 means no river side was found. Resetting it to 0 keeps the
        ' heavy-metal input at 0 instead of the sentinel.
        If sslt >= 999999 Then sslt = 0

        acidm = GetAcidityMod(el)
        ' Same salinity-scaled heavy-metal formula as sea water, using sslt. The acidity input is
        ' row 70.
        hemem = GetHeavyMetalMod((exp * sslt) / Math.Max(1, heme))
        radm = GetHexRadMod(ax, ay).moddy / 100

        modi.moddy = (salm * acidm * hemem * radm * 100)

        If salm < 1 Then
            modi.texty = "Salinity Modifier: " & CInt(salm * 100 - 100).ToString & "%"
        End If

        If acidm < 1 And modi.texty.Length > 1 Then modi.texty &= vbCrLf
        If acidm < 1 Then
            modi.texty &= "PH Modifier: " & CInt(acidm * 100 - 100).ToString & "%"
        End If

        If hemem < 1 And modi.texty.Length > 1 Then modi.texty &= vbCrLf
        If hemem < 1 Then
            modi.texty &= "Dissolved heavy metals Mod: " & CInt(hemem * 100 - 100).ToString & "%"
        End If

        If radm < 1 And modi.texty.Length > 1 Then modi.texty &= vbCrLf
        If radm < 1 Then
            modi.texty &= "Radiation Mod: " & CInt(radm * 100 - 100).ToString & "%"
        End If

        Return modi


    End Function


    ''' <summary>
    ''' Uses the acidity curve on row 69 and the hex radiation factor. Passing a negative coordinate
    ''' skips radiation, which gives a value independent of location.
    ''' </summary>
    Function GetHexRainWaterMod(ax As Integer, ay As Integer) As ModifierPlusText

        Dim modi As ModifierPlusText
        modi.texty = ""

        If Val(game.Data.Designer) < 186 Then
            modi.moddy = 100
            Return modi
        End If

        Dim s1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim ph As Integer
        Dim el As Integer = Val(game.Data.StringListObj(s1).GetData(0, 69, 2))
        ph = el

        Dim acidm, radm As Single
        acidm = GetAcidityMod(ph)
        radm = 1
        If ax > -1 And ay > -1 Then radm = GetHexRadMod(ax, ay).moddy / 100

        modi.moddy = (acidm * radm * 100)

        If acidm < 1 Then
            modi.texty = "PH Modifier: " & CInt(acidm * 100 - 100).ToString & "%"
        End If

        If radm < 1 And modi.texty.Length > 1 Then modi.texty &= vbCrLf
        If radm < 1 Then
            modi.texty &= "Radiation Mod: " & CInt(radm * 100 - 100).ToString & "%"
        End If

        Return modi
    End Function

    ''' <summary>
    ''' Returns only the heavy-metal factor for row 68, with empty text.
    ''' </summary>
    Function GetHexSoilMetalMod(ax As Integer, ay As Integer) As ModifierPlusText

        Dim modi As ModifierPlusText
        modi.texty = ""

        If Val(game.Data.Designer) < 186 Then
            modi.moddy = 100
            Return modi
        End If

        Dim s1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim exp As Integer = Val(game.Data.StringListObj(s1).GetData(0, 68, 2))
        Dim hemem As Single

        hemem = GetHeavyMetalMod(exp)
        modi.moddy = (hemem * 100)

        Return modi

    End Function

    ''' <summary>
    ''' Piecewise-linear curve that loses 0.25 per band. The bands end at 200, 600, 2000 and 5000,
    ''' and the result is 1 below 50 and 0 above 5000. Examples: 125 gives 0.875, 400 gives 0.625,
    ''' 1300 gives 0.375 and 3500 gives 0.125.
    ''' </summary>
    Function GetHeavyMetalMod(ppb As Integer) As Single

        If ppb < 50 Then
            Return 1
        ElseIf ppb <= 200 Then
            'From 1 to 0.75
            Return 1 - ((ppb - 50) / 150) * 0.25
        ElseIf ppb <= 600 Then
            'From 0.75 to 0.5
            Return 0.75 - ((ppb - 200) / 400) * 0.25
        ElseIf ppb <= 2000 Then
            'From 0.5 to 0.25
            Return 0.5 - ((ppb - 600) / 1400) * 0.25
        ElseIf ppb <= 5000 Then
            'From 0.25 to 0
            Return 0.25 - ((ppb - 2000) / 3000) * 0.25
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Values are capped at 140. From 50 to 85 the factor is 1. Below 50 it is ph/50, so 30 gives
    ''' 0.6. Above 85 it is (140 - ph)/55, so 113 gives about 0.49 and 140 gives 0.
    ''' </summary>
    Function GetAcidityMod(ph As Integer) As Single
        If ph >= 140 Then ph = 140
        Dim v As Single
        If ph > 85 Then
            v = (Math.Min(55, 140 - ph) / 55)
        ElseIf ph >= 50 Then
            v = 1
        Else
            v = (ph / 50)
        End If
        Return v
    End Function

    ''' <summary>
    ''' The factor falls linearly through bands ending at 50, 100 and 400, holds at 0.25 from 400 to
    ''' 799, then declines from 800 on. Examples: 30 gives 0.875, 75 gives 0.625, 250 gives 0.375
    ''' and 1400 gives 0.125.
    ''' </summary>
    Function GetSalinityMod(mg10 As Integer) As Single
        Dim v As Single
        If mg10 < 10 Then
            v = 1
        ElseIf mg10 < 50 Then
            'From 1 to 0.75
            v = 1 - CSng(((mg10 - 10) / 40) * 0.25)
        ElseIf mg10 < 100 Then
            'From 0.75 to 0.5
            v = 0.75F - CSng(((mg10 - 50) / 50) * 0.25)
        ElseIf mg10 < 400 Then
            'From 0.5 to 0.25
            v = 0.5F - CSng(((mg10 - 100) / 300) * 0.25)
        ElseIf mg10 < 800 Then
            'Stays at 0.25
            v = 0.25F
        Else
            'From 0.25 to 0
            v = 0.25F - CSng(((mg10 - 800) / 1200) * 0.25)
        End If
        ' From 2000 upward the last band goes negative, so the factor is held at 0.
        If v < 0 Then
            v = 0
        End If
        Return v
    End Function

    Function GetOceanHeavyMetalMod(ppb As Integer, salinityHex As Integer, avgSalinity As Integer) As Single
        Return 1
    End Function

End Class
