' Builds a leader portrait of size w by h for the character charId from that character's fields in
' the SE_Data string lists. It first settles the regime, the uniform kind and the rank. It then
' turns the character's age into graying strengths for beard, hair and overlays, decides
' accessories and colour tints, and stacks up to fifteen image layers plus a uniform onto a 200 by
' 280 working canvas, which is finally scaled to w by h. A character whose text field names a
' ready image skips the layering, and that file is scaled instead. Choices come from System.Random
' instances with fixed seeds built from charId, GameID or the personality value, so repeated calls
' in one game make the same choices; afterwards a relation bar, seniority badge, change number and
' regime symbol may be drawn on top.
Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Web
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Each path that reaches the end returns a newly created Bitmap, which belongs to the caller.
    ''' When isRegId is positive, it replaces the regime derived from the character's own data.
    ''' relChange has three roles: it is the signed change printed beside the relation bar, it is
    ''' the bar value for characters of other regimes, and at -999 it requests a black background
    ''' under the layers.
    ''' </summary>
    Public Function DrawLeaderPortrait_NewGfx(ByVal charId As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal showRelation As Boolean = False, Optional ByVal relChange As Integer = 0, Optional ByVal isPeoplePortraitGroup As Integer = -1, Optional ByVal isPeopleId As Integer = -1, Optional ByVal isPeopleType As Integer = -1, Optional ByVal isRegId As Integer = -1, Optional ByVal isAllowHair As Integer = -1, Optional ByVal isUniformEventPic As Integer = -1, Optional ByVal sfNr As Integer = -1, Optional ByVal transBG As Boolean = False, Optional ByVal neverNewGfx As Boolean = False) As System.Drawing.Bitmap

        Dim plId, plFaction, plPersonality, plHair, plAgeGroup, facSymbol, plJoinedRound, facRegID, plLeaderOffice, plEvilGood, plVarUniform As Integer
        Dim plDomidx, plPortraitGroup, plBirthRound, plAge, facSymType As Integer
        Dim grayVal, grayAlIns As Single
        Dim imgPath As String
        Dim portraitFlag As Integer
        Dim rec, recScV As System.Drawing.Rectangle
        Dim drawAlternatePortrait As Boolean
        Dim basePortrait As System.Drawing.Bitmap = Nothing
        Dim portrait As System.Drawing.Bitmap = Nothing
        Dim tmpBitmap As System.Drawing.Bitmap
        Dim gBase As Graphics = Nothing
        Dim g As Graphics = Nothing
        Dim fs As FileStream = Nothing
        Dim i, i2 As Integer
        Dim tmpNr, tmpNr2 As Integer
        Dim foundFirstSeLine As Boolean
        Dim alreadyGray As Boolean
        Dim cacheExisting As Integer
        Dim cacheUsed As Boolean

        Dim strlSeDa As String = "SE_Data"
        ' Each SE_Data list id is resolved once to an index into game.Data.StringListObj, so the
        ' field reads below can use that index directly.
        Dim strlSeLeaders As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(strlSeDa, 200, 0, 0))
        Dim strlSeChars As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(strlSeDa, 196, 0, 0))
        Dim strlRegimes As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(strlSeDa, 143, 0, 0))
        Dim strlSeTraits As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(strlSeDa, 310, 0, 0))
        Dim strlSeFacSym As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(strlSeDa, 306, 0, 0))
        Dim strListWorld As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(strlSeDa, 210, 0, 0))
        Dim strlSeSettings As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(strlSeDa, 156, 0, 0))

        Dim useCaching As Boolean = False
        Dim portraitRand As New System.Random(charId * 442)

        Dim recText As Coordinate
        ' Character fields are stored as text and converted through Val and then CInt, so an empty
        ' or non-numeric field becomes 0. That 0 is what the later checks on plId ranges, office
        ' codes and personality above 0 see for missing data.
        plId = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 6)))
        plFaction = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 8)))
        Dim leaderCharacterText As String = game.Data.StringListObj(strlSeChars).GetData(0, charId, 12)
        plPersonality = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 13)))
        plHair = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 20)))
        plAgeGroup = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 27)))
        plJoinedRound = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 15)))
        plLeaderOffice = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 63)))
        plPortraitGroup = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 34)))
        plVarUniform = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 78)))
        plEvilGood = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 79)))
        Dim plSeniorityAll As Integer = 0
        ' Column 83 is read only when the Designer value is 220 or higher. Otherwise
        ' plSeniorityAll stays 0, which later suppresses the "# n" seniority badge beside the
        ' relation bar.
        If CInt(Val(game.Data.Designer)) >= 220 Then
            plSeniorityAll = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 83)))
        End If
        ' plUnitOrg holds the uniform file stored for this character. The same column is
        ' overwritten with the newly chosen uniform file when a uniform is drawn, so a reserve
        ' leader keeps showing its last recorded uniform.
        Dim plUnitOrg As String = game.Data.StringListObj(strlSeChars).GetData(0, charId, 80)

        drawAlternatePortrait = False
        Dim factionHasUniform As Boolean = False
        Dim customFactionColor As System.Drawing.Color
        Dim useRealPortraits As Boolean = False

        ' useRealPortraits matters only to the feudal uniform branch further down, and only when
        ' the regime type is 1.
        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            useRealPortraits = True
        End If
        cacheExisting = -1
        cacheUsed = False

        ' The seCache arrays are shared by every call on this class. A change of GameID disposes
        ' every cached bitmap up to seCacheMax and marks each slot free (leader id 0), so no
        ' portrait from another game is reused.
        If Not seCacheGameID = game.Data.GameID Then
            seCacheGameID = game.Data.GameID
            For i = 0 To seCacheMax
                If Not IsNothing(seCacheBitmap(i)) Then
                    seCacheBitmap(i).Dispose()
                    seCacheBitmap(i) = Nothing
                End If
                seCacheLeaderId(i) = 0
            Next
            seCacheCounter = -1
        End If
        ' Entries created more than five rounds ago are released. For example, in round 20 an
        ' entry made in round 14 is freed while one made in round 15 stays. Only slots up to
        ' seCacheCounter, the highest slot written since the last reset, are scanned.
        For i = 0 To seCacheCounter
            If seCacheLeaderId(i) > 0 Then
                If seCacheCreation(i) < game.Data.Round - 5 Then
                    If Not IsNothing(seCacheBitmap(i)) Then
                        seCacheBitmap(i).Dispose()
                        seCacheBitmap(i) = Nothing
                    End If
                    seCacheLeaderId(i) = 0
                End If
            End If
        Next

        If useCaching Then
            For i = 0 To seCacheCounter
                If seCacheLeaderId(i) = charId Then
                    If seCacheJobType(i) = plId And seCacheFaction(i) = plPersonality Then
                        If Not IsNothing(seCacheBitmap(i)) Then
                            If seCacheBitmap(i).Width >= w And seCacheBitmap(i).Height >= h Then
                                cacheExisting = i
                                cacheUsed = True
                                Exit For
                            Else
                                cacheUsed = False
                            End If
                        Else
                            cacheUsed = False
                        End If
                    Else
                        cacheUsed = False
                    End If
                End If
            Next
            If cacheUsed Then
                seCacheLastUsage(cacheExisting) = game.Data.Round
                basePortrait = New Bitmap(w, h, PixelFormat.Format32bppPArgb)
                basePortrait.SetResolution(DPIx, DPIy)
                gBase = Graphics.FromImage(basePortrait)
                If w = seCacheBitmap(cacheExisting).Width And h = seCacheBitmap(cacheExisting).Height Then
                    DrawSimple(gBase, seCacheBitmap(cacheExisting), 0, 0)
                Else
                    DrawScaled(gBase, seCacheBitmap(cacheExisting), 0, 0, w, h, True)
                End If
                gBase.Dispose()
                gBase = Nothing
                drawAlternatePortrait = True
            Else
                For i = 0 To seCacheCounter
                    If seCacheLeaderId(i) = charId Then
                        If Not IsNothing(seCacheBitmap(i)) Then
                            seCacheBitmap(i).Dispose()
                            seCacheBitmap(i) = Nothing
                        End If
                        seCacheLeaderId(i) = 0
                    End If
                Next
                If cacheExisting = -1 Then
                    For i = 0 To seCacheMax
                        If seCacheLeaderId(i) < 1 Then
                            cacheExisting = i
                            Exit For
                        End If
                    Next
                End If
                If cacheExisting = -1 Then
                    tmpNr = 9999
                    tmpNr2 = -1
                    For i = 0 To seCacheMax
                        If seCacheLastUsage(i) < tmpNr Then
                            tmpNr = seCacheLastUsage(i)
                            tmpNr2 = i
                        End If
                    Next

                    If tmpNr < 9999 Then
                        cacheExisting = tmpNr2
                        seCacheLeaderId(tmpNr2) = 0
                        If Not IsNothing(seCacheBitmap(tmpNr2)) Then
                            seCacheBitmap(tmpNr2).Dispose()
                            seCacheBitmap(tmpNr2) = Nothing
                        End If
                    End If
                End If
            End If
        End If

        ' portraitImgPath (column 64) is handed to GetRandomUniformFile together with the uniform
        ' code and the other selection values.
        Dim portraitImgPath As String = game.Data.StringListObj(strlSeChars).GetData(0, charId, 64)
        plDomidx = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 5)))
        ' The regime comes from the domain index in column 5, unless isRegId is positive, in which
        ' case that id is looked up instead.
        facRegID = game.HandyFunctionsObj.GetRegimeByID(plDomidx)
        If isRegId > 0 Then
            facRegID = game.HandyFunctionsObj.GetRegimeByID(isRegId)
        End If

        Dim reserveLeader As Boolean = False
        ' When neither lookup finds a regime, the domain index in column 26 is tried and the
        ' character is flagged as a reserve leader even if that lookup also fails. In that last
        ' case game.Data.Turn replaces -1, so the RegimeObj(facRegID) reads below receive the
        ' player's own regime.
        If facRegID = -1 Then
            plDomidx = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 26)))
            facRegID = game.HandyFunctionsObj.GetRegimeByID(plDomidx)
            reserveLeader = True
            If facRegID = -1 Then
                facRegID = game.Data.Turn
            End If
        End If
        ' The faction symbol comes from the regimes list row for plDomidx, and its symbol type
        ' from the faction symbol list. facSymType drives both the uniform kind and
        ' factionUniformId below, and a value of 4 also rules out a hat.
        facSymbol = CInt(Val(game.Data.StringListObj(strlRegimes).GetData(0, plDomidx, 2)))
        facSymType = CInt(Val(game.Data.StringListObj(strlSeFacSym).GetData(0, facSymbol, 1)))

        ' regimeType defaults to 2 and is replaced by the regimes list entry for the chosen
        ' regime's id. Type 1 turns office 11 into army uniforms and opens the feudal uniform
        ' path.
        Dim regimeType As Integer = 2
        If facRegID > -1 Then
            regimeType = CInt(Val(game.Data.StringListObj(strlRegimes).GetData(0, game.Data.RegimeObj(facRegID).id, 1)))
        End If
        Dim isMage As Boolean = False
        ' isMage depends only on column 15 being 1. It changes the age compression, beard and hair
        ' aging, glasses and monocle chances, the damping of attitudeTemp and several opacity
        ' tiers.
        If plJoinedRound = 1 Then
            isMage = True
        End If

        plAgeGroup = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 27)))

        ' uniformType is settled by a chain of checks in which each later match overrides earlier
        ' ones. plId 2 to 4 gives army and 5 to 11 gives manager. A symbol type above 99, an age
        ' group above 0 or plId 12 then force private, and regime type 1 with plId 11 forces army
        ' again. For example, plId 11 with age group 0 under a type 1 regime with symbol type 150
        ' goes manager, then private, then army.
        Dim uniformType As String = "private"
        If plId = 2 Or plId = 3 Or plId = 4 Then
            uniformType = "army"
        End If

        If plId >= 5 And plId <= 11 Then
            uniformType = "manager"
        End If

        If facSymType > 99 Then
            uniformType = "private"
        End If
        If plAgeGroup > 0 Then
            uniformType = "private"
        End If

        If plId = 12 Then
            uniformType = "private"
        End If

        If regimeType = 1 And plId = 11 Then
            uniformType = "army"
        End If

        ' factionUniformId starts as the symbol type itself. Types 107 and 201 are remapped to 4
        ' and 2 with army uniforms, and 104, 106 and 109 all map to 202 without changing
        ' uniformType.
        Dim factionUniformId As Integer = 0
        If facSymType > 0 Then
            factionUniformId = facSymType
        End If

        If facSymType = 107 Then
            factionUniformId = 4
            uniformType = "army"
        End If

        If facSymType = 201 Then
            factionUniformId = 2
            uniformType = "army"
        End If

        If facSymType = 106 Then
            factionUniformId = 202
        End If
        If facSymType = 104 Then
            factionUniformId = 202
        End If
        If facSymType = 109 Then
            factionUniformId = 202
        End If

        ' nUniform is seeded from charId, so the draw is stable per character and is taken even
        ' when plFaction is not 1. For characters of other regimes, 40 of 100 draws turn a
        ' plFaction 1 character into army uniform 301. For the player's own regime the chance is
        ' 60 of 100, but it applies only while the character would otherwise wear private clothes.
        Dim nUniform As New System.Random(charId * 230)
        If Not facRegID = game.Data.Turn Then
            If nUniform.Next(0, 100) < 40 Then
                If plFaction = 1 Then
                    factionUniformId = 301
                    uniformType = "army"
                End If
            End If
        Else
            If nUniform.Next(0, 100) < 60 Then
                If uniformType = "private" And plFaction = 1 Then
                    factionUniformId = 301
                    uniformType = "army"
                End If
            End If
        End If

        ' The feudal path applies only for regime type 1 with political portraits enabled, a
        ' positive real faction in the personality row and a positive feudalLevel for the domain.
        ' It switches to army uniforms and sets factionHasUniform, so the uniform is later tinted
        ' with customFactionColor. It also replaces the rank that would come from seniority.
        If regimeType = 1 And useRealPortraits Then
            Dim plRealFaction As Integer = CInt(Val(game.Data.StringListObj(strlSeLeaders).GetData(0, plPersonality, 16)))
            If plRealFaction > 0 Then
                Dim feudalLevel As Integer = CInt(Val(game.Data.StringListObj(strListWorld).GetData2(0, plDomidx, 1, "feudalLevel", 2)))
                If feudalLevel > 0 Then
                    uniformType = "army"
                    ' The seed mixes the personality value with GameID using floating division;
                    ' for example, personality 3 and GameID 1000 give CInt(3 + 242 + 2 * 3) = 251.
                    ' The first draw picks style 2 when it is 0 to 33, which is 34 of 100 values.
                    ' Otherwise a second draw picks 3 at 50 or above and 4 below.
                    Dim nUnitStyle As New System.Random(CInt(plPersonality + 242 + game.Data.GameID / 500 * plPersonality))
                    If nUnitStyle.Next(0, 100) <= 33 Then
                        factionUniformId = 2
                    Else
                        If nUnitStyle.Next(0, 100) >= 50 Then
                            factionUniformId = 3
                        Else
                            factionUniformId = 4
                        End If
                    End If
                    factionHasUniform = True

                    ' The faction colour comes from columns 7 to 9 of the personality row, the
                    ' same columns used for the secondary tint of the player's own characters, and
                    ' is fully opaque.
                    Dim rlR As Integer = CInt(Val(TGame.Data.StringListObj(strlSeLeaders).GetData(0, plPersonality, 7)))
                    Dim rlG As Integer = CInt(Val(TGame.Data.StringListObj(strlSeLeaders).GetData(0, plPersonality, 8)))
                    Dim rlB As Integer = CInt(Val(TGame.Data.StringListObj(strlSeLeaders).GetData(0, plPersonality, 9)))
                    customFactionColor = System.Drawing.Color.FromArgb(255, rlR, rlG, rlB)
                End If
            End If
        End If

        ' Maps uniformType to the numeric code handed to the uniform picker. Codes of 9011 or
        ' above (private, manager) later make the picker receive charId instead of the domain
        ' index. Any other text leaves rX at 0.
        Dim rX As Integer = 0 ' for compiler warning
        Dim valX As Integer
        If uniformType = "army" Then
            rX = 9001
        End If
        If uniformType = "airforce" Then
            rX = 9002
        End If
        If uniformType = "navy" Then
            rX = 9003
        End If
        If uniformType = "private" Then
            rX = 9011
        End If
        If uniformType = "manager" Then
            rX = 9012
        End If

        Dim uniformRankImportance As Integer = 2
        Dim uniformCharacterSeniority As Integer
        ' The character's seniority ranking within its regime is bucketed into rank importance: up
        ' to 40 gives 1, up to 70 gives 2, up to 90 gives 3, and anything above gives 4.
        uniformCharacterSeniority = game.EventRelatedObj.Helper_GetCharacterSeniorityRanking(game.Data.RegimeObj(facRegID).id, charId, 0)

        If uniformCharacterSeniority <= 40 Then
            uniformRankImportance = 1
        ElseIf uniformCharacterSeniority <= 70 Then
            uniformRankImportance = 2
        ElseIf uniformCharacterSeniority <= 90 Then
            uniformRankImportance = 3
        Else
            uniformRankImportance = 4
        End If

        ' For feudal uniforms, rank ignores seniority. It is feudalLevel capped at 3, plus one if
        ' this character is the personality row's leader in column 6, so feudalLevel 5 for that
        ' leader gives 4.
        If factionHasUniform Then
            valX = CInt(Val(game.Data.StringListObj(strlSeLeaders).GetData(0, plPersonality, 6)))
            Dim vLevel As Integer = CInt(Val(game.Data.StringListObj(strListWorld).GetData2(0, plDomidx, 1, "feudalLevel", 2)))

            uniformRankImportance = System.Math.Min(3, vLevel)
            If charId = valX Then
                uniformRankImportance += 1
            End If
        End If
        ' Characters with plId 11 get a rank from a generator seeded with charId. Draws 0 to 40
        ' give 4, 41 to 80 give 3 and 81 to 90 give 2. Draws 91 to 99 switch the character to
        ' private clothes with code 9011, overriding any earlier choice, the feudal one included.
        If plId = 11 Then
            Dim nOffice As New System.Random(charId)
            tmpNr = nOffice.Next(0, 100)
            If tmpNr <= 40 Then
                uniformRankImportance = 4
            ElseIf tmpNr <= 80 Then
                uniformRankImportance = 3
            ElseIf tmpNr <= 90 Then
                uniformRankImportance = 2
            Else
                uniformType = "private"
                rX = 9011
            End If
        End If

        plBirthRound = CInt(Val(game.Data.StringListObj(strlSeChars).GetData(0, charId, 16)))
        ' plAge is the number of rounds since the birth round in column 16.
        plAge = game.Data.Round - plBirthRound

        ' Ages above 108 are compressed for non-mages. The first 108 count fully. The next five
        ' bands of 30 count at 1/1.6, 1/1.4, 1/1.2, 1/1.1 and 1/1.05, each rounded with CInt, and
        ' anything beyond those bands counts fully. For example, plAge 150 keeps 108, turns the
        ' next 30 into 19 and the remaining 12 into 9, giving 136.
        If Not isMage Then
            Dim charAge As Integer = plAge
            Dim charExtraAge As Integer = 0
            If charAge > 108 Then
                charExtraAge = 108
                charAge -= 108
                If charAge > 0 Then
                    tmpNr = System.Math.Min(30, charAge)
                    charAge -= tmpNr
                    tmpNr2 = CInt(tmpNr / 1.6)
                    charExtraAge += tmpNr2
                End If
                If charAge > 0 Then
                    tmpNr = System.Math.Min(30, charAge)
                    charAge -= tmpNr
                    tmpNr2 = CInt(tmpNr / 1.4)
                    charExtraAge += tmpNr2
                End If
                If charAge > 0 Then
                    tmpNr = System.Math.Min(30, charAge)
                    charAge -= tmpNr
                    tmpNr2 = CInt(tmpNr / 1.2)
                    charExtraAge += tmpNr2
                End If
                If charAge > 0 Then
                    tmpNr = System.Math.Min(30, charAge)
                    charAge -= tmpNr
                    tmpNr2 = CInt(tmpNr / 1.1)
                    charExtraAge += tmpNr2
                End If
                If charAge > 0 Then
                    tmpNr = System.Math.Min(30, charAge)
                    charAge -= tmpNr
                    tmpNr2 = CInt(tmpNr / 1.05)
                    charExtraAge += tmpNr2
                End If
                charExtraAge += charAge
                plAge = charExtraAge
            End If
        End If

        ' Every aging formula below works on this group index. Math.Floor on the floating quotient
        ' truncates, so 136 gives 22 rather than the 23 that CInt alone would round to.
        Dim characterAgeGroup As Integer = CInt(Math.Floor(plAge / 6))

        Dim beardType As Integer
        Dim beardRand As System.Random

        ' beardRand is seeded from charId, GameID divided by charId (1 is substituted when charId
        ' is 0, so the divisor is never zero) and 1224. The beard type, leader age threshold,
        ' attitude scale, hat, glasses and monocle all come from this one generator in a fixed
        ' order. Adding, removing or reordering a draw therefore changes every later outcome for
        ' every character.
        beardRand = New System.Random(charId + CInt(game.Data.GameID / If(charId = 0, 1, charId)) + 1224)
        ' colorRand, seeded from charId plus GameID, feeds only the colour roll and opacity
        ' choices, so those stay independent of the beardRand sequence.
        Dim colorRand As New System.Random(charId + game.Data.GameID + 505)

        foundFirstSeLine = False
        alreadyGray = False

        ' The upper bound of the beard draw depends on the Designer value: 0 to 139 from 226 on, 0
        ' to 179 before. The type 7000 layer is later drawn only when beardType is at most
        ' characterAgeGroup, so beardType acts as the age group at which that layer appears.
        If CInt(Val(game.Data.Designer)) >= 226 Then
            beardType = beardRand.Next(0, 140)
        Else
            beardType = beardRand.Next(0, 180)
        End If

        ' One further draw sets beardType to 10 in 10 of 100 cases. Otherwise a second draw above
        ' 50 (49 of 100 values) sets 999, which keeps the type 7000 layer off unless the age group
        ' reaches 999.
        If beardRand.Next(0, 100) < 10 Then
            beardType = 10
        Else
            If beardRand.Next(0, 100) > 50 Then
                beardType = 999
            End If
        End If

        Dim attitudeTemp As Single = 0
        Dim humanBaseHair As Single = 0
        Dim beardMod As Single = 0
        Dim hairMod As Single

        ' minAgeLeader (41 to 56) is the age group from which humanBaseHair begins. It grows by
        ' 1/12 per group beyond that and is capped at 1; for example, threshold 45 and group 51
        ' give 0.5. humanBaseHair later pulls the three layer opacities toward a common higher
        ' value and grays the type 6000 layer.
        Dim minAgeLeader As Integer = beardRand.Next(41, 57)

        If characterAgeGroup > minAgeLeader Then
            humanBaseHair = (characterAgeGroup - minAgeLeader) / 12
        End If

        ' This first aging curve is later copied into hairMod. It is 9 minus the square root of
        ' (81 - group), less 1, floored at 0 and divided by 30. Linear terms are added above
        ' groups 29, 41, 55 and 67, plus a ramp of up to 0.2 between groups 25 and 45. For group
        ' 40: 9 - sqrt(41) - 1 = 1.597, and /30 = 0.053; adding 11/160 = 0.069 and 0.2 * 15/20 =
        ' 0.15 gives 0.272.
        beardMod = 9 - System.Math.Pow(System.Math.Max(0, 81 - characterAgeGroup), 0.5)
        beardMod -= 1
        If beardMod < 0 Then
            beardMod = 0
        End If
        beardMod = beardMod / 30
        If characterAgeGroup > 29 Then
            beardMod += ((characterAgeGroup - 29) / 160)
        End If
        If characterAgeGroup > 41 Then
            beardMod += ((characterAgeGroup - 41) / 220)
        End If
        If characterAgeGroup > 55 Then
            beardMod += ((characterAgeGroup - 55) / 200)
        End If
        If characterAgeGroup > 67 Then
            beardMod += ((characterAgeGroup - 67) / 180)
        End If

        If characterAgeGroup > 25 Then
            beardMod += (0.2 * (Math.Min(20, characterAgeGroup - 25) / 20))
        End If

        ' Above 0.4 only half of the excess counts (0.6 becomes 0.5), before the clamp to 0..1.
        If beardMod > 0.4 Then
            beardMod = 0.4 + ((beardMod - 0.4) * 0.5)
        End If

        If beardMod < 0 Then
            beardMod = 0
        End If
        If beardMod > 1 Then
            beardMod = 1
        End If
        If humanBaseHair > 1 Then
            humanBaseHair = 1
        End If
        ' The curve moves into hairMod and beardMod restarts at 0. beardMod therefore stays 0, and
        ' the facial hair layer is skipped, unless the age group is above 50.
        hairMod = beardMod
        beardMod = 0

        ' Above group 50, beard strength is (group - 50) / 80, softened by knees at 0.5, 0.55, 0.6
        ' and 0.65 and capped at 0.7. It is then raised by 15 percent for non-mages and capped at
        ' 0.8, and hairMod takes the same value. Group 90 gives 0.5, then 0.575 for a non-mage.
        If characterAgeGroup > 50 Then
            beardMod = (characterAgeGroup - 50) / 80
            If beardMod > 0.5 Then
                beardMod = 0.5 + ((beardMod - 0.5) * 0.8)
            End If
            If beardMod > 0.55 Then
                beardMod = 0.55 + ((beardMod - 0.55) * 0.7)
            End If
            If beardMod > 0.6 Then
                beardMod = 0.6 + ((beardMod - 0.6) * 0.6)
            End If
            If beardMod > 0.65 Then
                beardMod = 0.65 + ((beardMod - 0.65) * 0.5)
            End If
            If beardMod > 0.7 Then
                beardMod = 0.7
            End If

            If Not isMage Then
                beardMod = beardMod * 1.15
            End If
            If beardMod > 0.8 Then
                beardMod = 0.8
            End If
            hairMod = beardMod
        End If

        ' Above group 60, hairMod is recomputed from scratch, replacing the value just copied. It
        ' is (group - 60) / 70 * 0.66, times 1.2 for non-mages, plus extra terms above 90, 105 and
        ' 120, softened by knees at 0.65, 0.75, 0.85 and 0.95 and capped at 1. Group 90 for a
        ' non-mage gives 30/70 * 0.66 * 1.2 = 0.339, lower than the 0.575 it held a moment before.
        If characterAgeGroup > 60 Then
            hairMod = (characterAgeGroup - 60) / 70
            hairMod = hairMod * 0.66
            If Not isMage Then
                hairMod = hairMod * 1.2
            End If
            If characterAgeGroup > 90 Then
                hairMod += ((characterAgeGroup - 90) / 150)
            End If
            If characterAgeGroup > 105 Then
                hairMod += ((characterAgeGroup - 105) / 120)
            End If
            If characterAgeGroup > 120 Then
                hairMod += ((characterAgeGroup - 120) / 90)
            End If

            If hairMod > 0.65 Then
                hairMod = 0.65 + ((hairMod - 0.65) * 0.8)
            End If
            If hairMod > 0.75 Then
                hairMod = 0.75 + ((hairMod - 0.75) * 0.7)
            End If
            If hairMod > 0.85 Then
                hairMod = 0.85 + ((hairMod - 0.85) * 0.6)
            End If
            If hairMod > 0.95 Then
                hairMod = 0.95 + ((hairMod - 0.95) * 0.6)
            End If
            If hairMod > 1 Then
                hairMod = 1
            End If
        End If

        ' attitudeTemp is the opacity of the first type 4500 layer. It ramps from 0 at group 21 to
        ' 1 above 55, is scaled by a random 80 to 124 percent and divided by 1.5. It is then
        ' capped at 0.6 + group/500 and raised by beardMod and, for office 3, by up to 0.25.
        If characterAgeGroup > 21 Then
            attitudeTemp = 0
            If characterAgeGroup > 55 Then
                attitudeTemp = 1
            Else
                attitudeTemp = (characterAgeGroup - 21) / 32
            End If
            attitudeTemp = attitudeTemp * beardRand.Next(80, 125) / 100
        Else
            ' Young characters also take one draw from beardRand here, even though the value is
            ' discarded. Both branches therefore consume one draw, and the later hat, glasses and
            ' monocle draws sit at the same sequence position for every age.
            tmpNr = beardRand.Next(60, 125)
        End If

        attitudeTemp /= 1.5

        If attitudeTemp > (0.6 + (characterAgeGroup / 500)) Then
            attitudeTemp = (0.6 + (characterAgeGroup / 500))
        End If
        attitudeTemp += beardMod

        If plLeaderOffice = 3 Then
            attitudeTemp += Math.Min(0.25, System.Math.Max(0, characterAgeGroup - 18) / 50)
        End If
        ' The result is damped for younger characters: multiplied by group/70 below 70 for
        ' non-mages, or by group/60 below 60 for mages, then capped at 1. Example for group 40
        ' with a random 100 percent and office 3: 19/32 = 0.594, /1.5 = 0.396, + 0.25 = 0.646, and
        ' times 40/70 = 0.369.
        If Not isMage Then
            If characterAgeGroup < 70 Then
                attitudeTemp = attitudeTemp * characterAgeGroup / 70
            End If
        Else
            If characterAgeGroup < 60 Then
                attitudeTemp = attitudeTemp * characterAgeGroup / 60
            End If
        End If

        If attitudeTemp > 1 Then
            attitudeTemp = 1
        End If

        ' A hat is drawn for 10 of 100 beardRand draws. Symbol type 4, a "_long" type 6000 image
        ' or a uniform file marked "_nohat" each remove it.
        Dim leaderHasHat As Boolean = False
        If beardRand.Next(0, 100) < 10 Then
            leaderHasHat = True
        End If
        If facSymType = 4 Then
            leaderHasHat = False
        End If

        ' leaderGlassesMin is the age group from which the type 6000 and 6100 layers stop being
        ' drawn: 0 removes them from group 0 on, and 999 keeps them. This first draw is kept only
        ' for mages whose next draws give neither outcome.
        Dim leaderGlassesMin As Integer = beardRand.Next(40, 70)

        ' Non-mages default to 999 and get 0 on a draw above 95 (Designer 211 and later) or above
        ' 90 (earlier). Mages get 0 on a draw above 90, and otherwise 999 on a second draw above
        ' 15.
        If Not isMage Then
            leaderGlassesMin = 999
            If CInt(Val(game.Data.Designer)) >= 211 Then
                If beardRand.Next(0, 100) > 95 Then
                    leaderGlassesMin = 0
                End If
            Else
                If beardRand.Next(0, 100) > 90 Then
                    leaderGlassesMin = 0
                End If
            End If
        Else
            If isMage Then
                If beardRand.Next(0, 100) > 90 Then
                    leaderGlassesMin = 0
                Else
                    If beardRand.Next(0, 100) > 15 Then
                        leaderGlassesMin = 999
                    End If
                End If
            End If
        End If

        ' Office 9 gives another 40 of 100 chance of 0. From Designer 211 on this applies only to
        ' mages, but the draw is taken in both cases because And evaluates both sides.
        If plLeaderOffice = 9 Then
            If CInt(Val(game.Data.Designer)) >= 211 Then
                If beardRand.Next(0, 100) < 40 And isMage Then
                    leaderGlassesMin = 0
                End If
            Else
                If beardRand.Next(0, 100) < 40 Then
                    leaderGlassesMin = 0
                End If
            End If
        End If

        ' From Designer 226 on, a remaining 999 is replaced by a random age group: 70 to 129 for
        ' mages, 90 to 189 otherwise. The layers then disappear once the character ages past it.
        If CInt(Val(game.Data.Designer)) >= 226 Then
            If isMage Then
                If leaderGlassesMin = 999 Then
                    leaderGlassesMin = beardRand.Next(70, 130)
                End If
            Else
                If leaderGlassesMin = 999 Then
                    leaderGlassesMin = beardRand.Next(90, 190)
                End If
            End If
        End If

        ' strListChars is the character's row index, used by the direct Data(row, column) reads
        ' that supply the layer image paths.
        Dim strListChars As Integer = game.Data.StringListObj(strlSeChars).FindRow(0, charId)
        Dim leaderHasMonocle As Boolean = False
        Dim isFactionLeader As Boolean = False
        ' Mages get the monocle in 21 of 100 cases (draws 0 to 20). It is cancelled when this
        ' office's portrait object has no type 1000 or 2000 files or no type 6200 files, when the
        ' type 6000 image is "_long", or when the type 1000 column already names an image.
        If isMage Then
            tmpNr = beardRand.Next(0, 100)
            If tmpNr <= 20 Then
                leaderHasMonocle = True
            End If
        End If

        ' The graphics index is built lazily, signalled by seNewGfxPortraitCounter still being -1,
        ' before GetPortraitObj and GetUniformObj are called.
        If seNewGfxPortraitCounter = -1 Then
            game.CustomBitmapObj.IndexNewGraphicsPortrait()
        End If
        Dim portraitObj As SeNewGfxPortraitClass = game.CustomBitmapObj.GetPortraitObj(plLeaderOffice)
        Dim maxFacePic As Integer = portraitObj.CountFileType(1000)
        Dim maxGlassesPic As Integer = portraitObj.CountFileType(2000)
        Dim maxRingPic As Integer = portraitObj.CountFileType(6200)
        If maxFacePic < 1 Or maxGlassesPic < 1 Then
            leaderHasMonocle = False
        End If
        If maxRingPic < 1 Then
            leaderHasMonocle = False
        End If

        imgPath = game.Data.StringListObj(strlSeChars).Data(strListChars, 71)
        If InStr(imgPath.ToLower, "_long") > 0 Then
            leaderHasHat = False
        End If

        ' uniformListIndex stays 0 unless the layer 0 image carries a positive uniformstretch
        ' value. It is then the percentage by which the uniform is stretched upward.
        Dim uniformListIndex As Integer = 0

        ' A character text longer than three characters names a finished image under
        ' graphics/shadow/newgfx/portraits. That image is drawn onto a transparent 200 by 280
        ' canvas, copied into basePortrait and scaled like a composed portrait, skipping all layer
        ' and uniform work.
        If leaderCharacterText.Length > 3 Then
            fs = New FileStream(game.AppPath & "graphics/shadow/newgfx/portraits/" & leaderCharacterText, FileMode.Open, FileAccess.Read)
            tmpBitmap = Image.FromStream(fs)
            tmpBitmap.SetResolution(DPIx, DPIy)
            portrait = New Bitmap(200, 280, PixelFormat.Format32bppPArgb)
            portrait.SetResolution(DPIx, DPIy)
            g = Graphics.FromImage(portrait)
            g.Clear(Color.Transparent)

            DrawMod.DrawSimple(g, tmpBitmap, 0, 0)
            fs.Close()
            fs.Dispose()
            fs = Nothing
            tmpBitmap.Dispose()
            tmpBitmap = Nothing
            ' basePortrait receives a copy, so the loading canvas and its Graphics can be disposed
            ' straight away.
            basePortrait = portrait.Clone
            g.Dispose()
            portrait.Dispose()

            portrait = New Bitmap(w, h, PixelFormat.Format32bppPArgb)
            portrait.SetResolution(DPIx, DPIy)
            g = Graphics.FromImage(portrait)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality

            ' Small targets (under 100 wide and under 140 high) take a 180 by 252 crop from (10,
            ' 5). This keeps the 5:7 shape of the canvas while trimming 10 pixels at each side, 5
            ' at the top and 23 at the bottom. Larger targets scale the whole canvas.
            If w < 100 And h < 140 Then
                Dim sourceRecTemp As System.Drawing.Rectangle
                Dim targetRecTemp As System.Drawing.Rectangle
                sourceRecTemp = New System.Drawing.Rectangle(10, 5, 180, 252)
                targetRecTemp = New System.Drawing.Rectangle(0, 0, w, h)
                DrawMod.DrawSimplePart2(g, basePortrait, sourceRecTemp, targetRecTemp)
            Else
                g.DrawImage(basePortrait, 0, 0, w, h)
            End If

            ' Quality settings are reset after scaling, so the bar, text and symbol drawn later on
            ' g use bilinear, unsmoothed rendering. g stays open for those overlays and is
            ' disposed at the end.
            g.InterpolationMode = InterpolationMode.Bilinear
            g.SmoothingMode = SmoothingMode.None
            g.PixelOffsetMode = PixelOffsetMode.Default
        ElseIf Not drawAlternatePortrait Then
            ' In the layered path, basePortrait is the 200 by 280 composition canvas that every
            ' layer and the uniform are drawn onto through gBase at position 0, 0.
            basePortrait = New Bitmap(200, 280, PixelFormat.Format32bppPArgb)
            basePortrait.SetResolution(DPIx, DPIy)
            gBase = Graphics.FromImage(basePortrait)

            gBase.Clear(Color.Transparent)
            Dim portraitBG As Bitmap
            portraitBG = New Bitmap(200, 280, PixelFormat.Format32bppPArgb)
            portraitBG.SetResolution(DPIx, DPIy)
            Dim gBG As Graphics
            gBG = Graphics.FromImage(portraitBG)

            Dim vOffset As Single
            Dim normGray As Single
            Dim vBGred As Single
            Dim vBGgreen As Single
            Dim vBGblue As Single
            Dim vSecRed As Single = 0
            Dim vSecGreen As Single = 0
            Dim vSecBlue As Single = 0
            Dim vOpacity1 As Single
            Dim vOpacity2 As Single
            Dim vOpacity3 As Single

            ' These are the defaults when nothing below overrides them: background tint factors of
            ' 1 and layer opacities of 1, 0.8 and 0.6. The secondary tint starts at 0.
            vBGgreen = 1
            vBGred = 1
            vBGblue = 1
            vOpacity1 = 1
            vOpacity2 = 0.8
            vOpacity3 = 0.6

            ' The secondary tint vSec* comes from the first matching case. plFaction 1 takes the
            ' relation colour from the SE_Trade lists, and relChange -999 paints a black
            ' background instead. A character of another regime uses that regime's colour, and the
            ' player's own character with a personality uses the personality colour.
            If plFaction = 1 Then
                Dim strListLeaderInfo As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 550, 0, 0))
                Dim strListRelation As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))

                Dim secFacLeader As Integer = CInt(Val(game.Data.StringListObj(strListLeaderInfo).GetData2(1, "leader", 2, charId, 0)))
                Dim secRow As Integer = game.Data.StringListObj(strListRelation).FindRow(0, secFacLeader)

                ' The trade colour is read only when the leader's relation row exists and the
                ' Designer value is at least 151; otherwise the tint stays 0.
                If secRow > -1 And CInt(game.Data.Designer) >= 151 Then
                    vSecRed = (Val(game.Data.StringListObj(strListRelation).Data(secRow, 7)) / 255)
                    vSecGreen = (Val(game.Data.StringListObj(strListRelation).Data(secRow, 8)) / 255)
                    vSecBlue = (Val(game.Data.StringListObj(strListRelation).Data(secRow, 9)) / 255)
                End If
            ElseIf relChange = -999 Then
                DrawMod.DrawBlock(gBase, 0, 0, 200, 280, 0, 0, 0, 255)

                relChange = 0
                If facRegID = game.Data.Turn Then
                    cacheExisting = -1
                End If
            ElseIf Not facRegID = game.Data.Turn Then
                If facRegID > -1 Then
                    vSecRed = (game.Data.RegimeObj(facRegID).Red / 255)
                    vSecGreen = (game.Data.RegimeObj(facRegID).Green / 255)
                    vSecBlue = (game.Data.RegimeObj(facRegID).Blue / 255)
                End If
            ElseIf plPersonality > 0 Then
                vSecRed = (Val(game.Data.StringListObj(strlSeLeaders).GetData(0, plPersonality, 7)) / 512) + 0.5
                vSecGreen = (Val(game.Data.StringListObj(strlSeLeaders).GetData(0, plPersonality, 8)) / 512) + 0.5
                vSecBlue = (Val(game.Data.StringListObj(strlSeLeaders).GetData(0, plPersonality, 9)) / 512) + 0.5
                foundFirstSeLine = True
                alreadyGray = True

                If rX = 9001 Then
                    foundFirstSeLine = False
                End If

                ' The character counts as faction leader when column 6 of the personality row
                ' holds its charId, which later selects factionleader.png for the faction layer.
                valX = CInt(Val(game.Data.StringListObj(strlSeLeaders).GetData(0, plPersonality, 6)))
                If valX = charId Then
                    isFactionLeader = True
                End If
            End If

            ' colorRoll, from 1 to 99, picks the opacity tier. For offices 6 and 9, a first draw
            ' above 50 sets 75, a second draw above 50 sets 60, and otherwise the roll is kept.
            ' For office 16, a draw above 33 sets 20, and failing that a second draw above 50 sets
            ' 40.
            Dim colorRoll As Integer = colorRand.Next(1, 100)
            If plLeaderOffice = 6 Then
                If colorRand.Next(1, 100) > 50 Then
                    colorRoll = 75
                Else
                    If colorRand.Next(1, 100) > 50 Then
                        colorRoll = 60
                    End If
                End If
            End If
            If plLeaderOffice = 9 Then
                If colorRand.Next(1, 100) > 50 Then
                    colorRoll = 75
                Else
                    If colorRand.Next(1, 100) > 50 Then
                        colorRoll = 60
                    End If
                End If
            End If

            If plLeaderOffice = 16 Then
                If colorRand.Next(1, 100) > 33 Then
                    colorRoll = 20
                Else
                    If colorRand.Next(1, 100) > 50 Then
                        colorRoll = 40
                    End If
                End If
            End If

            ' Rolls up to 33 keep the opacities high. Rolls up to 66 use medium values, lower for
            ' mages and office 6 but not office 16. Rolls up to 90 use lower values or an office 6
            ' variant, and rolls above 90 use a steep falloff. Each set supplies the red, green
            ' and blue arguments of the tinted layer draws.
            If colorRoll <= 33 Then
                If colorRand.Next(0, 100) > 50 Then
                    vOpacity1 = 0.9
                    vOpacity2 = 0.85
                    vOpacity3 = 0.65
                Else
                    vOpacity1 = 0.9
                    vOpacity2 = 0.8
                    vOpacity3 = 0.7
                End If
            Else
                If colorRoll <= 66 Then
                    If (isMage Or plLeaderOffice = 6) And Not plLeaderOffice = 16 Then
                        vOpacity1 = 0.7
                        vOpacity2 = 0.45
                        vOpacity3 = 0.3
                    Else
                        vOpacity1 = 0.8
                        vOpacity2 = 0.6
                        vOpacity3 = 0.4
                    End If
                Else
                    If colorRoll <= 90 Then
                        If isMage Then
                            vOpacity1 = 0.5
                            vOpacity2 = 0.2
                            vOpacity3 = 0.1
                        Else
                            If plLeaderOffice = 6 And colorRand.Next(0, 100) > 50 Then
                                vOpacity1 = 0.6
                                vOpacity2 = 0.5
                                vOpacity3 = 0.4
                            Else
                                vOpacity1 = 0.75
                                vOpacity2 = 0.65
                                vOpacity3 = 0.55
                            End If
                        End If
                    Else
                        If isMage Then
                            vOpacity1 = 0.75
                            vOpacity2 = 0.4
                            vOpacity3 = 0.15
                        Else
                            vOpacity1 = 0.9
                            vOpacity2 = 0.55
                            vOpacity3 = 0.3
                        End If
                    End If
                End If
            End If
            ' A brightness factor of 70 to 119 percent scales all three opacities; it is narrowed
            ' to 80..99 for roll 1 and set to 50..79 for office 6. Each opacity is then clamped to
            ' 0..1, so 0.9 at 119 percent (1.071) becomes 1.
            valX = colorRand.Next(70, 120)
            If colorRoll = 1 Then
                valX = colorRand.Next(80, 100)
            End If
            If plLeaderOffice = 6 Then
                valX = colorRand.Next(50, 80)
            End If

            vOpacity1 = System.Math.Max(0, System.Math.Min(1, vOpacity1 * valX / 100))
            vOpacity2 = System.Math.Max(0, System.Math.Min(1, vOpacity2 * valX / 100))
            vOpacity3 = System.Math.Max(0, System.Math.Min(1, vOpacity3 * valX / 100))

            ' normGray (0 to 0.29) pulls the three opacities toward their mean, narrowing their
            ' spread, except for roll 1. With 0.8, 0.6 and 0.4 and normGray 0.2, the mean is 0.6
            ' and the values become 0.76, 0.6 and 0.44.
            valX = colorRand.Next(0, 30)
            normGray = valX / 100
            vOffset = (vOpacity1 + vOpacity2 + vOpacity3) / 3
            If colorRoll > 1 Then
                vOpacity1 = vOpacity1 * (1 - normGray) + vOffset * normGray
                vOpacity2 = vOpacity2 * (1 - normGray) + vOffset * normGray
                vOpacity3 = vOpacity3 * (1 - normGray) + vOffset * normGray
            End If
            imgPath = game.Data.StringListObj(strlSeChars).Data(strListChars, 71)
            ' A "_nocoloring" marker in the type 6000 path (column 71) or the type 6200 path
            ' (column 75) sets all three opacities to 1, which passes 0 as each channel argument
            ' to the tinted draws.
            If InStr(imgPath.ToLower, "_nocoloring") > 0 Then
                vOpacity1 = 1
                vOpacity2 = 1
                vOpacity3 = 1
            End If

            imgPath = game.Data.StringListObj(strlSeChars).Data(strListChars, 75)
            If InStr(imgPath.ToLower, "_nocoloring") > 0 Then
                vOpacity1 = 1
                vOpacity2 = 1
                vOpacity3 = 1
            End If

            ' humanBaseHair blends the opacities toward (sum + 5) / 8. That target is at least
            ' 0.625 and above the mean whenever the sum is below 3. For example, 0.8, 0.6 and 0.4
            ' with humanBaseHair 0.5 have a target of 0.85 and become 0.825, 0.725 and 0.625.
            If humanBaseHair > 0 Then
                vOffset = (vOpacity1 + vOpacity2 + vOpacity3 + 5) / 8
                vOpacity1 = vOpacity1 * (1 - humanBaseHair) + vOffset * humanBaseHair
                vOpacity2 = vOpacity2 * (1 - humanBaseHair) + vOffset * humanBaseHair
                vOpacity3 = vOpacity3 * (1 - humanBaseHair) + vOffset * humanBaseHair
            End If
            ' The regime background tint is the regime colour times 1.1 divided by 255, so a
            ' channel of 255 yields 1.1.
            If facRegID > -1 Then
                vBGred = (game.Data.RegimeObj(facRegID).Red * 1.1 / 255)
                vBGgreen = (game.Data.RegimeObj(facRegID).Green * 1.1 / 255)
                vBGblue = (game.Data.RegimeObj(facRegID).Blue * 1.1 / 255)
            End If

            ' grayChar allows the tinted draw of the type 6000 layer. A "_long" type 6000 image
            ' turns it off and also rules out the monocle.
            Dim grayChar As Boolean = True
            imgPath = game.Data.StringListObj(strlSeChars).Data(strListChars, 71)
            If InStr(imgPath.ToLower, "_long") > 0 Then
                leaderHasMonocle = False
                grayChar = False
            End If
            If leaderHasMonocle Then
                imgPath = game.Data.StringListObj(strlSeChars).Data(strListChars, 66)
                If imgPath.Length > 2 Then
                    leaderHasMonocle = False
                End If
            End If

            ' Uniform data is keyed by leader office. The tech and culture levels come from the
            ' world list for the domain, each lowered to the character's own column 78 or 79 value
            ' when that is positive and smaller. These are the same columns read earlier into
            ' plVarUniform and plEvilGood.
            portraitFlag = plLeaderOffice
            Dim uniformDate As Integer = CInt(Val(game.Data.StringListObj(strlSeSettings).GetData(0, 76, 2)))
            Dim targetTechLevel As Integer = CInt(Val(game.Data.StringListObj(strListWorld).GetData2(0, plDomidx, 1, "techLevel", 2)))
            Dim targetCultureLevel As Integer = CInt(Val(game.Data.StringListObj(strListWorld).GetData2(0, plDomidx, 1, "cultureLevel", 2)))
            tmpNr = CInt(Val(game.Data.StringListObj(strlSeChars).Data(strListChars, 78)))
            If tmpNr > 0 And tmpNr < targetTechLevel Then
                targetTechLevel = tmpNr
            End If
            tmpNr = CInt(Val(game.Data.StringListObj(strlSeChars).Data(strListChars, 79)))
            If tmpNr > 0 And tmpNr < targetCultureLevel Then
                targetCultureLevel = tmpNr
            End If
            If seNewGfxPortraitCounter = -1 Then
                game.CustomBitmapObj.IndexNewGraphicsPortrait()
            End If
            ' GetUniformObj may return Nothing. A uniform is picked only when the object has files
            ' (fileCounter above -1) and uniformType is longer than one character.
            Dim uniformObj As SeNewGfxPortraitClass = game.CustomBitmapObj.GetUniformObj(portraitFlag)
            If Not IsNothing(uniformObj) Then
                If uniformObj.fileCounter > -1 And uniformType.Length > 1 Then
                    ' Army-type codes (below 9011) pass the domain index as the picker's value
                    ' argument, while private and manager codes pass charId.
                    valX = plDomidx
                    If rX >= 9011 Then
                        valX = charId
                    End If

                    ' Before the layers, the picker's choice is used only to read flags from the
                    ' file name: "_noglasses" sets beardType to 999, which keeps the type 7000
                    ' layer off, and "_nohat" removes the hat. Both checks require recText.x above
                    ' -1, which indexes fileName.
                    recText = uniformObj.GetRandomUniformFile(rX, portraitImgPath, valX, factionUniformId, targetTechLevel, uniformRankImportance, plEvilGood, targetCultureLevel, uniformDate, False)
                    If recText.x > -1 AndAlso InStr(uniformObj.fileName(recText.x).ToLower, "_noglasses") > 0 Then
                        beardType = 999
                    End If

                    If recText.x > -1 AndAlso InStr(uniformObj.fileName(recText.x).ToLower, "_nohat") > 0 Then
                        leaderHasHat = False
                    End If
                End If
            End If

            Dim layerType As Integer
            Dim stretchVal As Integer
            Dim overlayMod, groupMod, hairLimit, baseBeard, beardDelta As Single

            imgPath = ""
            ' Fifteen passes run in drawing order, each picking a layer type and the character
            ' column holding its image: type 0 from column 65, 1000 from 66, 2000 from 67, 3000
            ' from 68, 4000 from 69, 4500 from 77, 6200 from 75, 5000 from 70, 500 from a fixed
            ' file, 4500 again from 77, 6000 from 71, 6100 from 72, 6300 from 76, 7000 from 73 and
            ' 8000 from 74. Later passes cover earlier ones, and changes made to beardMod and
            ' attitudeTemp carry into later passes.
            For i2 = 1 To 15
                If i2 = 1 Then
                    layerType = 0
                    valX = 65
                End If
                If i2 = 2 Then
                    layerType = 1000
                    valX = 66
                End If
                If i2 = 3 Then
                    layerType = 2000
                    valX = 67
                End If
                If i2 = 4 Then
                    layerType = 3000
                    valX = 68
                End If
                If i2 = 5 Then
                    layerType = 4000
                    valX = 69
                End If
                If i2 = 6 Then
                    layerType = 4500
                    valX = 77
                End If
                If i2 = 7 Then
                    layerType = 6200
                    valX = 75
                End If
                If i2 = 8 Then
                    layerType = 5000
                    valX = 70
                End If
                If i2 = 9 Then
                    layerType = 500
                    valX = 0
                End If
                If i2 = 10 Then
                    layerType = 4500
                    valX = 77
                End If
                If i2 = 11 Then
                    layerType = 6000
                    valX = 71
                End If
                If i2 = 12 Then
                    layerType = 6100
                    valX = 72
                End If
                If i2 = 13 Then
                    layerType = 6300
                    valX = 76
                End If
                If i2 = 14 Then
                    layerType = 7000
                    valX = 73
                End If
                If i2 = 15 Then
                    layerType = 8000
                    valX = 74
                End If

                ' The faction layer (type 500) has no column. It uses factionleader.png when the
                ' character leads its faction and faction.png otherwise, and is drawn only when
                ' alreadyGray was set by the personality colour branch.
                If layerType = 500 Then
                    If isFactionLeader Then
                        imgPath = "shadow/newgfx/portraits/factionleader.png"
                    Else
                        imgPath = "shadow/newgfx/portraits/faction.png"
                    End If
                Else
                    imgPath = game.Data.StringListObj(strlSeChars).Data(strListChars, valX)
                End If

                ' Layer filters: type 7000 appears only once the age group reaches beardType, and
                ' type 8000 only with a hat. Types 6000 and 6100 are dropped with a hat or from
                ' leaderGlassesMin on. Types 6200 and 6300 appear only with the monocle, which in
                ' turn removes types 2000 and 3000.
                If layerType = 7000 And beardType > characterAgeGroup Then
                    imgPath = ""
                End If
                If layerType = 8000 And Not leaderHasHat Then
                    imgPath = ""
                End If

                If (layerType = 6000 Or layerType = 6100) And leaderHasHat Then
                    imgPath = ""
                End If

                If (layerType = 6000 Or layerType = 6100) And characterAgeGroup >= leaderGlassesMin Then
                    imgPath = ""
                End If

                If (layerType = 6200 Or layerType = 6300) And Not leaderHasMonocle Then
                    imgPath = ""
                End If

                If (layerType = 2000 Or layerType = 3000) And leaderHasMonocle Then
                    imgPath = ""
                End If

                If layerType = 500 And Not alreadyGray Then
                    ' first layer of faction portraits
                    imgPath = ""
                End If

                ' Only the layer 0 path is checked for a uniformstretch value, which is looked up
                ' through the portrait object.
                If i2 = 1 Then
                    If InStr(imgPath.ToLower, "uniformstretch") > 0 Then
                        stretchVal = portraitObj.FindFileVarValue(imgPath, "uniformstretch")
                        If stretchVal > 0 Then
                            uniformListIndex = stretchVal
                        End If
                    End If
                End If

                ' A path of two characters or fewer means no image. If the file cannot be opened,
                ' the path is cleared and the layer skipped, leaving the canvas unchanged for that
                ' pass.
                If imgPath.Length > 2 Then
                    Try
                        fs = New FileStream(game.AppPath & "graphics/" & imgPath, FileMode.Open, FileAccess.Read)
                    Catch
                        imgPath = ""
                    End Try

                    If imgPath.Length > 2 Then
                        ' Each decoded layer bitmap is disposed at the end of its own pass.
                        tmpBitmap = Image.FromStream(fs)
                        tmpBitmap.SetResolution(DPIx, DPIy)
                        fs.Close()
                        fs.Dispose()
                        fs = Nothing

                        ' When the type 6000 image is marked "_nocoloring" and humanBaseHair is
                        ' positive, the image is drawn once with the tint, then grayed in place,
                        ' then drawn again at 0.6 times humanBaseHair. The gray call changes
                        ' tmpBitmap itself, so it must come after the first draw.
                        If layerType = 6000 And grayChar And humanBaseHair > 0 And InStr(imgPath.ToLower, "_nocoloring") > 0 Then
                            DrawMod.Draw(gBase, tmpBitmap, 0, 0, vOpacity1 - 1, vOpacity2 - 1, vOpacity3 - 1, 1)
                            DrawMod.ModifyColorOfBitmapToGrayHighSpeed2(tmpBitmap, CInt(System.Math.Min(255, 255 * humanBaseHair)), 35, 120)
                            DrawMod.Draw(gBase, tmpBitmap, 0, 0, vOpacity1 - 1, vOpacity2 - 1, vOpacity3 - 1, humanBaseHair * 0.6)
                        ElseIf layerType = 6000 And grayChar Then
                            DrawMod.Draw(gBase, tmpBitmap, 0, 0, vOpacity1 - 1, vOpacity2 - 1, vOpacity3 - 1, 1)
                        ElseIf layerType = 6100 Then
                            DrawMod.DrawSimple(gBase, tmpBitmap, 0, 0)
                        ElseIf layerType = 6200 Then
                            ' monocle
                            DrawMod.DrawSimple(gBase, tmpBitmap, 0, 0)
                        ElseIf layerType = 6300 Then
                            DrawMod.Draw(gBase, tmpBitmap, 0, 0, vOpacity1 - 1, vOpacity2 - 1, vOpacity3 - 1, 1)
                        ElseIf layerType = 4500 Then
                            ' Both type 4500 passes are skipped while attitudeTemp is 0 or below,
                            ' which is the case for age groups up to 21 outside office 3.
                            If attitudeTemp > 0 Then
                                ' The second type 4500 pass (index 10) is a coloured overlay. Its
                                ' strength is the larger of beardMod and hairMod, less 0.75, plus
                                ' group/300, softened by knees at 0.4, 0.45, 0.5 and 0.55 and
                                ' capped at 0.6. beardMod may already include the facial hair
                                ' boost by this pass. For example, a maximum of 0.8 at group 150
                                ' gives 0.55, then 0.499, then 0.477.
                                If i2 = 10 Then
                                    overlayMod = System.Math.Max(beardMod, hairMod)
                                    overlayMod -= 0.75
                                    overlayMod = overlayMod + (characterAgeGroup / 300)

                                    If overlayMod > 0.4 Then
                                        overlayMod = 0.4 + ((overlayMod - 0.4) * 0.66)
                                    End If
                                    If overlayMod > 0.45 Then
                                        overlayMod = 0.45 + ((overlayMod - 0.45) * 0.55)
                                    End If
                                    If overlayMod > 0.5 Then
                                        overlayMod = 0.5 + ((overlayMod - 0.5) * 0.44)
                                    End If
                                    If overlayMod > 0.55 Then
                                        overlayMod = 0.55 + ((overlayMod - 0.55) * 0.33)
                                    End If
                                    If overlayMod > 0.6 Then
                                        overlayMod = 0.6
                                    End If

                                    If overlayMod > 0 Then
                                        grayVal = 1 - (0.6 * (hairMod - 0.2))
                                        If grayVal < 0 Then
                                            grayVal = 0
                                        End If
                                        grayAlIns = (1 - grayVal) / 5
                                        If grayAlIns > 0.03 Then
                                            grayAlIns = 0.03 + ((grayAlIns - 0.03) * 0.7)
                                        End If
                                        If grayAlIns > 0.06 Then
                                            grayAlIns = 0.06 + ((grayAlIns - 0.06) * 0.55)
                                        End If
                                        If grayAlIns > 0.09 Then
                                            grayAlIns = 0.09 + ((grayAlIns - 0.09) * 0.4)
                                        End If
                                        If grayAlIns > 0.12 Then
                                            grayAlIns = 0.12
                                        End If
                                        If grayVal < 0.7 Then
                                            grayVal = 0.7
                                        End If
                                        rec = New System.Drawing.Rectangle(0, 0, tmpBitmap.Width, tmpBitmap.Height)
                                        recScV = New System.Drawing.Rectangle(0, 0, tmpBitmap.Width, tmpBitmap.Height)
                                        ' The overlay covers the whole image with fixed colour
                                        ' factors 0.8, 1 and 1.5 at strength overlayMod; only
                                        ' positive strengths reach this call.
                                        DrawMod.DrawSimplePart2ColouredNew(gBase, tmpBitmap, rec, recScV, 0.8, 1, 1.5, overlayMod)
                                    End If
                                Else
                                    ' The first type 4500 pass draws at opacity attitudeTemp. For
                                    ' images in the listed portrait group folders, that opacity is
                                    ' first raised by amounts scaled with groupMod, the larger of
                                    ' beardMod and hairMod (at most 1), and the raised value stays
                                    ' in attitudeTemp. For example, 0.5 in group 6 with groupMod
                                    ' 0.4 becomes 0.54, then 0.594.
                                    groupMod = System.Math.Min(1, System.Math.Max(beardMod, hairMod))
                                    If InStr(imgPath, "portraitgroup6/") > 0 Or InStr(imgPath, "portraitgroup4/") > 0 Or InStr(imgPath, "portraitgroup17/") > 0 Or InStr(imgPath, "portraitgroup16/") > 0 Then
                                        attitudeTemp += 0.1 * groupMod
                                        attitudeTemp += attitudeTemp * 0.25 * groupMod
                                        If attitudeTemp > 1 Then
                                            attitudeTemp = 1
                                        End If
                                    ElseIf InStr(imgPath, "portraitgroup7/") > 0 Or InStr(imgPath, "portraitgroup10/") > 0 Or InStr(imgPath, "portraitgroup9/") > 0 Or InStr(imgPath, "portraitgroup8/") > 0 Then
                                        attitudeTemp += attitudeTemp * 0.2 * groupMod
                                        If attitudeTemp > 1 Then
                                            attitudeTemp = 1
                                        End If
                                    End If
                                    DrawMod.Draw(gBase, tmpBitmap, 0, 0, 0, 0, 0, attitudeTemp)
                                End If
                            End If
                        ElseIf layerType = 5000 Then ' facial hair
                            ' Facial hair is drawn only when beardMod is positive, that is above
                            ' age group 50. For the listed portrait group folders the strength is
                            ' boosted, with knees from 0.6 and a cap at 0.8, and the gain is then
                            ' multiplied by hairLimit. For example, beardMod 0.3 and hairMod 0.3
                            ' in group 7 give (0.3 + 0.1) * 1.45 = 0.58, a gain of 0.28 * 0.3 =
                            ' 0.084, and a result of 0.384.
                            If beardMod > 0 Then
                                hairLimit = System.Math.Min(1, System.Math.Max(beardMod, hairMod))
                                baseBeard = beardMod
                                If InStr(imgPath, "portraitgroup7/") > 0 Or InStr(imgPath, "portraitgroup17/") > 0 Then
                                    beardMod += 0.1
                                    beardMod *= 1.45
                                    If beardMod > 0.6 Then
                                        beardMod = 0.6 + ((beardMod - 0.6) * 0.9)
                                    End If
                                    If beardMod > 0.65 Then
                                        beardMod = 0.65 + ((beardMod - 0.65) * 0.75)
                                    End If
                                    If beardMod > 0.7 Then
                                        beardMod = 0.7 + ((beardMod - 0.7) * 0.6)
                                    End If
                                    If beardMod > 0.75 Then
                                        beardMod = 0.75 + ((beardMod - 0.75) * 0.5)
                                    End If
                                    If beardMod > 0.8 Then
                                        beardMod = 0.8
                                    End If
                                ElseIf InStr(imgPath, "portraitgroup3/") > 0 Or InStr(imgPath, "portraitgroup5/") > 0 Or InStr(imgPath, "portraitgroup10/") > 0 Or InStr(imgPath, "portraitgroup16/") > 0 Or InStr(imgPath, "portraitgroup8/") > 0 Then
                                    beardMod *= 1.3
                                    If beardMod > 0.6 Then
                                        beardMod = 0.6 + ((beardMod - 0.6) * 0.9)
                                    End If
                                    If beardMod > 0.65 Then
                                        beardMod = 0.65 + ((beardMod - 0.65) * 0.75)
                                    End If
                                    If beardMod > 0.7 Then
                                        beardMod = 0.7 + ((beardMod - 0.7) * 0.6)
                                    End If
                                    If beardMod > 0.75 Then
                                        beardMod = 0.75 + ((beardMod - 0.75) * 0.5)
                                    End If
                                    If beardMod > 0.8 Then
                                        beardMod = 0.8
                                    End If
                                End If
                                ' The boosted beardMod is not restored afterwards, so the second
                                ' type 4500 pass sees the raised value.
                                beardDelta = beardMod - baseBeard
                                If beardDelta > 0 Then
                                    beardDelta = beardDelta * hairLimit
                                    beardMod = baseBeard + beardDelta
                                End If

                                grayVal = 1 - (0.6 * (hairMod - 0.2))
                                If grayVal < 0 Then
                                    grayVal = 0
                                End If

                                ' The gray alpha starts as a fifth of the distance of grayVal
                                ' below 1, softened by knees at 0.02, 0.03 and 0.04 and capped at
                                ' 0.05. For hairMod 0.7, grayVal is 0.7, and the alpha goes 0.06,
                                ' then 0.04, then 0.034. The beard is drawn at opacity beardMod
                                ' and grayed on top at beardMod/2.5.
                                If beardMod < 1 Then
                                    grayAlIns = (1 - grayVal) / 5
                                    If grayAlIns > 0.02 Then
                                        grayAlIns = 0.02 + ((grayAlIns - 0.02) * 0.5)
                                    End If
                                    If grayAlIns > 0.03 Then
                                        grayAlIns = 0.03 + ((grayAlIns - 0.03) * 0.4)
                                    End If
                                    If grayAlIns > 0.04 Then
                                        grayAlIns = 0.04 + ((grayAlIns - 0.04) * 0.3)
                                    End If
                                    If grayAlIns > 0.05 Then
                                        grayAlIns = 0.05
                                    End If

                                    If grayVal < 0.5 Then
                                        grayVal = 0.5
                                    End If
                                    If grayAlIns < 0 Then
                                        grayAlIns = 0
                                    End If

                                    DrawMod.Draw(gBase, tmpBitmap, 0, 0, 0, 0, 0, beardMod)
                                    DrawMod.DrawGray3(gBase, tmpBitmap, 0, 0, beardMod / 2.5, grayAlIns)
                                Else
                                    DrawMod.Draw(gBase, tmpBitmap, 0, 0, 0, 0, 0, beardMod)
                                End If
                            End If
                        ElseIf layerType = 500 Then
                            ' The faction layer takes the secondary tint, passed as each channel's
                            ' offset from 1.
                            DrawMod.Draw(gBase, tmpBitmap, 0, 0, vSecRed - 1, vSecGreen - 1, vSecBlue - 1, 1)
                        ElseIf (layerType = 1000 Or layerType = 4000) And hairMod > 0.2 Then
                            grayVal = 1 - (0.6 * (hairMod - 0.2))
                            If grayVal < 0 Then
                                grayVal = 0
                            End If
                            grayAlIns = (1 - grayVal) / 5
                            If grayAlIns > 0.02 Then
                                grayAlIns = 0.02 + ((grayAlIns - 0.02) * 0.5)
                            End If
                            If grayAlIns > 0.03 Then
                                grayAlIns = 0.03 + ((grayAlIns - 0.03) * 0.4)
                            End If
                            If grayAlIns > 0.04 Then
                                grayAlIns = 0.04 + ((grayAlIns - 0.04) * 0.3)
                            End If
                            If grayAlIns > 0.05 Then
                                grayAlIns = 0.05
                            End If
                            If grayVal < 0.5 Then
                                grayVal = 0.5
                            End If
                            DrawMod.DrawGray4(gBase, tmpBitmap, 0, 0, 1, grayAlIns, (hairMod - 0.2) * 0.33)
                        ElseIf (layerType = 3000 Or layerType = 2000) And hairMod > 0.2 Then
                            grayVal = 1 - (0.6 * (hairMod - 0.2))
                            If grayVal < 0 Then
                                grayVal = 0
                            End If
                            grayAlIns = (1 - grayVal) / 5
                            If grayAlIns > 0.02 Then
                                grayAlIns = 0.02 + ((grayAlIns - 0.02) * 0.5)
                            End If
                            If grayAlIns > 0.03 Then
                                grayAlIns = 0.03 + ((grayAlIns - 0.03) * 0.4)
                            End If
                            If grayAlIns > 0.04 Then
                                grayAlIns = 0.04 + ((grayAlIns - 0.04) * 0.3)
                            End If
                            If grayAlIns > 0.05 Then
                                grayAlIns = 0.05
                            End If
                            If grayVal < 0.5 Then
                                grayVal = 0.5
                            End If
                            DrawMod.DrawGray4(gBase, tmpBitmap, 0, 0, 1, grayAlIns, (hairMod - 0.2) * 0.5)
                        ElseIf layerType = 0 And beardMod > 0.2 Then
                            grayVal = 1 - (0.6 * (beardMod - 0.2))
                            If grayVal < 0 Then
                                grayVal = 0
                            End If
                            If grayVal < 1 Then
                                grayAlIns = (1 - grayVal) / 5
                                If grayAlIns > 0.02 Then
                                    grayAlIns = 0.02 + ((grayAlIns - 0.02) * 0.5)
                                End If
                                If grayAlIns > 0.03 Then
                                    grayAlIns = 0.03 + ((grayAlIns - 0.03) * 0.4)
                                End If
                                If grayAlIns > 0.04 Then
                                    grayAlIns = 0.04 + ((grayAlIns - 0.04) * 0.3)
                                End If
                                If grayAlIns > 0.05 Then
                                    grayAlIns = 0.05
                                End If

                                If grayVal < 0.5 Then
                                    grayVal = 0.5
                                End If

                                DrawMod.DrawGray4(gBase, tmpBitmap, 0, 0, 1, grayAlIns, (beardMod - 0.2) * 0.5)
                            Else
                                DrawMod.DrawSimple(gBase, tmpBitmap, 0, 0)
                            End If
                        Else
                            DrawMod.DrawSimple(gBase, tmpBitmap, 0, 0)
                        End If
                        tmpBitmap.Dispose()
                        tmpBitmap = Nothing
                    End If
                End If
            Next

            ' The uniform is drawn after all layers, so it covers them, and the picker is called
            ' again with the same arguments as before the layers. A reserve leader with a stored
            ' uniform file uses that file instead of the picker's choice.
            If Not IsNothing(uniformObj) Then
                If uniformObj.fileCounter > -1 And uniformType.Length > 1 Then
                    valX = plDomidx
                    If rX >= 9011 Then
                        valX = charId
                    End If

                    recText = uniformObj.GetRandomUniformFile(rX, portraitImgPath, valX, factionUniformId, targetTechLevel, uniformRankImportance, plEvilGood, targetCultureLevel, uniformDate, False)

                    If recText.x > -1 Then
                        If reserveLeader And plUnitOrg.Length > 2 Then
                            fs = New FileStream(game.AppPath & "graphics/" & plUnitOrg, FileMode.Open, FileAccess.Read)
                        Else
                            fs = New FileStream(game.AppPath & "graphics/" & uniformObj.fileName(recText.x), FileMode.Open, FileAccess.Read)
                        End If
                        tmpBitmap = Image.FromStream(fs)
                        tmpBitmap.SetResolution(DPIx, DPIy)
                        fs.Close()
                        fs.Dispose()
                        fs = Nothing

                        ' With a stretch percentage, the uniform is drawn from y = -stretchVal
                        ' with height 280 + stretchVal, so its bottom edge stays at 280; 10
                        ' percent gives 28, drawing from -28 with height 308. Faction uniforms get
                        ' an extra 0.33-strength overlay in customFactionColor over the same
                        ' rectangles.
                        If uniformListIndex > 0 Then
                            stretchVal = CInt((280 * uniformListIndex) / 100)
                            If factionHasUniform Then
                                DrawMod.DrawScaled(gBase, tmpBitmap, 0, 0 - stretchVal, 200, 280 + stretchVal, True)

                                rec = New System.Drawing.Rectangle(0, 0, 200, 280)
                                recScV = New System.Drawing.Rectangle(0, 0 - stretchVal, 200, 280 + stretchVal)

                                DrawMod.DrawSimplePart2ColouredNew(gBase, tmpBitmap, rec, recScV, customFactionColor.R / 255, customFactionColor.G / 255, customFactionColor.B / 255, 0.33)
                            Else
                                DrawMod.DrawScaled(gBase, tmpBitmap, 0, 0 - stretchVal, 200, 280 + stretchVal, True)
                            End If
                        Else
                            ' Without stretch, a faction uniform is drawn plain and then drawn
                            ' again with customFactionColor channel offsets at 0.33.
                            If factionHasUniform Then
                                DrawMod.DrawSimple(gBase, tmpBitmap, 0, 0)
                                DrawMod.Draw(gBase, tmpBitmap, 0, 0, customFactionColor.R / 255 - 1, customFactionColor.G / 255 - 1, customFactionColor.B / 255 - 1, 0.33)
                            Else
                                DrawMod.DrawSimple(gBase, tmpBitmap, 0, 0)
                            End If
                        End If
                        tmpBitmap.Dispose()
                        tmpBitmap = Nothing
                        ' uniform created
                        If reserveLeader And plUnitOrg.Length > 2 Then
                            imgPath = game.AppPath & "graphics/" & plUnitOrg
                        Else
                            ' The chosen file name is stored in column 80, which is the plUnitOrg
                            ' value used once the character is a reserve leader. The same path
                            ' then locates a gray companion image.
                            game.Data.StringListObj(strlSeChars).SetData(0, charId, 80, uniformObj.fileName(recText.x), False)
                            imgPath = game.AppPath & "graphics/" & uniformObj.fileName(recText.x)
                        End If
                        ' InStr positions start at 1, with 0 meaning not found. The larger of the
                        ' last '/' and the last '\' positions marks where the file name begins.
                        tmpNr = 0
                        Do While InStr(tmpNr + 1, imgPath, "/") > 0
                            tmpNr = InStr(tmpNr + 1, imgPath, "/")
                        Loop
                        tmpNr2 = 0
                        Do While InStr(tmpNr2 + 1, imgPath, "\") > 0
                            tmpNr2 = InStr(tmpNr2 + 1, imgPath, "\")
                        Loop

                        tmpNr = Math.Max(tmpNr, tmpNr2)

                        If tmpNr > 0 Then
                            ' "gray" is inserted before the file name, so graphics/uniforms/a.png
                            ' becomes graphics/uniforms/graya.png. The companion is drawn only
                            ' when that file exists.
                            imgPath = Left(imgPath, tmpNr) & "gray" & Mid(imgPath, tmpNr + 1)

                            If System.IO.File.Exists(imgPath) Then
                                fs = New FileStream(imgPath, FileMode.Open, FileAccess.Read)
                                tmpBitmap = Image.FromStream(fs)
                                tmpBitmap.SetResolution(DPIx, DPIy)
                                fs.Close()
                                fs.Dispose()
                                fs = Nothing

                                ' The gray companion is drawn at full strength with a colour.
                                ' Feudal uniforms use the faction colour; others use the
                                ' personality tint when foundFirstSeLine is set, else the regime
                                ' background tint. It is stretched like the uniform when a stretch
                                ' is set.
                                If uniformListIndex > 0 Then
                                    stretchVal = CInt((280 * uniformListIndex) / 100)
                                    If factionHasUniform Then
                                        rec = New System.Drawing.Rectangle(0, 0, 200, 280)
                                        recScV = New System.Drawing.Rectangle(0, 0 - stretchVal, 200, 280 + stretchVal)
                                        DrawMod.DrawSimplePart2ColouredNew(gBase, tmpBitmap, rec, recScV, customFactionColor.R / 255, customFactionColor.G / 255, customFactionColor.B / 255, 1)
                                    Else
                                        If foundFirstSeLine Then
                                            rec = New System.Drawing.Rectangle(0, 0, 200, 280)
                                            recScV = New System.Drawing.Rectangle(0, 0 - stretchVal, 200, 280 + stretchVal)
                                            DrawMod.DrawSimplePart2ColouredNew(gBase, tmpBitmap, rec, recScV, vSecRed, vSecGreen, vSecBlue, 1)
                                        Else
                                            rec = New System.Drawing.Rectangle(0, 0, 200, 280)
                                            recScV = New System.Drawing.Rectangle(0, 0 - stretchVal, 200, 280 + stretchVal)
                                            DrawMod.DrawSimplePart2ColouredNew(gBase, tmpBitmap, rec, recScV, vBGred, vBGgreen, vBGblue, 1)
                                        End If
                                    End If
                                Else
                                    If factionHasUniform Then
                                        DrawMod.Draw(gBase, tmpBitmap, 0, 0, customFactionColor.R / 255 - 1, customFactionColor.G / 255 - 1, customFactionColor.B / 255 - 1, 1)
                                    Else
                                        If foundFirstSeLine Then
                                            DrawMod.Draw(gBase, tmpBitmap, 0, 0, vSecRed - 1, vSecGreen - 1, vSecBlue - 1, 1)
                                        Else
                                            DrawMod.Draw(gBase, tmpBitmap, 0, 0, vBGred - 1, vBGgreen - 1, vBGblue - 1, 1)
                                        End If
                                    End If
                                End If

                                tmpBitmap.Dispose()
                                tmpBitmap = Nothing
                            End If
                        End If
                    End If
                End If
            End If

            ' The composed canvas is scaled to w by h with the same small-target crop and quality
            ' reset as the ready-image path, leaving g open for the overlays below.
            portrait = New Bitmap(w, h, PixelFormat.Format32bppPArgb)
            portrait.SetResolution(DPIx, DPIy)
            g = Graphics.FromImage(portrait)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            If w < 100 And h < 140 Then
                rec = New System.Drawing.Rectangle(10, 5, 180, 252)
                recScV = New System.Drawing.Rectangle(0, 0, w, h)
                DrawMod.DrawSimplePart2(g, basePortrait, rec, recScV)
            Else
                g.DrawImage(basePortrait, 0, 0, w, h)
            End If
            g.InterpolationMode = InterpolationMode.Bilinear
            g.SmoothingMode = SmoothingMode.None
            g.PixelOffsetMode = PixelOffsetMode.Default

            If Not IsNothing(portraitBG) Then
                portraitBG.Dispose()
                portraitBG = Nothing
            End If
            If Not IsNothing(gBG) Then
                gBG.Dispose()
                gBG = Nothing
            End If
        End If

        If drawAlternatePortrait And Not plFaction = 21 Then
            portrait = basePortrait
            g = Graphics.FromImage(portrait)
        End If

        If useCaching And Not drawAlternatePortrait Then
            If cacheExisting > -1 Then
                If Not IsNothing(seCacheBitmap(cacheExisting)) Then
                    If seCacheLeaderId(cacheExisting) = charId Then
                        If seCacheBitmap(cacheExisting).Width = 100 And seCacheBitmap(cacheExisting).Height = 140 Then
                            If seCacheJobType(cacheExisting) = plId And seCacheFaction(cacheExisting) = plPersonality Then
                                cacheExisting = -1
                            End If
                        End If
                    End If
                End If
            End If

            If cacheExisting > -1 Then
                If cacheExisting > seCacheCounter Then
                    seCacheCounter = cacheExisting
                End If
                seCacheLeaderId(cacheExisting) = charId
                seCacheLastUsage(cacheExisting) = game.Data.Round
                seCacheCreation(cacheExisting) = game.Data.Round
                seCacheJobType(cacheExisting) = plId
                seCacheFaction(cacheExisting) = plPersonality

                If Not IsNothing(seCacheBitmap(cacheExisting)) Then
                    seCacheBitmap(cacheExisting).Dispose()
                    seCacheBitmap(cacheExisting) = Nothing
                End If
                If w <= 100 And h <= 140 Then
                    seCacheBitmap(cacheExisting) = portrait.Clone
                Else
                    seCacheBitmap(cacheExisting) = New Bitmap(100, 140, PixelFormat.Format32bppPArgb)
                    Dim tGraph As Graphics
                    seCacheBitmap(cacheExisting).SetResolution(DPIx, DPIy)
                    tGraph = Graphics.FromImage(seCacheBitmap(cacheExisting))
                    DrawScaled(tGraph, basePortrait, 0, 0, 100, 140, True)

                    tGraph.Dispose()
                    tGraph = Nothing
                End If
            End If
        End If

        ' The relation bar is allowed only for characters that have plAgeGroup below 1 or a
        ' positive plId, are not plId 12, hold an office above 0, have a charId of at least 1 and
        ' have a relChange within -100..100. plFaction 21 forces it on regardless.
        If (plAgeGroup < 1 Or plId > 0) And Not plId = 12 And plLeaderOffice > 0 Then
            If relChange > 100 Or relChange < -100 Then
                showRelation = False
            Else
                If charId < 1 Then
                    showRelation = False
                End If
            End If
        Else
            showRelation = False
        End If

        If plFaction = 21 Then
            showRelation = True
        End If

        If showRelation Then
            ' For characters of another regime, the bar value becomes relChange. When relChange is
            ' 0, the value is instead the relation between the player's regime and that regime
            ' from SE_Data list 275. relChange is then cleared, so no change number is printed.
            ' For the player's own regime, the bar shows the column 20 value held in plHair.
            If Not facRegID = game.Data.Turn And Not facRegID = -1 Then
                plHair = relChange
                If relChange = 0 Then
                    Dim strl As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 275, 0, 0))
                    plHair = CInt(Val(game.Data.StringListObj(strl).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, game.Data.RegimeObj(facRegID).id, 2, "relation", 3)))
                End If
                relChange = 0
            End If

            Dim colorSeRelAO As Color
            Dim colorSeBG1 As Color
            Dim colorSeBG2 As Color
            Dim ColorSeFont As Color
            Dim colorSeFont2 As Color
            ' The bar colour follows the value: 75 and above green, 50 to 74 yellow, 25 to 49
            ' blue, below 25 red.
            If plHair >= 75 Then
                colorSeBG1 = game.seColGreen
            Else
                If plHair >= 50 Then
                    colorSeBG1 = game.seColYellow
                Else
                    If plHair >= 25 Then
                        colorSeBG1 = game.seColBlue
                    Else
                        colorSeBG1 = game.seColRed
                    End If
                End If
            End If

            ' The gradient runs from LightenColor with -150 to the bar colour. The number colour
            ' is LightenColor with 75, averaged with white per channel, so a channel of 100
            ' becomes CInt(177.5) = 178. The change texts use green or red averaged with white in
            ' the same way.
            colorSeRelAO = LightenColor(colorSeBG1, -150)
            colorSeBG2 = LightenColor(colorSeBG1, 75)
            ColorSeFont = Color.FromArgb(255, CInt((255 + game.seColGreen.R) / 2), (CInt((255 + game.seColGreen.G) / 2)), (CInt((255 + game.seColGreen.B) / 2)))
            colorSeFont2 = Color.FromArgb(255, CInt((255 + game.seColRed.R) / 2), (CInt((255 + game.seColRed.G) / 2)), (CInt((255 + game.seColRed.B) / 2)))

            colorSeBG2 = Color.FromArgb(255, CInt((255 + colorSeBG2.R) / 2), (CInt((255 + colorSeBG2.G) / 2)), (CInt((255 + colorSeBG2.B) / 2)))
            ' Negative values are clamped to 0 after the colour choice, so the bar width is never
            ' negative.
            If plHair < 0 Then
                plHair = 0
            End If
            ' Targets up to 110 high use a 6-pixel bar and small fonts, and larger ones an 8-pixel
            ' bar. The bar width is the inner width times value/100, so w 100 and value 60 give
            ' CInt(94 * 0.6) = 56. Each number is drawn twice, first as a half-transparent black
            ' copy one pixel down and right as a shadow.
            If h <= 110 Then
                DrawMod.DrawBlock(g, 3, h - 12, w - 6, 6, 0, 0, 0, 128)
                DrawMod.DrawBlockGradient(g, 3, h - 12, CInt((w - 6) * (plHair / 100)), 6, colorSeRelAO, colorSeBG1)

                DrawMod.DrawTextColouredConsole(g, plHair.ToString, game.BradatroFont7, 7, h - 16, Color.FromArgb(128, 0, 0, 0))
                DrawMod.DrawTextColouredConsole(g, plHair.ToString, game.BradatroFont7, 6, h - 17, colorSeBG2)

                ' The seniority badge shows only when plSeniorityAll is positive, which needs a
                ' Designer value of 220 or later.
                If plSeniorityAll > 0 Then
                    DrawMod.DrawBlock(g, 3, h - 30, 22, 12, 0, 0, 0, 128)
                    DrawMod.DrawTextColouredConsole(g, "# " & plSeniorityAll.ToString, game.BradatroFont5, 4, h - 30, Color.FromArgb(200, 255, 255, 255))
                End If
            Else
                DrawMod.DrawBlock(g, 4, h - 16, w - 8, 8, 0, 0, 0, 128)

                DrawMod.DrawBlockGradient(g, 4, h - 16, CInt((w - 8) * (plHair / 100)), 8, colorSeRelAO, colorSeBG1)

                DrawMod.DrawTextColouredConsole(g, plHair.ToString, game.BradatroFont16, 9, h - 20, Color.FromArgb(128, 0, 0, 0))
                DrawMod.DrawTextColouredConsole(g, plHair.ToString, game.BradatroFont16, 8, h - 21, colorSeBG2)

                If plSeniorityAll > 0 Then
                    DrawMod.DrawBlock(g, 3, h - 30, 25, 12, 0, 0, 0, 128)
                    DrawMod.DrawTextColouredConsole(g, "# " & plSeniorityAll.ToString, game.BradatroFont5, 8, h - 30, Color.FromArgb(200, 255, 255, 255))
                End If
            End If

            Dim strSize As SizeF
            ' The change number is right-aligned 3 pixels from the right edge using its measured
            ' width, over a half-transparent backing block. Positive values get a "+" and the
            ' green-based colour, negative ones the red-based colour.
            If relChange <> 0 Then
                If relChange > 0 Then
                    strSize = g.MeasureString("+" & relChange.ToString, game.BradatroFont16)
                    DrawMod.DrawBlock(g, CInt(w - (3 + strSize.Width) + 1), h - 18, CInt(strSize.Width + 2), 14, 0, 0, 0, 128)
                    DrawMod.DrawTextColouredConsole(g, "+" & relChange.ToString, game.BradatroFont16, CInt(w - (3 + strSize.Width) + 1), h - 17, Color.FromArgb(128, 0, 0, 0))
                    DrawMod.DrawTextColouredConsole(g, "+" & relChange.ToString, game.BradatroFont16, CInt(w - (3 + strSize.Width)), h - 18, ColorSeFont)
                Else
                    If relChange < 0 Then
                        strSize = g.MeasureString(relChange.ToString, game.BradatroFont16)
                        DrawMod.DrawBlock(g, CInt(w - (3 + strSize.Width) + 1), h - 18, CInt(strSize.Width + 2), 14, 0, 0, 0, 128)
                        DrawMod.DrawTextColouredConsole(g, relChange.ToString, game.BradatroFont16, CInt(w - (3 + strSize.Width) + 1), h - 17, Color.FromArgb(128, 0, 0, 0))
                        DrawMod.DrawTextColouredConsole(g, relChange.ToString, game.BradatroFont16, CInt(w - (3 + strSize.Width)), h - 18, colorSeFont2)
                    End If
                End If
            End If
        End If

        ' Characters of other regimes with a regime index above 0 get the regime symbol in the
        ' bottom-right corner at 40 percent of the width. For w 100 that is a 40 by 40 symbol at
        ' (60, h - 40), drawn with the last colour factor 0.6.
        If Not facRegID = game.Data.Turn AndAlso facRegID > 0 Then
            valX = CInt((w * 0.4))
            DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(game.Data.RegimeObj(facRegID).SymbolSpriteNr, 0), w - valX, h - valX, valX, valX, BitmapStore.GetWidth(game.Data.RegimeObj(facRegID).SymbolSpriteNr, 0), BitmapStore.Getheight(game.Data.RegimeObj(facRegID).SymbolSpriteNr, 0), 1, 1, 1, 0.6)
        End If

        ' The Graphics objects and the working canvas are disposed; the returned portrait belongs to the caller.
        If Not IsNothing(g) Then
            g.Dispose()
        End If
        g = Nothing
        If Not IsNothing(gBase) Then
            gBase.Dispose()
            gBase = Nothing
        End If
        ' The identity check keeps basePortrait from being disposed when it is the same object
        ' being returned.
        If Not IsNothing(basePortrait) AndAlso basePortrait IsNot portrait Then
            basePortrait.Dispose()
            basePortrait = Nothing
        End If

        Return portrait
    End Function

End Class
