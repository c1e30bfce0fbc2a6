' Prepares the stratagem card deck for play by rewriting each deck row in place and adding the
' matching requirement rows and execution rows to two other string lists. The single method first
' resolves several string lists from SE_Data keys, then walks the deck rows. A row with target
' type 0 only has its icon pictures remapped, a row with target type 2 is fully processed, and
' rows of any other type are left untouched. For a type-2 card, the category in column 29 picks
' one target kind, and that kind decides which requirement and execution rows are generated.
' Random values come from a generator seeded with the game ID, so one game always yields the same
' costs while the deck rows and their order stay the same.
Partial Public Class RepublicaClass


#Disable Warning IDE1006 ' Benennungsstile
    ''' <summary>
    ''' The SE_Data string lists must already be loaded, because every list index is resolved from
    ''' them. Column 36 is both read and overwritten, so a second call would scale artillery costs
    ''' again. A second call would also treat the column 2 value written by the first call as an
    ''' explicit word score.
    ''' </summary>
    Sub CheckRepublicaCard_GameSetup()
#Enable Warning IDE1006 ' Benennungsstile
        Dim idNumber As Integer
        Dim MintUnit As Integer
        Dim mintCharID As Integer
        Dim MintRegime As Integer
        Dim MintPic1 As Integer
        Dim MintPic2 As Integer
        Dim xx As Integer
        Dim targetType As Integer
        Dim tempPEN As Integer
        Dim mintOutput As Integer
        ' Library name used to resolve the first four list indexes below; the later lookups pass
        ' the same name as a literal.
        Dim mStringList2 As String = "SE_Data"

        Dim mintCategory As Integer
        Dim ArtilleryStringlistID As Integer
        Dim StratCardsDeckStringlistID As Integer
        Dim startIndex As Integer


        Dim RegimeBaseFormulaID As Integer
        Dim StratCardsProcPlayer As Integer
        Dim PowerListStringlistID As Integer

        ' Each result of GetStringListByID is used directly as the index into
        ' game.Data.StringListObj for the rest of the method.
        StratCardsDeckStringlistID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(mStringList2, 277, 0, 0))
        ArtilleryStringlistID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(mStringList2, 345, 0, 0))
        StratCardsProcPlayer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(mStringList2, 278, 0, 0))
        RegimeBaseFormulaID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(mStringList2, 188, 0, 0))


        ' Resolved through DrawMod.TGame instead of game, but with the same two-step lookup as the
        ' other lists.
        Dim UnitFeatsStrID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 402, 0, 0))
        PowerListStringlistID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))

        ' Seeding with the game ID makes the dice rolls below repeatable for a given game. Each
        ' type-2 card with a positive base word score draws once, and each artillery card draws
        ' once more. Adding, removing or reordering deck rows therefore shifts the rolls for every
        ' later card.
        Dim objRandom As Random = New Random(game.Data.GameID)

        'Start the Search
        For xx = startIndex To game.Data.StringListObj(StratCardsDeckStringlistID).Length

            '------Figure out the targettype of the stratCard
            targetType = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 20)))

            ' Column 20 selects the handling: 0 only remaps icons, 2 runs the full setup, and
            ' anything else is skipped.
            If targetType = 0 Then
                'Special type Cards
                idNumber = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 0)))

                'Here the Icons Kick in
                Dim hasIcon As String = game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 27)
                ' Column 27 names a picture library; a value of one character or less leaves the
                ' row alone. Columns 17 and 18 go in as picture IDs and come out as the numbers
                ' FindEventPic returns, so a second pass would look up those numbers instead.
                If hasIcon.Length > 1 Then
                    Dim PicID1 As Integer = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 17)))
                    Dim PicID2 As Integer = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 18)))
                    Dim PIcNumber1 As Integer = game.Data.FindEventPic(PicID1, hasIcon)
                    Dim PIcNumber2 As Integer = game.Data.FindEventPic(PicID2, hasIcon)
                    game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 17) = PIcNumber1.ToString
                    game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 18) = PIcNumber2.ToString
                End If
            ElseIf targetType = 2 Then
                'Normal type Cards
                idNumber = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 0)))
                ' Column 33 is the base word score before randomisation. Column 37 is a feat
                ' index; when it is positive, it selects the feat used in the requirement checks
                ' and in the description.
                Dim tempWordScoreOrig As Integer = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 33)))
                Dim tempPerfectHarmonyOrig As Integer = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 37)))

                ' Column 2 is read before it is overwritten below, so a value already present
                ' there wins over the randomised one.
                Dim tempWordScoreInsert As Integer = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 2)))

                If tempWordScoreOrig > 0 Then
                    tempWordScoreOrig = System.Math.Max(1, tempWordScoreOrig)
                    ' Roll 0-99: under 10 gives x0.25, 10-32 gives x0.5, 33-65 leaves the value
                    ' unchanged, 66-89 gives x1.25, and 90-99 gives x1.5. For a base of 10 and a
                    ' roll of 20, CInt(5.0) gives 5.
                    Dim dieroll As Integer = objRandom.Next(0, 100)
                    Select Case dieroll
                        Case Is < 10
                            tempWordScoreOrig = CInt((tempWordScoreOrig * 0.25))
                        Case Is < 33
                            tempWordScoreOrig = CInt((tempWordScoreOrig * 0.5))
                        Case Is < 66
                            'nothing changes
                        Case Is < 90
                            tempWordScoreOrig = CInt((tempWordScoreOrig * 1.25))
                        Case Else
                            tempWordScoreOrig = CInt((tempWordScoreOrig * 1.5))
                    End Select
                    ' CInt uses banker's rounding, so 5/2 = 2.5 becomes 2, while a roll of 95 on
                    ' base 10 gives 15/2 = 7.5, which becomes 8.
                    tempWordScoreOrig = CInt((tempWordScoreOrig / 2))
                    ' Scaling and halving can reach 0. For example, base 1 with a roll under 10
                    ' gives CInt(0.25) = 0, so the floor keeps every card with a base score at a
                    ' word score of at least 1.
                    If tempWordScoreOrig < 1 Then
                        tempWordScoreOrig = 1
                    End If
                    game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 2) = tempWordScoreOrig.ToString
                Else
                    ' Cards without a positive base word score get "0" here, unless column 2
                    ' already held a positive value.
                    game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 2) = "0"
                End If

                'Use active Word Score if its given
                If tempWordScoreInsert > 0 Then
                    game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 2) = tempWordScoreInsert.ToString
                End If

                'Do political icons
                Dim tempPolitical As Integer = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 38)))
                ' Political values 1 to 9 map to picture pairs 34+2n and 35+2n in SE_Politics. For
                ' example, 3 gives 40 and 41. Any other value, including 0, falls through to the
                ' default pair below.
                If tempPolitical = 1 Then
                    MintPic1 = game.Data.FindEventPic(36, "SE_Politics")
                    MintPic2 = game.Data.FindEventPic(37, "SE_Politics")
                ElseIf tempPolitical = 2 Then
                    MintPic1 = game.Data.FindEventPic(38, "SE_Politics")
                    MintPic2 = game.Data.FindEventPic(39, "SE_Politics")
                ElseIf tempPolitical = 3 Then
                    MintPic1 = game.Data.FindEventPic(40, "SE_Politics")
                    MintPic2 = game.Data.FindEventPic(41, "SE_Politics")
                ElseIf tempPolitical = 4 Then
                    MintPic1 = game.Data.FindEventPic(42, "SE_Politics")
                    MintPic2 = game.Data.FindEventPic(43, "SE_Politics")
                ElseIf tempPolitical = 5 Then
                    MintPic1 = game.Data.FindEventPic(44, "SE_Politics")
                    MintPic2 = game.Data.FindEventPic(45, "SE_Politics")
                ElseIf tempPolitical = 6 Then
                    MintPic1 = game.Data.FindEventPic(46, "SE_Politics")
                    MintPic2 = game.Data.FindEventPic(47, "SE_Politics")
                ElseIf tempPolitical = 7 Then
                    MintPic1 = game.Data.FindEventPic(48, "SE_Politics")
                    MintPic2 = game.Data.FindEventPic(49, "SE_Politics")
                ElseIf tempPolitical = 8 Then
                    MintPic1 = game.Data.FindEventPic(50, "SE_Politics")
                    MintPic2 = game.Data.FindEventPic(51, "SE_Politics")
                ElseIf tempPolitical = 9 Then
                    MintPic1 = game.Data.FindEventPic(52, "SE_Politics")
                    MintPic2 = game.Data.FindEventPic(53, "SE_Politics")
                Else
                    MintPic1 = game.Data.FindEventPic(9, "SE_Politics") 'All politics use this CARD
                    MintPic2 = game.Data.FindEventPic(10, "SE_Politics")

                    'Here the Icons Kick in
                    Dim hasIcon2 As String = game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 27)
                    ' The column-27 icon set replaces the default pair only for non-political
                    ' cards.
                    If hasIcon2.Length > 1 Then
                        Dim PicID1 As Integer = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 17)))
                        Dim PicID2 As Integer = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 18)))
                        MintPic1 = game.Data.FindEventPic(PicID1, hasIcon2)
                        MintPic2 = game.Data.FindEventPic(PicID2, hasIcon2)
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 17) = MintPic1.ToString
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 18) = MintPic2.ToString

                    End If
                End If
                ' Runs for every type-2 card, so the political pair or the default pair always
                ' ends up in columns 17 and 18. In the icon case, this rewrites the values just
                ' stored.
                game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 17) = MintPic1.ToString
                game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 18) = MintPic2.ToString
                ' Only one branch of the category chain below can run, so at most one flag is set.
                ' All flags stay False when the category is 9 or less, or 200 or more.
                Dim addMintosPool As Boolean = False
                Dim addMworksWithoutComp As Boolean = False
                Dim addMinorInWar As Boolean = False
                Dim addMinorInPeace As Boolean = False
                Dim addDir As Boolean = False
                Dim addUnitFeat As Boolean = False
                Dim addNonFriendlyZone As Boolean = False
                Dim AddRegimeFeat As Boolean = False
                Dim addTraitorPool As Boolean = False

                'Get mintCategory
                mintCategory = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 29)))

                If mintCategory > 9 Then


                    ' The ranges cover 10 to 199 without overlap, and each range writes its own
                    ' pair into columns 7 and 11. For example, category 45 sets addUnitFeat,
                    ' column 7 to "4" and column 11 to "8".
                    If mintCategory >= 10 And mintCategory <= 39 Then
                        'Play on a major zone
                        addMintosPool = True
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 7) = "2"
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 11) = "7" 'Friendly Zone Stratagem
                    ElseIf mintCategory >= 40 And mintCategory <= 59 Then
                        'Play on a unit
                        addUnitFeat = True
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 7) = "4"
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 11) = "8" 'Friendly Leader Stratagem
                    ElseIf mintCategory >= 60 And mintCategory <= 79 Then
                        'Play on a regime
                        addMworksWithoutComp = True
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 7) = "1"
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 11) = "1" 'Self enhancing Stratagem
                    ElseIf mintCategory >= 80 And mintCategory <= 99 Then
                        'Play on a minor
                        addMinorInPeace = True
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 7) = "1"
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 11) = "2" 'Operation Stratagem
                    ElseIf mintCategory >= 180 And mintCategory <= 199 Then
                        'Play on a minor
                        addMinorInWar = True
                        ' This range is tested before 100-119, but the ranges are disjoint, so the
                        ' order of the tests has no effect.
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 7) = "1"
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 11) = "2" 'Operation Stratagem
                    ElseIf mintCategory >= 100 And mintCategory <= 119 Then
                        'Play on a minor for the crisis
                        AddRegimeFeat = True
                        ' This is the only range that writes "0" into column 7.
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 7) = "0"
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 11) = "4" 'Republica Deals with Minors
                    ElseIf mintCategory >= 120 And mintCategory <= 139 Then
                        'Play on a unit for the crisis
                        addDir = True
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 7) = "5"
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 11) = "9" 'Director Final Stratagem
                    ElseIf mintCategory >= 140 And mintCategory <= 159 Then
                        'Play on a leader Dir
                        addTraitorPool = True
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 7) = "3"
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 11) = "9" 'Director Final Stratagem
                    ElseIf mintCategory >= 160 And mintCategory <= 179 Then
                        'Play on a non-friendly zone
                        addNonFriendlyZone = True
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 7) = "2"
                        game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 11) = "7" 'Friendly Zone Stratagem
                    End If
                End If

                ' Political cards get "17" in column 12 whatever their category.
                If tempPolitical > 0 Then
                    game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 12) = "17"
                End If

                'Here we get the cost
                tempPEN = 0
                ' Column 35 selects the resource a card consumes: 1 is credits, 2 is word score
                ' and 3 is prestige damage. Column 36 holds the base cost. Other positive values
                ' only rescale column 36.
                Dim isArtillery As Integer = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 35)))
                Dim artilleryCost As Integer = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 36)))

                If isArtillery > 0 Then
                    ' A cost of 0 or less is raised to 1 before scaling. A roll under 10 can still
                    ' bring it to CInt(0.3) = 0.
                    tempWordScoreOrig = System.Math.Max(1, artilleryCost)
                    Dim dieroll As Integer = objRandom.Next(0, 100)
                    ' Roll 0-99: under 10 gives x0.3, 10-32 gives x0.75, 33-65 leaves the cost
                    ' unchanged, 66-89 gives x1.5, and 90-99 doubles it. For a cost of 20, this
                    ' gives 6, 15, 20, 30 or 40.
                    Select Case dieroll
                        Case Is < 10
                            tempWordScoreOrig = CInt((tempWordScoreOrig * 0.3))
                        Case Is < 33
                            tempWordScoreOrig = CInt((tempWordScoreOrig * 0.75))
                        Case Is < 66
                            'nothing changes
                        Case Is < 90
                            tempWordScoreOrig = CInt((tempWordScoreOrig * 1.5))
                        Case Else
                            tempWordScoreOrig = tempWordScoreOrig * 2
                    End Select
                    ' The scaled cost replaces the base cost, so the deck row keeps only the final
                    ' value.
                    game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 36) = tempWordScoreOrig.ToString

                    If isArtillery = 1 Then
                        ' Requirement rows share one layout: the card key "[id]", a condition, the
                        ' message shown when it fails, "1", and the requirement text.
                        game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "REGKEY.credits>=" & tempWordScoreOrig.ToString, "We do not have " & tempWordScoreOrig.ToString & " Credits.", "1", "Must have " & tempWordScoreOrig.ToString & " Credits available.")
                    End If

                    If isArtillery = 2 Then
                        game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "REGKEY.word>=" & tempWordScoreOrig.ToString, "We do not have " & tempWordScoreOrig.ToString & " Word Score left.", "1", "Must have " & tempWordScoreOrig.ToString & " Word Score left.")
                    End If

                    If isArtillery = 3 Then
                        ' The limit is stored as 100 minus the cost. For example, a cost of 6
                        ' gives the condition prestigeDamage<=94.
                        game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "REGKEY.prestigeDamage<=" & (100 - tempWordScoreOrig).ToString, "We cannot suffer another " & tempWordScoreOrig.ToString & " Prestige Dammage.", "1", "Must be able to lose " & tempWordScoreOrig.ToString & " Prestige Dammage.")
                    End If


                End If
                '------Save the Super smart positioning event------
                game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 6) = "Chk(249,60," & idNumber.ToString & ")>0"

                '------Save the Super smart variant active event---
                game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 9) = "Chk(249,62," & idNumber.ToString & ")"

                '------Add the Special Exceptions-----
                'get mintCategory
                mintCategory = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 5)))
                ' mintCategory now holds column 5, the same column read later as the regime index.
                ' A value of 30 adds a once-per-round check for regime and minor targets.
                If addMintosPool = True Then
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "TARGETREGIMEID==REGIMEID", "Is not a friendly Zone.", "1", "Must be played on a Friendly Zone.")
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "Chk(249,61," & idNumber.ToString & ",ZONEID)>0", "<LOCALTEMPTEXT>", "1", "")
                End If

                ' This mirrors the friendly-zone rows, but the condition requires the zone to
                ' belong to a different regime.
                If addNonFriendlyZone = True Then
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "TARGETREGIMEID!=REGIMEID", "Is a friendly Zone.", "1", "Must be played on a non-Friendly Zone.")
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "Chk(249,61," & idNumber.ToString & ",ZONEID)>0", "<LOCALTEMPTEXT>", "1", "")
                End If


                ' Regime-targeted cards must hit a major regime other than the source. If column 5
                ' is 30, they may also be played only once per round on that target.
                If addMworksWithoutComp = True Then
                    If mintCategory = 30 Then
                        game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "REGREGKEY.cardPlayed<ROUND", "Already executed a stratagem on target regime.", "1", "Not executed a stratagem on this turn.")
                    End If
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "TARGETMAJOR==1", "Is not a Major Regime.", "1", "Must be played on a Major Regime.")
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "TARGETREGIMEID!=SOURCEREGIMEID", "You cannot target yourself.", "1", "")
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "Chk(249,61," & idNumber.ToString & ",TARGETREGIMEID)>0", "<LOCALTEMPTEXT>", "1", "")
                End If

                ' Minor-targeted cards in peace and in war differ only in the TARGETWAR value they
                ' require.
                If addMinorInPeace = True Then

                    If mintCategory = 30 Then
                        game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "REGREGKEY.cardPlayed<ROUND", "Already executed a stratagem on target regime.", "1", "Not executed a stratagem on this turn.")
                    End If
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "TARGETMAJOR==2", "Is not a Minor Regime.", "1", "Must be played on a Minor Regime.")
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "TARGETWAR==0", "You must be at peace with target regime.", "1", "Must be at peace with this Minor.")
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "Chk(249,61," & idNumber.ToString & ",TARGETREGIMEID)>0", "<LOCALTEMPTEXT>", "1", "")

                End If
                If addMinorInWar = True Then
                    If mintCategory = 30 Then
                        game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "REGREGKEY.cardPlayed<ROUND", "Already executed a stratagem on target regime.", "1", "Not executed a stratagem on this turn.")
                    End If
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "TARGETMAJOR==2", "Is not a Minor Regime.", "1", "Must be played on a Minor Regime.")
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "TARGETWAR==1", "You must be at war with target regime.", "1", "Must be at war with this Minor.")
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "Chk(249,61," & idNumber.ToString & ",TARGETREGIMEID)>0", "<LOCALTEMPTEXT>", "1", "")
                End If

                ' Category 120-159 cards always get the generic check. The unit space check is
                ' added only when a feat index is set.
                If addDir = True Or addTraitorPool = True Then
                    'Do the Unit space event
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "Chk(249,61," & idNumber.ToString & ",TARGETREGIMEID)>0", "<LOCALTEMPTEXT>", "1", "")
                    If tempPerfectHarmonyOrig > 0 Then
                        game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "che(249,19,HISID,0)<che(249,20,HISID); (che(249,19,HISID,915)*5)<(che(249,20,HISID)-4)", "Unit doesn't have space.", "1", "Unit must have space to receive Unit Feat.")
                    End If
                End If

                ' With a feat index, the check only prevents assigning a leader feat twice.
                ' Without one, it falls back to the generic per-target check.
                If addUnitFeat = True Then
                    'Do the Leader space event
                    If tempPerfectHarmonyOrig > 0 Then
                        game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "che(249,12,TARGETCHARID," & tempPerfectHarmonyOrig.ToString & ")<1", "Already has this Leader Feat.", "1", "Must not yet have this Leader Feat assigned.")
                    Else
                        game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "Chk(249,61," & idNumber.ToString & ",TARGETCHARID)>0", "<LOCALTEMPTEXT>", "1", "")
                    End If
                End If

                ' Category 100-119 cards get a requirement row only when they carry a regime feat.
                ' Without one, they have no requirement row from this block.
                If AddRegimeFeat = True AndAlso tempPerfectHarmonyOrig > 0 Then
                    'Check if regime already has feat
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "che(249,30,REGID," & tempPerfectHarmonyOrig.ToString & ")<1", "Already has this Regime Feat.", "1", "Must not yet have this Regime Feat assigned.")
                End If

                '------Add the Adding Feat events
                If addMintosPool = True Or addNonFriendlyZone = True Then
                    ' Since at most one flag is set, each card gets at most one execution row. Its
                    ' last argument names the target: ZONEID, REGID, TARGETREGIMEID, TARGETCHARID
                    ' or HISID.
                    game.Data.StringListObj(StratCardsProcPlayer).AddRowWithData("[" & idNumber.ToString & "]", "", "exe(346,57," & idNumber.ToString & ",ZONEID)", "<LOCALTEMPTEXT>", "1", "1", "", "0", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

                If AddRegimeFeat = True Then
                    game.Data.StringListObj(StratCardsProcPlayer).AddRowWithData("[" & idNumber.ToString & "]", "", "exe(346,57," & idNumber.ToString & ",REGID)", "<LOCALTEMPTEXT>", "1", "1", "", "0", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

                If addMworksWithoutComp = True Then
                    game.Data.StringListObj(StratCardsProcPlayer).AddRowWithData("[" & idNumber.ToString & "]", "", "exe(346,57," & idNumber.ToString & ",TARGETREGIMEID)", "<LOCALTEMPTEXT>", "1", "1", "", "0", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
                If addMinorInPeace = True Or addMinorInWar = True Then
                    game.Data.StringListObj(StratCardsProcPlayer).AddRowWithData("[" & idNumber.ToString & "]", "", "exe(346,57," & idNumber.ToString & ",TARGETREGIMEID)", "<LOCALTEMPTEXT>", "1", "1", "", "0", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

                If addUnitFeat = True Then
                    game.Data.StringListObj(StratCardsProcPlayer).AddRowWithData("[" & idNumber.ToString & "]", "", "exe(346,57," & idNumber.ToString & ",TARGETCHARID)", "<LOCALTEMPTEXT>", "1", "1", "", "0", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    'the rest will be automatic
                End If

                If addDir = True Or addTraitorPool = True Then
                    game.Data.StringListObj(StratCardsProcPlayer).AddRowWithData("[" & idNumber.ToString & "]", "", "exe(346,57," & idNumber.ToString & ",HISID)", "<LOCALTEMPTEXT>", "1", "1", "", "0", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    'the rest will be automatic
                End If

                '------Create the description
                MintRegime = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 5)))
                ' The regime name used in the description is looked up by the value in column 5.
                Dim mStringBase As String = game.Data.StringListObj(RegimeBaseFormulaID).GetData(0, MintRegime, 1)

                ' Column 38 is the same political value as tempPolitical, and it selects the
                ' category name shown in the text.
                mintOutput = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 38)))
                Dim tempimportance As Integer = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 39)))
                MintUnit = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 11)))
                mintCharID = CInt(Val(game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 12)))

                Dim description As String = ""

                If tempPolitical >= 1 Then
                    description &= "This Political Stratagem belongs to the '" & (Helper_GetSystemName2(mintOutput)) & "' Category." & vbNewLine
                    ' Column 39 gives the rarity: 1 or less is common, 2 to 4 rise in rarity, and
                    ' anything above 4 counts as legendary.
                    If tempimportance <= 1 Then
                        description &= "Its a COMMON Stratagem to find in a Political Stratagem Pack."
                    ElseIf tempimportance = 2 Then
                        description &= "Its a UNCOMMON Stratagem to find in a Political Stratagem Pack."
                    ElseIf tempimportance = 3 Then
                        description &= "Its a RARE Stratagem to find in a Political Stratagem Pack."
                    ElseIf tempimportance = 4 Then
                        description &= "Its a VERY RARE Stratagem to find in a Political Stratagem Pack."
                    Else
                        description &= "Its a LEGENDARY Stratagem to find in a Political Stratagem Pack."
                    End If

                    If MintRegime > 0 Then
                        description &= vbNewLine & "It is normally executed by the Director of the " & mStringBase & "."
                    End If
                ElseIf MintUnit >= 1 Then
                    ' Non-political cards get a type line only for IDs 981-986 and 991-993; other
                    ' IDs add no text here.
                    If idNumber >= 981 And idNumber <= 986 Then
                        description &= "This is an Interior Politics Stratagem that allows Conversions between PP, Word Score and Virtus."
                        If MintRegime > 0 Then
                            description &= vbNewLine & "It is normally executed by the Director of the " & mStringBase & "."
                        End If
                    ElseIf idNumber >= 991 And idNumber < 994 Then
                        description &= "This is Negative Fate Stratagem that allows sacrificing Virtus to gain Fate Points."

                    End If
                End If

                ' Unit feat text comes from the unit feat list, using columns 2 and 12 of the row
                ' selected by the column 37 index.
                If (addDir = True Or addTraitorPool = True) AndAlso tempPerfectHarmonyOrig > 0 Then
                    Dim tempFeatTitle As String = game.Data.StringListObj(UnitFeatsStrID).GetData(0, tempPerfectHarmonyOrig, 2)
                    Dim tempFeatEffect As String = game.Data.StringListObj(UnitFeatsStrID).GetData(0, tempPerfectHarmonyOrig, 12)
                    description &= vbNewLine & "Will provide you with the Unit Feat: '" & tempFeatTitle & "' that does the following:" & vbNewLine & tempFeatEffect & vbNewLine
                End If

                ' Leader feat text comes from the power list instead, using columns 1 and 2.
                If addUnitFeat = True AndAlso tempPerfectHarmonyOrig > 0 Then
                    Dim tempFeatTitle As String = game.Data.StringListObj(PowerListStringlistID).GetData(0, tempPerfectHarmonyOrig, 1)
                    Dim tempFeatEffect As String = game.Data.StringListObj(PowerListStringlistID).GetData(0, tempPerfectHarmonyOrig, 2)
                    description &= vbNewLine & "Will provide you with the Leader Feat: '" & tempFeatTitle & "' that does the following:" & vbNewLine & tempFeatEffect & vbNewLine
                End If


                Dim effectText As String
                ' Regime 1's ID is used as the source. When the returned text has more than one
                ' character, it is placed before the description under an EFFECT heading, and the
                ' earlier text follows under TYPE AND CONDITIONS.
                effectText = CheckRepublicaCard_Execute(2, idNumber, game.Data.RegimeObj(1).ID, True, False, False, True)
                If effectText.Length > 1 Then
                    description = "EFFECT" & vbNewLine & effectText & vbNewLine & vbNewLine & "TYPE AND CONDITIONS" & vbNewLine & description
                End If

                ' The finished description is stored in column 8 of the deck row.
                game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 8) = description
                game.Data.StringListObj(StratCardsDeckStringlistID).Data(xx, 16) = "0" 'makes it repeatable


                'Do the target logic
                CheckRepublicaCard_Execute(2, idNumber, game.Data.RegimeObj(1).ID, True, False, False, False)
                ' The preceding Execute call differs from the earlier one only in its last
                ' argument, and its result is discarded. The target logic call follows it.
                CheckRepublicaCard_TargetLogicIF(2, idNumber, 1, True)

                ' Any text left in localTempText after these calls becomes an extra requirement
                ' row for the card, with that text as the requirement description.
                If game.EventRelatedObj.localTempText.Length > 1 Then
                    game.Data.StringListObj(ArtilleryStringlistID).AddRowWithData("[" & idNumber.ToString & "]", "", "", "", game.EventRelatedObj.localTempText)
                End If

            End If
        Next

    End Sub

End Class
