' Event-script helpers that each take four parameters and return a number or string computed from
' game state, plus the routine that runs one exec command line. Many ignore some of their
' parameters, and unused ones keep names such as dat3 or y2. They fall into a few groups:
' arithmetic helpers; text helpers that split, count or rebuild '@'-separated lists, where the
' Exec routines write back into game.Data.RealTempString; area-slot queries that scan every hex of
' map 0; action-card lookups; and a unit-visibility test. ExecuteExec resolves up to four variable
' values for a command line, passes them with the line's DataString to DoExec, and can record
' timing in profileExec.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns 1 when the pre-select popup was skipped and 0 otherwise, so scripts can test it as a
    ''' number.
    ''' </summary>
    Function CheckPopupSkipped(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.EditObj.SkippedPreSelectPopup Then
            Return 1
        End If
        Return 0
    End Function

    Function CheckFow(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.FOWOn Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Looks up the origin stored in TempCameFrom(0) at hex (dat1, dat2) and returns its x. An
    ''' origin that is off the map gives -1, so callers can tell it from column 0.
    ''' </summary>
    Function CheckMoveOriginX(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim tcoor As Coordinate = game.EditObj.TempCameFrom(0).Value(dat1, dat2)
        If tcoor.onmap Then
            Return tcoor.x
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Y companion of CheckMoveOriginX, reading the same grid cell; an origin that is off the map
    ''' gives -1.
    ''' </summary>
    Function CheckMoveOriginY(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim tcoor As Coordinate = game.EditObj.TempCameFrom(0).Value(dat1, dat2)
        If tcoor.onmap Then
            Return tcoor.y
        End If
        Return -1
    End Function

    Function CheckActionCardPPCost(ByVal t1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' ActionCardCounter is the highest valid index, so 0..ActionCardCounter inclusive is
        ' accepted and anything else gives -1.
        If t1 < 0 Then Return -1
        If t1 > game.Data.ActionCardCounter Then Return -1
        Return game.Data.ActionCardObj(t1).PPCost
    End Function

    Function CheckActionCardTempVar(ByVal t1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If t1 < 0 Then Return -1
        If t1 > game.Data.ActionCardCounter Then Return -1
        ' dat2 = 0 selects TempVar0; any other value, negative ones included, selects TempVar1.
        If dat2 = 0 Then
            Return game.Data.ActionCardObj(t1).TempVar0
        End If
        Return game.Data.ActionCardObj(t1).TempVar1
    End Function

    Function CheckModulo(ByVal t1 As Integer, ByVal t2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' Adding t2 before Mod makes inputs from -t2 upward give a non-negative result. For
        ' example, t1 = -3 and t2 = 5 gives 2 Mod 5 = 2, and t1 = 7 gives 12 Mod 5 = 2. A divisor
        ' of zero or less returns 0 before any division.
        t1 += t2
        If t2 <= 0 Then Return 0
        Dim tempi As Integer = t1 Mod t2
        Return tempi
    End Function

    Function CheckSqrt(ByVal t1 As Integer, ByVal t2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' CInt rounds to the nearest integer, so sqrt(10) ≈ 3.16 gives 3 and sqrt(12.25) = 3.5
        ' gives 4 (ties go to the even value).
        t1 = CInt(Math.Sqrt(t1))
        Return t1
    End Function

    ''' <summary>
    ''' Multiplies the numeric string st1 by t2 / 10^t3, for t3 from 1 to 10. Any other t3 leaves t2
    ''' unscaled. For example, st1 = "250000", t2 = 3 and t3 = 2 give 250000 × 0.03 = 7500. The work
    ''' is done in Long and Single so the large value in st1 fits.
    ''' </summary>
    Function CheckMultiplyByVerySmallNumber(ByVal st1 As String, ByVal t2 As Integer, ByVal t3 As Integer, ByVal y2 As Integer) As Integer
        ' st1 is converted to Long by implicit conversion, so it must hold a whole number.
        Dim tlong As Long = st1
        Dim temps As Single
        temps = t2
        If t3 > 0 Then
            If t3 = 1 Then temps = temps / 10
            If t3 = 2 Then temps = temps / 100
            If t3 = 3 Then temps = temps / 1000
            If t3 = 4 Then temps = temps / 10000
            If t3 = 5 Then temps = temps / 100000
            If t3 = 6 Then temps = temps / 1000000
            If t3 = 7 Then temps = temps / 10000000
            If t3 = 8 Then temps = temps / 100000000
            If t3 = 9 Then temps = temps / 1000000000
            If t3 = 10 Then temps = temps / 10000000000
        End If
        ' The Single product is rounded to Long and then narrowed to Integer, so the result must
        ' fit in Integer range.
        tlong = CLng(CSng(tlong * temps))
        Return CInt(tlong)
    End Function

    Function CheckSqrt2(ByVal t1 As Integer, ByVal t2 As Integer, ByVal t3 As Integer, ByVal y2 As Integer) As Integer
        Dim temps As Single = t1
        Dim i2 As Integer
        ' Takes t2 successive square roots and scales by t3. For example, t1 = 16, t2 = 2 and t3 =
        ' 100 give 16 → 4 → 2, then 200. When t2 < 1 the loop does not run and the result is t1 ×
        ' t3.
        For i2 = 1 To t2
            temps = Math.Sqrt(temps)
        Next
        t1 = CInt(CSng(temps * t3))
        Return t1
    End Function

    Function CheckSpecialCalculus(ByVal mode As Integer, ByVal t1 As Integer, ByVal t2 As Integer, ByVal t3 As Integer) As Integer
        If mode = 1 Then
            ' Mode 1 returns 100 × sqrt(1367 / t1) × sqrt(t2 / 100). For example, t1 = 1367 and t2
            ' = 100 give 100 × 1 × 1 = 100. Every other mode returns 0.
            Dim x1 As Double = 1367 / t1
            Dim x2 As Double = t2 / 100
            Dim tmul As Integer = CInt((Math.Sqrt(x1) * 100) * Math.Sqrt(x2))
            Return tmul
        End If
        Return 0
    End Function

    Function CheckSqrt3(ByVal t1 As Integer, ByVal t2 As Integer, ByVal t3 As Integer, ByVal t4 As Integer) As Integer
        ' Like CheckSqrt2, but it starts from the ratio t1 / t2 so fractions can be rooted. For
        ' example, t1 = 1, t2 = 4, t3 = 1 and t4 = 100 give 0.25 → 0.5 → 50.
        Dim temps As Single = CSng(t1 / t2)
        Dim i2 As Integer
        For i2 = 1 To t3
            temps = Math.Sqrt(temps)
        Next
        t1 = CInt(CSng(temps * t4))
        Return t1
    End Function

    Function CheckPowerLong(ByVal t1 As Integer, ByVal t2 As Integer, ByVal t3 As Integer, ByVal t4 As Integer) As String
        ' Squares t1 in Long and returns it as text, so results beyond Integer range survive. For
        ' example, 100000 gives "10000000000".
        Dim tlong As Long = CLng(t1) * CLng(t1)
        Return tlong.ToString
    End Function

    Function CheckDecimal(ByVal t1 As Integer, ByVal t2 As Integer, ByVal t3 As Integer, ByVal y2 As Integer) As String
        Dim temps As Single
        ' The quotient is held in Single and then rounded to t3 decimals. For example, 1 / 3 with
        ' t3 = 2 gives 0.33. ToString uses the current culture's decimal separator.
        temps = CSng(t1 / t2)
        Dim tdec As Double = Math.Round(CDbl(temps), t3)
        Dim tstr As String = tdec.ToString
        Return tstr
    End Function

    Function CheckRandomNumber(ByVal t1 As Integer, ByVal t2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' When the range is empty or a single value, t1 is returned without drawing.
        If t1 >= t2 Then Return t1
        ' The upper argument is t2 + 1 so that t2 itself is a possible result when Next excludes
        ' its upper bound.
        Return Int(DrawMod.RandyNumber.Next(t1, t2 + 1))
    End Function

    ''' <summary>
    ''' Returns the first action card whose TempVar0 and TempVar1 match t0 and t1. A value of -1
    ''' acts as a wildcard for each. A non-empty libname also requires the card to come from a
    ''' library of that name. No match gives -1.
    ''' </summary>
    Function CheckFirstActionCardWith(ByVal regnr As Integer, ByVal t0 As Integer, ByVal t1 As Integer, ByVal libname As String) As Integer
        Dim tacn As Integer
        Dim i2 As Integer
        ' regnr = -1 searches the global card list and returns the card's index there.
        If regnr = -1 Then
            For i2 = 0 To game.Data.ActionCardCounter
                If game.Data.ActionCardObj(i2).TempVar0 = t0 Or t0 = -1 Then
                    If game.Data.ActionCardObj(i2).TempVar1 = t1 Or t1 = -1 Then
                        If libname = "" Then
                            Return i2
                        Else
                            If game.Data.ActionCardObj(i2).LibId.libSlot <> -1 Then
                                If game.Data.LibraryObj(game.Data.ActionCardObj(i2).LibId.libSlot).name = libname Then
                                    Return i2
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Else
            ' Otherwise the regime's own ActionCard list is walked, but the global card number
            ' tacn is returned, not the position in that list.
            For i2 = 0 To game.Data.RegimeObj(regnr).ActionCardCounter
                tacn = game.Data.RegimeObj(regnr).ActionCard(i2)
                If game.Data.ActionCardObj(tacn).TempVar0 = t0 Or t0 = -1 Then
                    If game.Data.ActionCardObj(tacn).TempVar1 = t1 Or t1 = -1 Then
                        If libname = "" Then
                            Return tacn
                        Else
                            ' Cards with libSlot -1 have no library and can never match a
                            ' non-empty libname.
                            If game.Data.ActionCardObj(tacn).LibId.libSlot <> -1 Then
                                If game.Data.LibraryObj(game.Data.ActionCardObj(tacn).LibId.libSlot).name = libname Then
                                    Return tacn
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return -1
    End Function

    Function CheckAbs(ByVal t1 As Integer, ByVal t2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        t1 = Math.Abs(t1)
        Return t1
    End Function

    Function CheckSubString(ByVal s1 As String, ByVal pos As Integer, ByVal len As Integer, ByVal y2 As Integer) As String
        ' pos is 1-based; pos and len must lie inside s1, or Substring throws. For example,
        ' "abcdef", 2, 3 gives "bcd".
        Dim tstr As String = s1.Substring(pos - 1, len)
        Return tstr
    End Function

    Function CheckCapitalize(ByVal s1 As String, ByVal modey As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer) As String
        Dim spacePos As Integer
        Dim tstr As String
        ' The empty-string guard covers only modes 0 and 1, which index the first character;
        ' ToUpper and ToLower accept an empty string.
        If s1 = "" And (modey = 0 Or modey = 1) Then Return ""
        ' Mode 0 uppercases only the first character. Mode 1 also uppercases each letter after a
        ' space, so "big red dog" becomes "Big Red Dog". Mode 2 uppercases everything and mode 3
        ' lowercases everything.
        If modey = 0 Then
            tstr = s1.Substring(0, 1)
            tstr = tstr.ToUpper
            tstr += s1.Substring(1)
        ElseIf modey = 1 Then
            tstr = s1.Substring(0, 1)
            tstr = tstr.ToUpper
            tstr += s1.Substring(1)
            spacePos = 1
            Dim nextLetter As String
            ' InStr is 1-based, so the space position spacePos is also the 0-based index of the letter
            ' after it; CheckAppendString in mode 1 overwrites that letter. Searching from spacePos + 1
            ' skips the space just found, and the loop ends when InStr returns 0.
            Do While spacePos < tstr.Length And spacePos > 0
                spacePos = InStr(spacePos + 1, tstr, " ")
                ' The spacePos < tstr.Length test skips a trailing space that has no letter after
                ' it.
                If spacePos > 0 And spacePos < tstr.Length Then
                    nextLetter = tstr.Substring(spacePos, 1)
                    nextLetter = nextLetter.ToUpper()
                    tstr = CheckAppendString(tstr, spacePos + 1, nextLetter, 1)
                End If
            Loop
        ElseIf modey = 2 Then
            tstr = s1.ToUpper
        ElseIf modey = 3 Then
            tstr = s1.ToLower
        End If
        Return tstr
    End Function

    ''' <summary>
    ''' Returns the 1-based party-th '@'-separated part, so "a@b@c" with party 2 gives "b". An empty
    ''' input, or a party outside 1..count, gives "".
    ''' </summary>
    Function CheckStringPart(ByVal tempstr As String, ByVal party As Integer, ByVal dat3 As Integer, ByVal modey As Integer) As String
        Dim partTexts As String()

        Dim fullText As String = tempstr
        If fullText = "" Then Return ""
        partTexts = fullText.Split("@"c)
        If partTexts.GetUpperBound(0) < 0 Then Return ""
        If party - 1 > partTexts.GetUpperBound(0) Then Return ""
        If party < 1 Then Return ""
        Return partTexts(party - 1)
    End Function

    ''' <summary>
    ''' Splits a short expression at one operator and returns the left side (party 1), the operator
    ''' (party 2) or the right side (any other party). For example, "hp&gt;5" gives "hp", "&gt;" and
    ''' "5".
    ''' </summary>
    Function CheckLogicPart(ByVal tempstr As String, ByVal party As Integer, ByVal dat3 As Integer, ByVal modey As Integer) As String
        Dim partTexts() As String
        Dim fullText As String = tempstr
        If fullText = "" Then Return ""
        Dim tcomp As String = "="
        ' Later tests override earlier ones, so the priority is + over - over / over * over > over
        ' < over =. For example, "a-b<c" splits on "-" into "a" and "b<c". IndexOf > 0 ignores an
        ' operator in the first position, such as a leading minus.
        If fullText.IndexOf("<") > 0 Then
            tcomp = "<"
        End If
        If fullText.IndexOf(">") > 0 Then
            tcomp = ">"
        End If
        If fullText.IndexOf("*") > 0 Then
            tcomp = "*"
        End If
        If fullText.IndexOf("/") > 0 Then
            tcomp = "/"
        End If
        If fullText.IndexOf("-") > 0 Then
            tcomp = "-"
        End If
        If fullText.IndexOf("+") > 0 Then
            tcomp = "+"
        End If
        partTexts = fullText.Split(CChar(tcomp))
        If partTexts.GetUpperBound(0) < 0 Then Return ""
        ' At least two pieces are needed. Only the first piece after the split counts as the right
        ' side, so "a+b+c" gives "b".
        If 1 > partTexts.GetUpperBound(0) Then Return ""
        If party = 1 Then Return partTexts(0)
        If party = 2 Then Return tcomp
        Return partTexts(1)
    End Function

    Function CheckStringPartCounter(ByVal tempstr As String, ByVal party As Integer, ByVal dat3 As Integer, ByVal modey As Integer) As Integer
        Dim partTexts() As String
        Dim fullText As String = tempstr
        If fullText = "" Then Return 0
        partTexts = fullText.Split("@"c)
        ' Part count is the number of '@' plus one, so empty parts count: "a@@b" gives 3. Only an
        ' empty string gives 0.
        Return partTexts.GetUpperBound(0) + 1
    End Function

    Sub ExecSetStringPart(ByVal tempstr As Integer, ByVal party As Integer, ByVal dat3 As String, ByVal modey As Integer, ByVal datastring As String)
        Dim partTexts() As String
        Dim i2 As Integer
        Dim fullText As String = game.Data.RealTempString(tempstr)
        ' An empty string with party 1 or less simply becomes dat3, so no '@' is added.
        If fullText = "" And party <= 1 Then
            game.Data.RealTempString(tempstr) = dat3
            Exit Sub
        End If
        partTexts = fullText.Split("@"c)
        If partTexts.GetUpperBound(0) < party - 1 Then
            ' ReDim Preserve leaves the new middle slots as Nothing; the rebuild loop turns them
            ' into empty parts so the separators line up.
            ReDim Preserve partTexts(party - 1)
            partTexts(party - 1) = dat3
        Else
            partTexts(party - 1) = dat3
        End If
        ' The parts are re-joined with '@' between them and none after the last, matching the
        ' format Split reads.
        fullText = ""
        For i2 = 0 To partTexts.GetUpperBound(0)
            If IsNothing(partTexts(i2)) Then
                partTexts(i2) = ""
            End If
            fullText += partTexts(i2)
            If i2 < partTexts.GetUpperBound(0) Then
                fullText += "@"
            End If
        Next
        game.Data.RealTempString(tempstr) = fullText
    End Sub

    Sub ExecStringPartAdd(ByVal tempstr As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal modey As Integer, ByVal datastring As String)
        Dim fullText As String = game.Data.RealTempString(tempstr)
        ' Appends dat2 as a new last part; an empty string takes dat2 alone so no leading '@'
        ' appears.
        If fullText = "" Then
            game.Data.RealTempString(tempstr) = dat2
        Else
            game.Data.RealTempString(tempstr) += "@" + dat2
        End If
    End Sub

    ''' <summary>
    ''' pos is 1-based. Mode 1 overwrites and mode 0 inserts. For example, s1 = "abcdef", pos 3 and
    ''' s2 = "XY" give "abXYef" in mode 1 and "abXYcdef" in mode 0.
    ''' </summary>
    Function CheckAppendString(ByVal s1 As String, ByVal pos As Integer, ByVal s2 As String, ByVal modey As Integer) As String
        Dim tstr As String
        If modey = 1 Then
            If pos > 1 Then
                tstr = s1.Substring(0, pos - 1)
            Else
                tstr = ""
            End If
            tstr += s2
            Dim builtLength, sourceLength As Integer
            ' Only the part of s1 beyond the built length is kept, so s2 replaces as many
            ' characters as it is long. If s2 runs past the end of s1, the result grows.
            builtLength = tstr.Length
            sourceLength = s1.Length
            If sourceLength > builtLength Then
                tstr += s1.Substring(builtLength, sourceLength - builtLength)
            End If
        ElseIf modey = 0 Then
            If pos > 1 Then
                tstr = s1.Substring(0, pos - 1)
            Else
                tstr = ""
            End If
            tstr += s2
            If pos > 1 Then
                tstr += s1.Substring(pos - 1)
            Else
                tstr += s1
            End If
        End If
        Return tstr
    End Function

    ''' <summary>
    ''' Returns the rounded percentage of hexes, among those whose AreaCode(slotnr) lies in
    ''' startval..endval, that belong to owner. For example, 3 of 8 gives 37.5, which CInt rounds to
    ''' 38. No matching hex gives 0.
    ''' </summary>
    Function CheckSlotOwnerPercentage(ByVal slotnr As Integer, ByVal startval As Integer, ByVal endval As Integer, ByVal owner As Integer) As Integer
        ' owner is passed through GetRegime before the per-hex Regime comparison.
        owner = game.HandyFunctionsObj.GetRegime(owner)
        Dim ownedCount, counterall As Integer
        Dim hexCol, hexRow As Integer
        ' MapWidth and MapHeight are used as inclusive upper indices, so the loops cover every hex
        ' of map 0.
        For hexCol = 0 To game.Data.MapObj(0).MapWidth
            For hexRow = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(hexCol, hexRow).AreaCode(slotnr) >= startval Then
                    If game.Data.MapObj(0).HexObj(hexCol, hexRow).AreaCode(slotnr) <= endval Then
                        counterall += 1
                        If game.Data.MapObj(0).HexObj(hexCol, hexRow).Regime = owner Then
                            ownedCount += 1
                        End If
                    End If
                End If
            Next
        Next
        If counterall > 0 Then
            Dim tpercent As Single = ownedCount / counterall
            Dim wholePercent As Integer = CInt(tpercent * 100)
            Return wholePercent
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Finds the first hex, scanning columns and then rows within each column, whose
    ''' AreaCode(slotnr) equals vally. It returns its x (mode 1), its y (mode 2) or its regime (mode
    ''' 3). vally below 1, no match or another mode gives -1.
    ''' </summary>
    Function CheckSlotFirstXY(ByVal slotnr As Integer, ByVal vally As Integer, ByVal mode As Integer, ByVal t4 As Integer) As Integer
        Dim hexCol, hexRow As Integer
        If vally < 1 Then Return -1
        For hexCol = 0 To game.Data.MapObj(0).MapWidth
            For hexRow = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(hexCol, hexRow).AreaCode(slotnr) = vally Then
                    If mode = 1 Then
                        Return hexCol
                    End If
                    If mode = 2 Then
                        Return hexRow
                    End If
                    If mode = 3 Then
                        Return game.Data.MapObj(0).HexObj(hexCol, hexRow).Regime
                    End If
                End If
            Next
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Picks an area code in startval..endval, in the current turn's regime's hexes, that no HQ of
    ''' that regime uses as its AIlist. Candidates are hexes whose TempValue(0) is at most
    ''' RuleVar(3) after MakeMovePrediction2 runs from (AreaX, AreaY). Returns -1 when none
    ''' qualifies.
    ''' </summary>
    Function CheckSlotNotInAIList(ByVal slotnr As Integer, ByVal startval As Integer, ByVal endval As Integer, ByVal maxDist As Integer) As Integer
        Dim i1, i2, histUnitNr, areaIndex, regnr As Integer
        Dim tx As Integer = game.EditObj.AreaX
        Dim ty As Integer = game.EditObj.AreaY
        Dim templist As New SimpleList
        regnr = game.HandyFunctionsObj.GetRegime(game.Data.Turn)
        game.HandyFunctionsObj.MakeMovePrediction2(regnr, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), tx, ty, game.EditObj.EventMap, True, True, True, True, True, True, False, False, False, False, True, 0, False, False, False, False, -1, -1, -1, -1, 0, maxDist, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
        Dim hasalist As Boolean
        For i1 = 0 To game.Data.MapObj(0).MapWidth
            For i2 = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(i1, i2).AreaCode(slotnr) >= startval Then
                    If game.Data.MapObj(0).HexObj(i1, i2).AreaCode(slotnr) <= endval Then
                        If game.Data.MapObj(0).HexObj(i1, i2).Regime = regnr Then
                            If game.EditObj.TempValue(0).Value(i1, i2) <= game.Data.RuleVar(3) Then
                                Dim hexAreaCode As Integer = game.Data.MapObj(0).HexObj(i1, i2).AreaCode(slotnr)
                                Dim tdist As Integer = game.HandyFunctionsObj.Distance(tx, ty, 0, i1, i2, 0, 9999)
                                ' Each area code gets one entry: Weight sums the hex distances and
                                ' Data1 counts the hexes, so the distances can be averaged below.
                                areaIndex = templist.FindNr(hexAreaCode, -1, -1, -1, -1, -1)
                                If areaIndex = -1 Then
                                    templist.Add(hexAreaCode, tdist, 1, 0, 0, 0, 0, True, False)
                                Else
                                    templist.Weight(areaIndex) += tdist
                                    templist.Data1(areaIndex) += 1
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
        If templist.Counter < 0 Then Return -1
        For i1 = 0 To templist.Counter
            ' Weight becomes the average distance. For example, hexes at 2, 4 and 9 give 15 / 3 =
            ' 5.
            templist.Weight(i1) = CInt(templist.Weight(i1) / templist.Data1(i1))
        Next
        templist.Sort()
        ' Entries are checked in the order Sort leaves them, and the first one that is close
        ' enough and unclaimed is returned.
        For i1 = 0 To templist.Counter
            If templist.Weight(i1) <= maxDist Then
                hasalist = True
                For i2 = 0 To game.Data.HistoricalUnitCounter
                    histUnitNr = game.HandyFunctionsObj.GetUnitByHistorical(i2)
                    If histUnitNr > -1 Then
                        ' Only non-predefined HQ units of this regime that have a historical entry
                        ' count as claiming an area.
                        If game.Data.UnitObj(histUnitNr).PreDef = -1 And game.Data.UnitObj(histUnitNr).Regime = regnr And game.Data.UnitObj(histUnitNr).IsHQ = True Then
                            If game.Data.HistoricalUnitObj(i2).AIlist = templist.Id(i1) Then
                                hasalist = False
                            End If
                        End If
                    End If
                Next
                If hasalist Then
                    Return templist.Id(i1)
                End If
            End If
        Next
        Return -1
    End Function

    Function CheckUnitVisibleToPlayer(ByVal unitNr As Integer, ByVal playerNr As Integer, ByVal prop As Integer, ByVal y2 As Integer) As Integer
        ' A unit with X = -1 takes its carrier's position through OnBoard; without one it stays
        ' off-map and gives 0.
        Dim tx As Integer = game.Data.UnitObj(unitNr).X
        Dim ty As Integer = game.Data.UnitObj(unitNr).Y
        If tx = -1 Then
            If game.Data.UnitObj(unitNr).OnBoard > -1 Then
                tx = game.Data.UnitObj(game.Data.UnitObj(unitNr).OnBoard).X
                ty = game.Data.UnitObj(game.Data.UnitObj(unitNr).OnBoard).Y
            End If
        End If
        If tx > -1 Then
            ' Own units, units before round 1, and units when fog of war is off always count as
            ' visible (1).
            If game.Data.UnitObj(unitNr).Regime = playerNr Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                Return 1
            End If
            If game.HandyFunctionsObj.CanWeSeeUnit(unitNr, playerNr, -1, -1) > 0 Then
                ' Otherwise a unit that CanWeSeeUnit reports gives the x of GetReconMinusHide
                ' instead of a flat 1.
                Return game.HandyFunctionsObj.GetReconMinusHide(unitNr, playerNr, False).x
            End If
        End If
        Return 0
    End Function

    Public Sub ExecuteExec(ByVal enr As Integer, ByVal linenr As Integer)
        Dim pklbc As Boolean = False
        Dim texec As Integer
        Dim texec2 As Long
        Dim tval1 As String = "0"
        Dim tval2 As String = "0"
        Dim tval3 As String = "0"
        Dim tval4 As String = "0"
        ' A missing DataString is treated as empty before it is passed to DoExec.
        Dim execDataString As String = game.Data.EventObj(enr).CommandList(linenr).DataString
        If IsNothing(execDataString) Then execDataString = ""
        With game.Data.EventObj(enr).CommandList(linenr)
            If game.Data.RuleVar(eInt.EnableProfiling) = 1 Then
                Dim time1 = System.DateTime.Now
                texec2 = time1.Ticks()
                ' pklbc records that timing started in this call, so the end block runs only with
                ' a valid start tick.
                pklbc = True
            End If
            ' Data(0, 1) holds the exec type; type 0 stops before any variable is read.
            If CInt(Val(.Data(0, 1))) = 0 Then
                Exit Sub
            End If
            ' ExecTypeVarCount gives how many of the four values the type uses. They come from
            ' columns 3, 6, 9 and 12 of row 0, and unused ones stay "0".
            If game.Data.ExecTypeVarCount(Val(.Data(0, 1))) > 0 Then
                tval1 = GetVarValue(enr, linenr, 0, 3)
            End If
            If game.Data.ExecTypeVarCount(Val(.Data(0, 1))) > 1 Then
                tval2 = GetVarValue(enr, linenr, 0, 6)
            End If
            If game.Data.ExecTypeVarCount(Val(.Data(0, 1))) > 2 Then
                tval3 = GetVarValue(enr, linenr, 0, 9)
            End If
            If game.Data.ExecTypeVarCount(Val(.Data(0, 1))) > 3 Then
                tval4 = GetVarValue(enr, linenr, 0, 12)
            End If
            AddLog("EXECFUNCTION: " & game.Data.ExecTypeNames(CInt(.Data(0, 1))) & " ( " & tval1 & "," & tval2 & "," & tval3 & "," & tval4 & ")")
            DoExec(enr, CInt(.Data(0, 1)), tval1, tval2, tval3, tval4, execDataString)
            Dim tx As Integer = game.EventRelatedObj.CheckStringlistID("SE_Data", 189, 0, 0)
            If game.Data.MapObj(0).HexObj(0, 0).Location2 > -1 Then
                texec = texec
            End If
            If game.Data.RuleVar(eInt.EnableProfiling) = 1 And pklbc Then
                pklbc = False
                texec = .Data(0, 1)
                ' The profile key combines type and event as type + 10000 × enr. For example, type
                ' 12 in event 3 gives 30012. Weight sums elapsed ticks and Data1 counts calls.
                texec += 10000 * enr
                Dim time2 = System.DateTime.Now
                texec2 = time2.Ticks - texec2
                Dim su As Integer = profileExec.FindNr(texec, -1, -1, -1, -1, -1)
                If su > -1 Then
                    profileExec.Weight(su) += CInt(texec2)
                    profileExec.Data1(su) += 1
                Else
                    profileExec.Add(texec, CInt(texec2), 1, 0, 0, 0, 0, True, False)
                End If
            End If
        End With
    End Sub
End Class
