' Event-script helpers that let scripted events read and change game state through game.Data: the
' Exec subs write sub-formation type stats, landscape combat modifiers and reinforcement types,
' and the Check functions return map, regime, unit, date and comparison results as Int32 values.
' Most members take four Int32 parameters (the Exec subs add a string) and ignore the ones they do
' not need. The map-scanning checks walk every hex of the map chosen by game.EditObj.EventMap, and
' the date checks all build the current date from StartData, Round and the
' AlternateRound/AlternateRound2 settings. CheckHQFor must run a move prediction first, because
' its scan reads the TempValue grid that the prediction fills.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' dat3 and dat4 are percentages. The / operator yields a Double, so 150 becomes 1.5 before it
    ''' is stored. A dat2 of -1 or lower applies the pair to every landscape type instead of one.
    ''' </summary>
    Public Sub ExecSFTypeLandscapeMod(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)

        ' dat1: sftypenr, dat2, lttypenr, dat3: combatmodatt, dat4: combatmoddef

        If dat2 > -1 Then
            game.Data.SFTypeObj(dat1).CombatModAtt(dat2) = dat3 / 100
            game.Data.SFTypeObj(dat1).CombatModDef(dat2) = dat4 / 100
        Else
            Dim x3 As Int32

            ' The bound is inclusive, so LandscapeTypeCounter is treated as the last valid index
            ' and every type from 0 up to it is overwritten.
            For x3 = 0 To game.Data.LandscapeTypeCounter
                game.Data.SFTypeObj(dat1).CombatModAtt(x3) = dat3 / 100
                game.Data.SFTypeObj(dat1).CombatModDef(x3) = dat4 / 100
            Next
        End If

    End Sub
    ''' <summary>
    ''' Reads back what ExecSFTypeLandscapeMod stores, scaled by 100 to undo its division: a stored
    ''' 1.5 returns 150. dat3 picks the attack (1) or defence (2) table. Any other dat3 returns 0,
    ''' which looks the same as a stored modifier of 0.
    ''' </summary>
    Public Function checkSFTypeLandscapeMod(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32) As Int32

        If dat3 = 1 Then
            Return game.Data.SFTypeObj(dat1).CombatModAtt(dat2) * 100
        ElseIf dat3 = 2 Then
            Return game.Data.SFTypeObj(dat1).CombatModDef(dat2) * 100
        End If

        Return 0

    End Function
    ''' <summary>
    ''' Returns the AttackArt entry at index tar for sub-formation type nr. The dat and y2
    ''' parameters are not read.
    ''' </summary>
    Public Function CheckSFTypeArtPower(ByVal nr As Int32, ByVal tar As Int32, ByVal dat As Int32, ByVal y2 As Int32) As Int32
        Return game.Data.SFTypeObj(nr).AttackArt(tar)
    End Function

    ''' <summary>
    ''' Maps a stat code to a field of sub-formation type dat1, using the same codes as
    ''' ExecSFTypeStat for 1 to 42. Boolean fields come back as 1 or 0. An unknown code returns 0,
    ''' which cannot be told apart from a stored 0. The codes that ExecSFTypeStat accepts for 50 to
    ''' 60 and 101 have no branch here.
    ''' </summary>
    Public Function CheckSFTypeStat(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat As Int32, ByVal y2 As Int32) As Int32

        ' dat1: sftypenr, dat2 = statcode

        If dat2 = 1 Then
            Return game.Data.SFTypeObj(dat1).Weight
        ElseIf dat2 = 2 Then
            Return game.Data.SFTypeObj(dat1).CarryCap
        ElseIf dat2 = 3 Then
            If game.Data.SFTypeObj(dat1).CanDoParadrop Then Return 1
            Return 0
        ElseIf dat2 = 4 Then
            Return game.Data.SFTypeObj(dat1).EP
        ElseIf dat2 = 5 Then
            Return game.Data.SFTypeObj(dat1).BlowBridgePts
        ElseIf dat2 = 6 Then
            Return game.Data.SFTypeObj(dat1).BasicSupplyNeed
        ElseIf dat2 = 7 Then
            Return game.Data.SFTypeObj(dat1).SupplyCarry
        ElseIf dat2 = 8 Then
            Return game.Data.SFTypeObj(dat1).ReconPts
        ElseIf dat2 = 9 Then
            Return game.Data.SFTypeObj(dat1).HidePts
        ElseIf dat2 = 10 Then
            Return game.Data.SFTypeObj(dat1).AntiSupply
        ElseIf dat2 = 11 Then
            Return game.Data.SFTypeObj(dat1).AntiSupplyRange
        ElseIf dat2 = 12 Then
            Return game.Data.SFTypeObj(dat1).AntiSupplySea
        ElseIf dat2 = 13 Then
            Return game.Data.SFTypeObj(dat1).Initiative
        ElseIf dat2 = 14 Then
            Return game.Data.SFTypeObj(dat1).InitiativeDef
        ElseIf dat2 = 15 Then
            Return game.Data.SFTypeObj(dat1).Attacks
        ElseIf dat2 = 16 Then
            Return game.Data.SFTypeObj(dat1).Frontage
        ElseIf dat2 = 17 Then
            If game.Data.SFTypeObj(dat1).BackBench Then Return 1
            Return 0
        ElseIf dat2 = 18 Then
            Return game.Data.SFTypeObj(dat1).ArtRange
        ElseIf dat2 = 19 Then
            Return game.Data.SFTypeObj(dat1).FavTargetTries
        ElseIf dat2 = 20 Then
            Return game.Data.SFTypeObj(dat1).AARange
        ElseIf dat2 = 21 Then
            Return game.Data.SFTypeObj(dat1).KillPercent
        ElseIf dat2 = 22 Then
            Return game.Data.SFTypeObj(dat1).RetreatPercent
        ElseIf dat2 = 23 Then
            Return game.Data.SFTypeObj(dat1).ArtSFType
        ElseIf dat2 = 24 Then
            Return game.Data.SFTypeObj(dat1).MaxAttacked
        ElseIf dat2 = 25 Then
            Return game.Data.SFTypeObj(dat1).MoveRedux
        ElseIf dat2 = 26 Then
            Return game.Data.SFTypeObj(dat1).DepletingHitpointRule
        ElseIf dat2 = 27 Then
            Return game.Data.SFTypeObj(dat1).MaxPreventPointsUsed
        ElseIf dat2 = 28 Then
            ' Code 28 reports the largest PreventChance across entries 0..PreventCounter. For
            ' example, entries 20, 35 and 10 give 35. The running maximum starts at 0, so only
            ' negative entries result in 0.
            Dim x4, PreventChance, PrevCounter As Int32

            PreventChance = 0
            PrevCounter = 0

            For x4 = 0 To game.Data.SFTypeObj(dat1).PreventCounter
                If game.Data.SFTypeObj(dat1).PreventChance(x4) > PreventChance Then
                    PreventChance = game.Data.SFTypeObj(dat1).PreventChance(x4)
                End If
            Next

            Return PreventChance
        ElseIf dat2 = 29 Then
            Return game.Data.SFTypeObj(dat1).StartCombatRound
        ElseIf dat2 = 30 Then
            Return game.Data.SFTypeObj(dat1).EndCombatRound
        ElseIf dat2 = 31 Then
            Return game.Data.SFTypeObj(dat1).MoveType
        ElseIf dat2 = 32 Then
            Return game.Data.SFTypeObj(dat1).UnitGroup
        ElseIf dat2 = 33 Then
            Return game.Data.SFTypeObj(dat1).Ratio
        ElseIf dat2 = 34 Then
            Return game.Data.SFTypeObj(dat1).AntiStrucPts
        ElseIf dat2 = 35 Then ' direct range
            Return game.Data.SFTypeObj(dat1).directRange
        ElseIf dat2 = 36 Then ' direct mod for first hex
            Return game.Data.SFTypeObj(dat1).directModFirstHex
        ElseIf dat2 = 37 Then ' direct mod per hex outside of first
            Return game.Data.SFTypeObj(dat1).directModPerHex
        ElseIf dat2 = 38 Then ' level height difference
            Return game.Data.SFTypeObj(dat1).heightLevelDiff
        ElseIf dat2 = 39 Then ' targetted by ranged chance
            Return game.Data.SFTypeObj(dat1).targettedByRangedChance
        ElseIf dat2 = 40 Then ' scrapable
            Return game.Data.SFTypeObj(dat1).scrapable
        ElseIf dat2 = 41 Then ' supply max intensity
            Return game.Data.SFTypeObj(dat1).SupplyMaxIn
        ElseIf dat2 = 42 Then ' unreliability
            Return game.Data.SFTypeObj(dat1).unreliability

        End If

            ' Reached for any stat code without a branch above.
            Return 0

    End Function
    ''' <summary>
    ''' Writes dat3 into the stat selected by code dat2 on sub-formation type dat1. Most codes
    ''' assign directly, but a few have their own rules: code 28 spreads one value over every
    ''' prevent entry, codes 50 to 59 index artCode, code 101 adjusts KillPercent instead of
    ''' replacing it, and the boolean codes each read dat3 differently. Unknown codes change
    ''' nothing.
    ''' </summary>
    Public Sub ExecSFTypeStat(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)

        ' dat1: sftypenr, dat2 = statcode, dat3 = value

        If dat2 = 1 Then
            game.Data.SFTypeObj(dat1).Weight = dat3
        ElseIf dat2 = 2 Then
            game.Data.SFTypeObj(dat1).CarryCap = dat3
        ElseIf dat2 = 3 Then
            ' Paradrop only changes for exactly 1 or 0. Any other dat3 leaves the current flag as
            ' it is, unlike code 17 below, which treats everything but 1 as False.
            If dat3 = 1 Then
                game.Data.SFTypeObj(dat1).CanDoParadrop = True
            End If
            If dat3 = 0 Then
                game.Data.SFTypeObj(dat1).CanDoParadrop = False
            End If
        ElseIf dat2 = 4 Then
            game.Data.SFTypeObj(dat1).EP = dat3
        ElseIf dat2 = 5 Then
            game.Data.SFTypeObj(dat1).BlowBridgePts = dat3
        ElseIf dat2 = 6 Then
            game.Data.SFTypeObj(dat1).BasicSupplyNeed = dat3
        ElseIf dat2 = 7 Then
            game.Data.SFTypeObj(dat1).SupplyCarry = dat3
        ElseIf dat2 = 8 Then
            game.Data.SFTypeObj(dat1).ReconPts = dat3
        ElseIf dat2 = 9 Then
            game.Data.SFTypeObj(dat1).HidePts = dat3
        ElseIf dat2 = 10 Then
            game.Data.SFTypeObj(dat1).AntiSupply = dat3
        ElseIf dat2 = 11 Then
            game.Data.SFTypeObj(dat1).AntiSupplyRange = dat3
        ElseIf dat2 = 12 Then
            game.Data.SFTypeObj(dat1).AntiSupplySea = dat3
        ElseIf dat2 = 13 Then
            game.Data.SFTypeObj(dat1).Initiative = dat3
        ElseIf dat2 = 14 Then
            game.Data.SFTypeObj(dat1).InitiativeDef = dat3
        ElseIf dat2 = 15 Then
            game.Data.SFTypeObj(dat1).Attacks = dat3
        ElseIf dat2 = 16 Then
            game.Data.SFTypeObj(dat1).Frontage = dat3
        ElseIf dat2 = 17 Then
            If dat3 = 1 Then
                game.Data.SFTypeObj(dat1).BackBench = True
            Else
                game.Data.SFTypeObj(dat1).BackBench = False
            End If
        ElseIf dat2 = 18 Then
            game.Data.SFTypeObj(dat1).ArtRange = dat3
        ElseIf dat2 = 19 Then
            game.Data.SFTypeObj(dat1).FavTargetTries = dat3
        ElseIf dat2 = 20 Then
            game.Data.SFTypeObj(dat1).AARange = dat3
        ElseIf dat2 = 21 Then
            game.Data.SFTypeObj(dat1).KillPercent = dat3
        ElseIf dat2 = 22 Then
            game.Data.SFTypeObj(dat1).RetreatPercent = dat3
        ElseIf dat2 = 23 Then
            game.Data.SFTypeObj(dat1).ArtSFType = dat3
        ElseIf dat2 = 24 Then
            game.Data.SFTypeObj(dat1).MaxAttacked = dat3
        ElseIf dat2 = 25 Then
            game.Data.SFTypeObj(dat1).MoveRedux = dat3
        ElseIf dat2 = 26 Then
            game.Data.SFTypeObj(dat1).DepletingHitpointRule = dat3
        ElseIf dat2 = 27 Then
            game.Data.SFTypeObj(dat1).MaxPreventPointsUsed = dat3
        ElseIf dat2 = 28 Then
            Dim x4 As Int32

            ' Every prevent entry from 0 to PreventCounter gets the same chance. This is why a
            ' later read of code 28 in CheckSFTypeStat returns dat3 when dat3 is not negative.
            For x4 = 0 To game.Data.SFTypeObj(dat1).PreventCounter
                game.Data.SFTypeObj(dat1).PreventChance(x4) = dat3
            Next

        ElseIf dat2 = 29 Then
            game.Data.SFTypeObj(dat1).StartCombatRound = dat3
        ElseIf dat2 = 30 Then
            game.Data.SFTypeObj(dat1).EndCombatRound = dat3
        ElseIf dat2 = 31 Then
            game.Data.SFTypeObj(dat1).MoveType = dat3
        ElseIf dat2 = 32 Then
            game.Data.SFTypeObj(dat1).UnitGroup = dat3
        ElseIf dat2 = 33 Then
            game.Data.SFTypeObj(dat1).Ratio = dat3
        ElseIf dat2 = 34 Then
            game.Data.SFTypeObj(dat1).AntiStrucPts = dat3
        ElseIf dat2 = 35 Then ' direct range
            game.Data.SFTypeObj(dat1).directRange = dat3
        ElseIf dat2 = 36 Then ' directModFirstHex
            game.Data.SFTypeObj(dat1).directModFirstHex = dat3
        ElseIf dat2 = 37 Then ' directModPerHex
            game.Data.SFTypeObj(dat1).directModPerHex = dat3
        ElseIf dat2 = 38 Then ' levelHeight diff
            game.Data.SFTypeObj(dat1).heightLevelDiff = dat3
        ElseIf dat2 = 39 Then ' direct shot chance
            game.Data.SFTypeObj(dat1).targettedByRangedChance = dat3
        ElseIf dat2 = 40 Then ' scrapable
            game.Data.SFTypeObj(dat1).scrapable = dat3
        ElseIf dat2 = 41 Then ' supply max intensity
            game.Data.SFTypeObj(dat1).SupplyMaxIn = dat3
        ElseIf dat2 = 42 Then ' unreliability
            game.Data.SFTypeObj(dat1).unreliability = dat3
        ElseIf dat2 >= 50 And dat2 <= 59 Then ' art code
            game.Data.SFTypeObj(dat1).artCode(dat2 - 50) = dat3
        ElseIf dat2 = 101 Then
            game.Data.SFTypeObj(dat1).KillPercent += dat3
        ElseIf dat2 = 60 Then ' Redeployer capability
            ' Any dat3 of 1 or more turns the redeployer flag on, and 0 or below turns it off.
            If dat3 >= 1 Then
                game.Data.SFTypeObj(dat1).redeployer = True
            Else
                game.Data.SFTypeObj(dat1).redeployer = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets the reinforcement type of sub-formation type dat1 to dat2. dat3, dat4 and datastring
    ''' are not read.
    ''' </summary>
    Public Sub ExecSFTypReinforcement(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)

        ' dat1: sftypenr, dat2 = reinforcement type

        game.Data.SFTypeObj(dat1).ReinforcementType = dat2

    End Sub
    ''' <summary>
    ''' Adds up production points on hexes owned by regnr whose location has a positive MaxProd but
    ''' fails CanLocProduce. Each location's MaxProd is scaled by its share of structural points and
    ''' floored. For example, MaxProd 100 with 30 of 40 structural points gives Int(100 * 0.75) =
    ''' 75.
    ''' </summary>
    Public Function CheckOtherPeoplePP(ByVal regnr As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        ' regnr: regnr
        ' Returns: total PP a regime possesses in locations that cannot produce

        Dim x5, x6, locnr, loctype, TProd As Int32
        Dim x7 As Int32

        x7 = 0

        ' Both bounds are inclusive, so MapWidth and MapHeight act as the last hex indices.
        For x5 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For x6 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight

                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x5, x6).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x5, x6).Location > -1 Then

                        locnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x5, x6).Location
                        loctype = game.Data.LocObj(locnr).Type

                        TProd = game.Data.LocTypeObj(loctype).MaxProd
                        ' VB's And evaluates both sides, so CanLocProduce is called for every
                        ' owned location, including those with a MaxProd of 0.
                        If TProd > 0 And Not (game.HandyFunctionsObj.CanLocProduce(locnr, regnr)) Then
                            TProd = Int(CDbl(TProd) * (CDbl(game.Data.LocObj(locnr).StructuralPts) / CDbl(game.Data.LocTypeObj(loctype).StructuralPts)))
                            x7 = x7 + TProd
                        End If

                    End If
                End If
            Next
        Next

        Return x7

    End Function
    ''' <summary>
    ''' The counterpart of CheckOtherPeoplePP, using the same scan and scaling but keeping only
    ''' locations that pass CanLocProduce. For a given regime, the two results together cover every
    ''' location with a positive MaxProd.
    ''' </summary>
    Public Function CheckRegimeProducingPP(ByVal regnr As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        ' regnr: regnr
        ' Returns: total PP a regime possesses in locations that can produce

        Dim x5, x6, locnr, loctype, TProd As Int32
        Dim x7 As Int32

        x7 = 0

        For x5 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For x6 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight

                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x5, x6).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x5, x6).Location > -1 Then

                        locnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x5, x6).Location
                        loctype = game.Data.LocObj(locnr).Type

                        TProd = game.Data.LocTypeObj(loctype).MaxProd
                        If TProd > 0 And game.HandyFunctionsObj.CanLocProduce(locnr, regnr) Then
                            TProd = Int(CDbl(TProd) * (CDbl(game.Data.LocObj(locnr).StructuralPts) / CDbl(game.Data.LocTypeObj(loctype).StructuralPts)))
                            x7 = x7 + TProd
                        End If

                    End If
                End If
            Next
        Next

        Return x7

    End Function
    ''' <summary>
    ''' Trim in mode 2 strips only leading and trailing spaces, so inner spaces still matter. Modes
    ''' below 3 (including 0 and negatives) compare the two strings for equality. Mode 3 and higher
    ''' returns 1 when s2 occurs anywhere in s1, ignoring case because of CompareMethod.Text.
    ''' </summary>
    Public Function CheckCompareString(ByVal s1 As String, ByVal s2 As String, ByVal modus As Int32, ByVal data4 As Int32) As Int32

        ' Modus: 1 = totally equal; 2 = Equal without spaces; 3 = S1 includes S2
        ' Return: 1 = Equal, 0 = Unequal

        If modus = 2 Then s1 = Trim(s1)
        If modus = 2 Then s2 = Trim(s2)

        If modus < 3 Then
            If s1 = s2 Then
                Return 1
            Else
                Return 0
            End If
        Else
            If InStr(s1, s2, CompareMethod.Text) > 0 Then
                Return 1
            Else
                Return 0
            End If
        End If

    End Function
    ''' <summary>
    ''' Only data1 and data2 take part; data3 and data4 are ignored.
    ''' </summary>
    Public Function CheckMin(ByVal data1 As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        Return Math.Min(data1, data2)

    End Function
    ''' <summary>
    ''' Like CheckMin, this compares only data1 and data2.
    ''' </summary>
    Public Function CheckMax(ByVal data1 As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        Return Math.Max(data1, data2)

    End Function
    Public Function CheckRandomPercent(ByVal data1 As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        ' Adds 1 to a draw from Next(0, 100), so a draw in 0..99 gives a result in 1..100.
        Return Int(DrawMod.RandyNumber.Next(0, 100) + 1)

    End Function
    ''' <summary>
    ''' data1 and data2 are the hex column and row on the event map and must be within 0..MapWidth
    ''' and 0..MapHeight.
    ''' </summary>
    Public Function CheckLT(ByVal data1 As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(data1, data2).LandscapeType

    End Function
    Public Function CheckSprite(ByVal data1 As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        ' Same coordinate rule as CheckLT. This returns the hex's sprite number.
        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(data1, data2).SpriteNr

    End Function
    Public Function CheckSlot(ByVal data1 As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        ' data3 selects which area-code slot of the hex at (data1, data2) to return.
        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(data1, data2).AreaCode(data3)

    End Function
    Public Function CheckMapWidth(ByVal data1 As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        Return game.Data.MapObj(game.EditObj.EventMap).MapWidth

    End Function
    Public Function CheckMapHeight(ByVal data1 As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        Return game.Data.MapObj(game.EditObj.EventMap).MapHeight

    End Function
    ''' <summary>
    ''' Builds the start date by adding Year-1 years, Month-1 months and Day-1 days to the default
    ''' DateTime of 1 January year 1. It then advances one step per round after the first. For
    ''' example, a 1941-06-22 start with AlternateRound 7 at Round 3 adds 14 days and gives
    ''' 1941-07-06, so the year is 1941.
    ''' </summary>
    Public Function CheckYear(ByVal data1 As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        Dim ds As System.DateTime
        Dim ts As TimeSpan

        ' An AlternateRound of -1 selects hourly rounds of AlternateRound2 hours, counted from the
        ' start hour. For example, a start at hour 6 with 6-hour rounds reaches 06:00 the next day
        ' at Round 5. If AlternateRound2 is 0 or less, the function returns 0.
        If game.Data.AlternateRound = -1 Then
            If game.Data.AlternateRound2 > 0 Then
                ds = New System.DateTime

                ds = ds.AddYears(game.Data.StartData.Year - 1)
                ds = ds.AddMonths(game.Data.StartData.Month - 1)
                ds = ds.AddDays(game.Data.StartData.Day - 1)
                ds = ds.AddHours(game.Data.StartData.Hour)

                ts = New System.TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
                ds = ds.Add(ts)

                Return ds.Year
            Else
                Return 0
            End If
        End If

        ds = New System.DateTime

        ds = ds.AddYears(game.Data.StartData.Year - 1)
        ds = ds.AddMonths(game.Data.StartData.Month - 1)
        ds = ds.AddDays(game.Data.StartData.Day - 1)

        ' An AlternateRound of 31 means one calendar month per round. AddMonths clamps the day to
        ' the month's length, so a 31 January start gives the last day of February at Round 2.
        If game.Data.AlternateRound = 31 Then
            ds = ds.AddMonths((game.Data.Round - 1) * 1) ' make it add a month per round (for months per round game)
        Else
            ' In this path StartData.Hour is not used, and each round adds AlternateRound whole
            ' days.
            ts = New System.TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            ds = ds.Add(ts)
        End If

        Return ds.Year

    End Function
    ''' <summary>
    ''' Uses the same date derivation as CheckYear, including the hourly, monthly and daily modes
    ''' and the 0 result for a non-positive AlternateRound2, but returns the month. For example, the
    ''' 1941-07-06 case gives 7.
    ''' </summary>
    Public Function CheckMonth(ByVal data1 As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        Dim ds As System.DateTime
        Dim ts As TimeSpan

        If game.Data.AlternateRound = -1 Then
            If game.Data.AlternateRound2 > 0 Then
                ds = New System.DateTime

                ds = ds.AddYears(game.Data.StartData.Year - 1)
                ds = ds.AddMonths(game.Data.StartData.Month - 1)
                ds = ds.AddDays(game.Data.StartData.Day - 1)
                ds = ds.AddHours(game.Data.StartData.Hour)

                ts = New System.TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
                ds = ds.Add(ts)

                Return ds.Month
            Else
                Return 0
            End If
        End If

        ds = New System.DateTime

        ds = ds.AddYears(game.Data.StartData.Year - 1)
        ds = ds.AddMonths(game.Data.StartData.Month - 1)
        ds = ds.AddDays(game.Data.StartData.Day - 1)

        If game.Data.AlternateRound = 31 Then
            ds = ds.AddMonths((game.Data.Round - 1) * 1) ' make it add a month per round (for months per round game)
        Else
            ts = New System.TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            ds = ds.Add(ts)
        End If

        Return ds.Month

    End Function
    ''' <summary>
    ''' Uses the same date derivation as CheckYear but returns the day of the month. For example,
    ''' the 1941-07-06 case gives 6.
    ''' </summary>
    Public Function CheckDay(ByVal data1 As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        Dim ds As System.DateTime
        Dim ts As TimeSpan

        If game.Data.AlternateRound = -1 Then
            If game.Data.AlternateRound2 > 0 Then
                ds = New System.DateTime

                ds = ds.AddYears(game.Data.StartData.Year - 1)
                ds = ds.AddMonths(game.Data.StartData.Month - 1)
                ds = ds.AddDays(game.Data.StartData.Day - 1)
                ds = ds.AddHours(game.Data.StartData.Hour)

                ts = New System.TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
                ds = ds.Add(ts)

                Return ds.Day
            Else
                Return 0
            End If
        End If

        ds = New System.DateTime

        ds = ds.AddYears(game.Data.StartData.Year - 1)
        ds = ds.AddMonths(game.Data.StartData.Month - 1)
        ds = ds.AddDays(game.Data.StartData.Day - 1)

        If game.Data.AlternateRound = 31 Then
            ds = ds.AddMonths((game.Data.Round - 1) * 1) ' make it add a month per round (for months per round game)
        Else
            ts = New System.TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            ds = ds.Add(ts)
        End If

        Return ds.Day

    End Function
    ''' <summary>
    ''' Returns 1 when the regime's AI flag is set and 0 otherwise.
    ''' </summary>
    Public Function CheckifAI(ByVal reg As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        If game.Data.RegimeObj(reg).AI = True Then
            Return 1
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Returns the regime's ResPts field. Only the regime index is used.
    ''' </summary>
    Public Function CheckPolPts(ByVal reg As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        Return game.Data.RegimeObj(reg).ResPts

    End Function

    ''' <summary>
    ''' Delegates the victory-point total to GetRegimeVP.
    ''' </summary>
    Public Function CheckVP(ByVal reg As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        Return game.HandyFunctionsObj.GetRegimeVP(reg)

    End Function
    ''' <summary>
    ''' Builds the current turn date the same way CheckYear does, and builds the given date from yr,
    ''' mh and dy at midnight. The result is positive when the given date is in the past. For
    ''' example, a turn date of 1941-07-06 against 1941-07-01 returns 5, and a later given date
    ''' returns a negative number.
    ''' </summary>
    Public Function CheckDiffDate(ByVal yr As Int32, ByVal mh As Int32, ByVal dy As Int32, ByVal data4 As Int32) As Int32

        ' Returns difference in days between the current date and the given date (current date - given date)

        Dim turnDate, givenDate As System.DateTime
        Dim ts As TimeSpan
        Dim DiffDays As Int32
        If game.Data.AlternateRound = -1 Then
            If game.Data.AlternateRound2 > 0 Then
                turnDate = New System.DateTime

                turnDate = turnDate.AddYears(game.Data.StartData.Year - 1)
                turnDate = turnDate.AddMonths(game.Data.StartData.Month - 1)
                turnDate = turnDate.AddDays(game.Data.StartData.Day - 1)
                turnDate = turnDate.AddHours(game.Data.StartData.Hour)

                givenDate = New System.DateTime

                givenDate = givenDate.AddYears(yr - 1)
                givenDate = givenDate.AddMonths(mh - 1)
                givenDate = givenDate.AddDays(dy - 1)

                ts = New System.TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
                turnDate = turnDate.Add(ts)

                ts = turnDate.Subtract(givenDate)
                ' Assigning the Double TotalDays to an Int32 rounds to the nearest whole number.
                ' Any positive leftover time then adds one more day. For example, 1944-06-07 06:00
                ' against 1944-06-06 gives 1.25, which becomes 1 and then 2.
                DiffDays = ts.TotalDays()
                If ts.TotalHours > 0 Then
                    DiffDays = DiffDays + 1
                End If

                Return DiffDays
            Else
                Return 0
            End If
        End If

        turnDate = New System.DateTime

        turnDate = turnDate.AddYears(game.Data.StartData.Year - 1)
        turnDate = turnDate.AddMonths(game.Data.StartData.Month - 1)
        turnDate = turnDate.AddDays(game.Data.StartData.Day - 1)

        givenDate = New System.DateTime

        givenDate = givenDate.AddYears(yr - 1)
        givenDate = givenDate.AddMonths(mh - 1)
        givenDate = givenDate.AddDays(dy - 1)

        If game.Data.AlternateRound = 31 Then
            turnDate = turnDate.AddMonths((game.Data.Round - 1) * 1) ' make it add a month per round (for months per round game)
        Else
            ts = New System.TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            turnDate = turnDate.Add(ts)
        End If

        ts = turnDate.Subtract(givenDate)
        ' In daily and monthly mode both dates fall at midnight, so TotalDays is already a whole
        ' number when it is converted to the Int32 result.
        Return ts.TotalDays()

    End Function

    ''' <summary>
    ''' Only placed units count: PreDef must be -1 and X must not be negative. The hex under each
    ''' unit is read on the event map using the unit's X and Y, and units on sea landscape are
    ''' skipped.
    ''' </summary>
    Public Function CheckSupplyNeeded(ByVal reg As Int32, ByVal data2 As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        ' Returns amount of supply needed by the regime's units on land

        Dim x2, z2 As Int32

        z2 = 0

        For x2 = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(x2).PreDef = -1 And game.Data.UnitObj(x2).X > -1 Then
                ' The sea test runs before the regime test, so the hex lookup happens for every
                ' placed unit of every regime.
                If Not (game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(x2).X, game.Data.UnitObj(x2).Y).LandscapeType).IsSea) Then
                    If game.Data.UnitObj(x2).Regime = reg Then
                        ' Each unit's share comes from UnitSupplyNeed called with both flags True,
                        ' and the shares are summed into z2.
                        z2 = z2 + game.HandyFunctionsObj.UnitSupplyNeed(x2, True, True)
                    End If
                End If
            End If

        Next

        Return z2

    End Function

    ''' <summary>
    ''' Returns 1 when any headquarters unit of the regime that owns hex (x, y) can be reached by
    ''' that regime's move prediction from the hex. Otherwise, or when the hex has no owner, it
    ''' returns 0.
    ''' </summary>
    Public Function CheckHQFor(ByVal x As Int32, ByVal y As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        Dim x1 As Int32
        Dim RangeList4 As SimpleList = New SimpleList

        ' Checks whether regime of given hex possesses a HQ

        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = -1 Then Return 0

        ' Must run before the unit scan, because the scan reads the TempValue grid that this
        ' prediction fills for the starting hex.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), x, y, game.EditObj.EventMap, False, True, False, False, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

        For x1 = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(x1).X > -1 And game.Data.UnitObj(x1).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime Then
                If game.Data.UnitObj(x1).IsHQ Then
                    ' TempValue is read on the unit's own map at its position, and any value of
                    ' 9999 or more counts as not reached.
                    If game.EditObj.TempValue(game.Data.UnitObj(x1).Map).Value(game.Data.UnitObj(x1).X, game.Data.UnitObj(x1).Y) < 9999 Then
                        Return 1
                    End If
                End If
            End If
        Next

        Return 0

    End Function
    ''' <summary>
    ''' Adds up scaled production for locations on hexes owned by regnr whose People equals ppl, or
    ''' every location when ppl is -1. Unlike the two production checks above, it has no MaxProd or
    ''' CanLocProduce filter, so locations with a MaxProd of 0 simply add 0.
    ''' </summary>
    Public Function CheckSpecificPPLprod(ByVal regnr As Int32, ByVal ppl As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        ' regnr: regnr
        ' data2: check for specific ppl (-1 = all ppl)
        ' Returns: total PP

        Dim x5, x6, locnr, loctype, TProd As Int32
        Dim x7 As Int32

        x7 = 0

        For x5 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For x6 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight

                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x5, x6).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x5, x6).Location > -1 Then

                        locnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x5, x6).Location
                        loctype = game.Data.LocObj(locnr).Type

                        TProd = game.Data.LocTypeObj(loctype).MaxProd

                        If game.Data.LocObj(locnr).People = ppl Or ppl = -1 Then
                            ' Uses the same structural scaling as CheckOtherPeoplePP. For example,
                            ' MaxProd 40 at half structure adds Int(20) = 20.
                            TProd = Int(CDbl(TProd) * (CDbl(game.Data.LocObj(locnr).StructuralPts) / CDbl(game.Data.LocTypeObj(loctype).StructuralPts)))
                            x7 = x7 + TProd
                        End If

                    End If
                End If
            Next
        Next

        Return x7

    End Function
    ''' <summary>
    ''' A regnr or loctype of -1 matches every hex owner or every location type. A data4 below 1
    ''' keeps all locations, and 1 or more keeps only types with a positive MaxProd. A worth of -1
    ''' counts each match as 1. Any other worth adds worth times the location's structural share,
    ''' rounded: worth 10 at 30 of 40 points gives CInt(7.5) = 8.
    ''' </summary>
    Public Function CheckLocType(ByVal regnr As Int32, ByVal loctype As Int32, ByVal worth As Int32, ByVal data4 As Int32) As Int32

        ' regnr: regnr
        ' data2: loctypenr
        ' data3: how much location worth
        ' modus data4: 0 = all locations, 1 = production locs only
        ' Returns: number of locoations possessed

        Dim x5, x6, locnr, loctp As Int32
        Dim x7 As Int32
        Dim Worth2 As Single

        x7 = 0

        For x5 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For x6 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight

                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x5, x6).Regime = regnr Or regnr = -1 Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x5, x6).Location > -1 Then

                        locnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x5, x6).Location
                        loctp = game.Data.LocObj(locnr).Type

                        If loctp = loctype Or loctype = -1 Then
                            If data4 < 1 Or game.Data.LocTypeObj(loctp).MaxProd > 0 Then
                                If worth = -1 Then
                                    x7 = x7 + 1
                                Else
                                    ' The / operator divides as floating point here, so a partly
                                    ' damaged location yields a fraction between 0 and 1 rather
                                    ' than 0.
                                    Worth2 = CSng(game.Data.LocObj(locnr).StructuralPts / game.Data.LocTypeObj(loctp).StructuralPts)
                                    x7 = x7 + CInt(Worth2 * worth)
                                End If
                            End If
                        End If

                    End If
                End If
            Next
        Next

        Return x7

    End Function
    ''' <summary>
    ''' Returns 1 as soon as cardnr is found among entries 0..ActionCardCounter of the regime's
    ''' current cards, and 0 otherwise. data3 and data4 are not read.
    ''' </summary>
    Public Function CheckHasActionCard(ByVal regnr As Int32, ByVal cardnr As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        ' Modus: 1= Checks whether regime has action card

        Dim x8, tp As Int32

        tp = 0

        For x8 = 0 To game.Data.RegimeObj(regnr).ActionCardCounter
            If game.Data.RegimeObj(regnr).ActionCard(x8) = cardnr Then Return 1
        Next

        Return 0

    End Function
    ''' <summary>
    ''' Returns 1 when the regime's DipBlock flag is set and 0 otherwise. cardnr is not read.
    ''' </summary>
    Public Function CheckDiplomaticBlock(ByVal regnr As Int32, ByVal cardnr As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        Dim tp As Int32

        tp = 0

        If game.Data.RegimeObj(regnr).DipBlock Then Return 1

        Return 0

    End Function
    ''' <summary>
    ''' Returns the regime's Sleep flag as 1 or 0.
    ''' </summary>
    Public Function CheckSleep(ByVal regnr As Int32, ByVal cardnr As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        If game.Data.RegimeObj(regnr).Sleep Then Return 1

        Return 0

    End Function
    ''' <summary>
    ''' Works like CheckHasActionCard but searches ActionCardHistory, so a card the regime held at
    ''' any point in that list still returns 1.
    ''' </summary>
    Public Function CheckHistoryHasActionCard(ByVal regnr As Int32, ByVal cardnr As Int32, ByVal data3 As Int32, ByVal data4 As Int32) As Int32

        ' Modus: 1= Checks whether regime has ever history card

        Dim x8, tp As Int32

        tp = 0

        For x8 = 0 To game.Data.RegimeObj(regnr).ActionCardHistoryCounter
            If game.Data.RegimeObj(regnr).ActionCardHistory(x8) = cardnr Then Return 1
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Passes the two texts to the main form's SuperImposeMessage. The numeric arguments and
    ''' datastring are ignored.
    ''' </summary>
    Public Sub ExecSuperImposeMessage(ByVal text1 As String, ByVal text2 As String, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)

        game.FormRef.SuperImposeMessage(text1, text2)

    End Sub
    ''' <summary>
    ''' Adds up the Qty of every sub-formation of type sftype in units listed on matching hexes. A
    ''' regime of -1 counts units of every regime. An areacode of -1, or an areaslot below 1, counts
    ''' the whole map. For example, two matching units holding 3 and 5 of the type return 8.
    ''' </summary>
    Public Function Checksftypeinarea(ByVal areaslot As Int32, ByVal areacode As Int32, ByVal sftype As Int32, ByVal regime As Int32) As Int32

        'Checks number of SF of certain type in area given by dat1(areaslot) and dat2 (areacode). 

        Dim x3, x4, uitem, sf2, unr As Integer
        Dim ioff As Int32 = 0
        ' VB's Or still reads AreaCode(areaslot) for every hex even when areacode is -1, so
        ' areaslot is reset to 0 here rather than left negative.
        If areaslot < 1 Then
            areaslot = 0
            areacode = -1
        End If

        For x3 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For x4 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x3, x4).AreaCode(areaslot) = areacode Or areacode = -1 Then
                    For uitem = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x3, x4).UnitCounter
                        ' Units are taken from each hex's own UnitList, so only units registered
                        ' on a hex of the event map are counted.
                        unr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x3, x4).UnitList(uitem)
                        If game.Data.UnitObj(unr).Regime = regime Or regime = -1 Then
                            ' The loop runs backwards, but since the quantities are only summed,
                            ' the order does not change the result.
                            For sf2 = game.Data.UnitObj(unr).SFCount To 0 Step -1
                                Dim sfnr As Integer = game.Data.UnitObj(unr).SFList(sf2)
                                If game.Data.SFObj(sfnr).Type = sftype Then
                                    ioff += game.Data.SFObj(sfnr).Qty
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Next

        Return ioff

    End Function

End Class
