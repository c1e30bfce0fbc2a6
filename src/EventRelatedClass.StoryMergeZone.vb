' Builds the event dialog in which the current regime's governor of one zone (instance1id) asks
' for merger orders, and lists each neighbouring zone the regime owns as a possible merge target.
' It first reads the source zone's city, city assets, population, loyalty, culture and salary from
' the string lists. It then works out a Production Point cost and the conditions that block every
' merge. For each owned neighbour it adds the target's own blockers, the share of people that will
' transfer, and the happiness drops, then draws one flag per target. The Confirm button is enabled
' only if at least one target has no blocker; Abort is always offered.
Imports System.Math
Imports SharpDX
Partial Public Class EventRelatedClass

#Region "Hardcoded Story"

    ''' <summary>
    ''' storyId and instance1id are stored as hidden dialog values; instance2id is not read in this
    ''' body.
    ''' </summary>
    Sub ExecHardcodedStory_MergeZone(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim eSE_Data As String
        ''---------------------------------------------------------------------------------------
        eSE_Data = "SE_Data" '---------------------------------------------------------------------------------------
        ''---------------------------------------------------------------------------------------

        Dim sl_SE_IO As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' Every regime-keyed lookup below uses the regime whose turn it is.
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim SLLocID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 191, 0, 0))
        Dim SLCharacterID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 196, 0, 0))
        Dim SLTitleID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 204, 0, 0))
        Dim SLLocID2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 191, 0, 0))
        Dim SLCharacterID2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 196, 0, 0))

        Dim SLRef As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 123, 0, 0))
        Dim SLCas As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 160, 0, 0))
        Dim SLVoteProg As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 289, 0, 0))

        Dim SLPop As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 148, 0, 0))
        Dim SLZone As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 144, 0, 0))
        Dim SLCity As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 184, 0, 0))
        Dim SLCityAsset As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 188, 0, 0))

        Dim sl_SE_Data As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(eSE_Data, 160, 0, 0))

        Dim SLData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eSE_Data, 143, 0, 0))

        ''---------------------------------------------------------------------------------------

        Dim I, X, C, CharacterID As Integer
        ' X is read from the regime's row in SLData. C stays -1 when X is not positive, so the
        ' capitol checks further down cannot match a real zone.
        X = CInt(Val(game.Data.StringListObj(SLData).GetData(0, regimeId, 12)))
        C = -1
        If (X > 0) Then
            C = CInt(Val(game.Data.StringListObj(SLRef).GetData(6, X, 0)))
        End If

        Dim jobTitlesList As New SimpleList
        ' Looks up a character for the source zone and regime; only the family name and title are
        ' shown in the dialog text.
        CharacterID = Helper_GetCharacterId(regimeId, 10, instance1id, 0, -1)
        Dim characterFirstName As String = game.Data.StringListObj(SLCharacterID).GetData(0, CharacterID, 2)
        Dim characterFamilyName As String = game.Data.StringListObj(SLCharacterID).GetData(0, CharacterID, 3)
        Dim characterTitle As String = game.Data.StringListObj(SLCharacterID).GetData(0, CharacterID, 4)
        Dim characterJobTitle As String = Helper_GetCharacterJobTitle(CharacterID, False, False)


        ''---------------------------------------------------------------------------------------
        Dim X1, cityRefId, X2 As Integer
        ''---------------------------------------------------------------------------------------
        ''---------------------------------------------------------------------------------------
        Dim LocationId As Integer = instance1id
        ' The location name goes into the dialog texts. Column 6 of SLRef holds the zone's city
        ' id, and GetLocationByID turns it into a LocObj index. cityRefId stays -1 when the zone
        ' has no city, and that blocks every merge.
        Dim locationName As String = game.Data.StringListObj(SLRef).GetData(0, instance1id, 7)
        X1 = CInt(Val(game.Data.StringListObj(SLRef).GetData(0, LocationId, 6)))
        cityRefId = -1
        If (X1 > 0) Then
            cityRefId = game.HandyFunctionsObj.GetLocationByID(X1)
        End If

        ''---------------------------------------------------------------------------------------
        Dim C1, C2, X10, X11 As Integer
        ''---------------------------------------------------------------------------------------
        C1 = 0
        Dim zoneAssetName As String = ""
        ' Counts the SLPop rows for this zone whose SLZone column 3 is 0, as city assets.
        ' zoneAssetName keeps the name of the last one found, and the message uses it along with
        ' the count of the others.
        For I = 0 To game.Data.StringListObj(SLPop).Length
            If CInt(Val(game.Data.StringListObj(SLPop).Data(I, 0))) = LocationId Then
                X10 = CInt(Val(game.Data.StringListObj(SLPop).Data(I, 1)))
                X11 = CInt(Val(game.Data.StringListObj(SLZone).GetData(0, X10, 3)))
                C2 = CInt(Val(game.Data.StringListObj(SLZone).GetData(0, X10, 5)))
                If X11 = 0 Then C1 += 1 : zoneAssetName = game.Data.StringListObj(SLZone).GetData(0, X10, 1)
            End If
        Next I
        ''---------------------------------------------------------------------------------------
        Dim zonePop, zoneWorkers, cp As Integer
        ' Population and workers come from sl_SE_Data entries keyed "pop" and "worker". Their sum
        ' sets the cost tier and is compared with each target's sum.
        zonePop = CInt(Val(game.Data.StringListObj(sl_SE_Data).GetData2(0, instance1id, 1, "pop", 2)))
        zoneWorkers = CInt(Val(game.Data.StringListObj(sl_SE_Data).GetData2(0, instance1id, 1, "worker", 2)))
        ''---------------------------------------------------------------------------------------

        ''---------------------------------------------------------------------------------------
        Dim X6, ZoneNum, minCost As Integer
        ''---------------------------------------------------------------------------------------
        X6 = 0
        ' Counts the SLRef rows owned by the regime (column 8) that have a city id (column 6)
        ' greater than 0. The more such zones there are, the lower the base cost.
        For I = 0 To game.Data.StringListObj(SLRef).Length
            X10 = CInt(Val(game.Data.StringListObj(SLRef).Data(I, 8)))
            X11 = CInt(Val(game.Data.StringListObj(SLRef).Data(I, 6)))
            If X11 > 0 And X10 = regimeId Then X6 += 1
        Next I
        ''---------------------------------------------------------------------------------------
        If X6 > 0 Then
            ' Base cost is 100/sqrt(count), never below 20. With 4 zones, 100/2 gives 50. With 36
            ' zones, 100/6 rounds to 17 and is raised to 20.
            minCost = CInt(100 / Math.Sqrt(X6))
            If minCost < 20 Then minCost = 20
        Else
            minCost = 20
        End If
        ' Smaller zones are cheaper, down to a floor for each tier. With base 50 and pop+workers
        ' of 40, CInt(50/4) is 12 (CInt rounds halves to even) and stays 12, above the floor of
        ' 10. With base 20 and a sum under 25, CInt(2.5) gives 2, which the floor lifts to 5. Sums
        ' of 100 or more keep the full base.
        If (zonePop + zoneWorkers) < 25 Then
            minCost = CInt(minCost / 8)
            minCost = Math.Max(5, minCost)
        ElseIf (zonePop + zoneWorkers) < 50 Then
            minCost = CInt(minCost / 4)
            minCost = Math.Max(10, minCost)
        ElseIf (zonePop + zoneWorkers) < 100 Then
            minCost = CInt(minCost / 2)
            minCost = Math.Max(15, minCost)
        End If

        ' These ids go into the dialog as hidden values next to the visible text and controls.
        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("CHARID", CharacterID)
        IO_AddHidden("INSTANCE1ID", instance1id)
        Dim S As String = "Discuss Zone Merger with governor of " & locationName
        Dim recipientName As String = characterFamilyName & " " & characterTitle

        Dim Y1 As Integer
        ' Y1 is the vertical layout cursor. Helper_TextIntro returns where the intro ends, and
        ' each block below advances Y1 by its height plus spacing.
        Y1 = Helper_TextIntro(S, 3, instance1id, 1)
        ''---------------------------------------------------------------------------------------
        S = "Sir,"
        S &= vbCrLf
        S &= vbCrLf
        S &= "Cannot say I am happy to lose my post. But what are your exact merger orders for " & locationName & "?"
        Y1 += 20
        IO_AddText(S, 0, Y1, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        ''---------------------------------------------------------------------------------------
        Dim canMerge As Boolean

        ''---------------------------------------------------------------------------------------
        Dim zoneLoyalty, selectedLocationId, sourceZoneSalary, zoneInCasScore, criteria, SLPlayer As Integer
        ''---------------------------------------------------------------------------------------
        Y1 += 80
        ' cp is the event reference passed to both buttons.
        cp = CheckGetEventByLib("SE_Present", 517, 0, 0)
        zoneLoyalty = CInt(Val(game.Data.StringListObj(sl_SE_Data).GetData2(0, instance1id, 1, "popLoyalty", 2)))
        zoneInCasScore = CInt(Val(game.Data.StringListObj(sl_SE_Data).GetData2(0, instance1id, 1, "cas", 2)))
        sourceZoneSalary = Math.Max(0, CInt(Val(game.Data.StringListObj(SLVoteProg).GetData(0, instance1id, 2))))
        criteria = CInt(Val(game.Data.StringListObj(SLRef).GetData(0, instance1id, 9)))
        SLPlayer = CInt(Val(game.Data.StringListObj(SLData).GetData(0, regimeId, 2)))
        If zoneInCasScore <= 0 And criteria = SLPlayer Then zoneInCasScore = 100
        ''---------------------------------------------------------------------------------------

        ''---------------------------------------------------------------------------------------
        Dim costBefore, X7, C3, C4, C8, X13, X14, Y10 As Integer
        ''---------------------------------------------------------------------------------------
        costBefore = 0
        Dim costText As String = ""
        ' Each blocker adds a bullet line. The check for an existing line keeps the list from
        ' starting with a blank line.
        If C = LocationId Then
            If costText.Length > 0 Then costText &= vbCrLf
            costText &= "• Cannot merge your Capitol Zone (" & locationName & ") into another."
            costBefore = 1
        End If
        If cityRefId < 0 Then
            If costText.Length > 0 Then costText &= vbCrLf
            costText &= "• Only Zones with a City can be merged."
            costBefore = 1
        End If
        If C1 > 0 Then
            If costText.Length > 0 Then costText &= vbCrLf
            If C1 > 1 Then
                costText &= "• Cannot merge Zone '" & locationName & "' that has City Assets (" & zoneAssetName & " and " & (C1 - 1).ToString & " other)."
            Else
                costText &= "• Cannot merge Zone '" & locationName & "' that has City Assets (" & zoneAssetName & ")."
            End If
            costBefore = 1
        End If
        ' The cost is checked against the regime's current ResPts.
        If minCost > game.Data.RegimeObj(game.Data.Turn).ResPts Then
            If costText.Length > 0 Then costText &= vbCrLf
            costText &= "• You only have " & game.Data.RegimeObj(game.Data.Turn).ResPts.ToString & " PP of the " & minCost.ToString & " PP needed."
            costBefore = 1
        End If
        If costText.Length > 0 Then
            Y1 += IO_AddTextAndReturnHeight(costText, 0, Y1, 800, IO_ColNr.Black, IO_FontNr.Regular)
            Y1 += 20
        End If
        canMerge = False
        ' The neighbour list's ids are used as row indexes into SLRef.Data, and column 0 of that
        ' row gives the neighbour's zone id C4. Only neighbours whose owner (column 8) is the
        ' current regime are shown.
        Dim zoneIdList As SimpleList = game.EventRelatedObj.helper_GetZoneNeighbourSlots(LocationId)
        For I = 0 To zoneIdList.Counter
            C4 = CInt(Val(game.Data.StringListObj(SLRef).Data(zoneIdList.Id(I), 0)))

            X10 = CInt(Val(game.Data.StringListObj(SLRef).Data(zoneIdList.Id(I), 8)))
            If X10 = game.Data.RegimeObj(game.Data.Turn).id Then
                Dim conVoteZoneName As String = game.Data.StringListObj(SLRef).Data(zoneIdList.Id(I), 7)
                X11 = CInt(Val(game.Data.StringListObj(sl_SE_Data).GetData2(0, C4, 1, "cas", 2)))
                C8 = CInt(Val(game.Data.StringListObj(sl_SE_Data).GetData2(0, C4, 1, "popLoyalty", 2)))
                X13 = CInt(Val(game.Data.StringListObj(SLRef).GetData(0, C4, 9)))
                X14 = Math.Max(0, CInt(Val(game.Data.StringListObj(SLVoteProg).GetData(0, C4, 2))))
                Dim targetZonePop As Integer = CInt(Val(game.Data.StringListObj(sl_SE_Data).GetData2(0, C4, 1, "pop", 2)))
                Dim targetZoneWorkers As Integer = CInt(Val(game.Data.StringListObj(sl_SE_Data).GetData2(0, C4, 1, "worker", 2)))

                If X11 <= 0 And X13 = SLPlayer Then X11 = 100
                Dim turnoverRate As Integer
                ''---------------------------------------------------------------------------------------

                X2 = costBefore
                ' costText is cleared for each target. The capitol message repeats here, so each
                ' target's block shows it next to that target.
                costText = ""
                If C = LocationId Then
                    If costText.Length > 0 Then costText &= vbCrLf
                    costText &= "• You cannot merge your Capitol Zone (" & locationName & ") into another."
                    X2 = 1
                End If
                ' The target's city is resolved the same way as the source's. Without it the
                ' target is blocked.
                Dim conVoteZoneCityId As Integer = CInt(Val(game.Data.StringListObj(SLRef).GetData(0, C4, 6)))
                Dim conVoteZoneCityRefId As Integer = -1
                If conVoteZoneCityId > 0 Then conVoteZoneCityRefId = game.HandyFunctionsObj.GetLocationByID(conVoteZoneCityId)
                Dim distanceBetweenZoneCities As Integer = 0
                Dim conVoteLeft As Integer
                If conVoteZoneCityRefId < 0 Then
                    If costText.Length > 0 Then costText &= vbCrLf
                    costText &= "• Target Zone does not have a City. It must have."
                    X2 = 1
                End If
                If conVoteZoneCityRefId > -1 And cityRefId > -1 Then
                    ' The distance is measured only when both zones have cities. Otherwise it
                    ' stays 0 and the 12-hex limit cannot fire.
                    distanceBetweenZoneCities = game.HandyFunctionsObj.Distance(game.Data.LocObj(conVoteZoneCityRefId).X, game.Data.LocObj(conVoteZoneCityRefId).Y, 0, game.Data.LocObj(cityRefId).X, game.Data.LocObj(cityRefId).Y, 0, 9999)
                End If
                If distanceBetweenZoneCities > 12 Then
                    If costText.Length > 0 Then costText &= vbCrLf
                    costText &= "• Zone Cities are to far away (" & distanceBetweenZoneCities.ToString & " hex instead of the maximum 12 hex)"
                    X2 = 1
                End If
                ' A zone with more people cannot merge into one with fewer. The sums are shown
                ' with "00" added, so 35 is displayed as 3500.
                If targetZoneWorkers + targetZonePop < zoneWorkers + zonePop Then
                    If costText.Length > 0 Then costText &= vbCrLf
                    costText &= "• You cannot merge a larger Populace Zone (" & (zoneWorkers + zonePop).ToString & "00) into a smaller (" & (targetZoneWorkers + targetZonePop).ToString & "00)."
                    X2 = 1
                End If
                ' The five branches cover every culture combination, so X7 is always set and one
                ' transfer line is always added. When the source zone is national culture, 100%
                ' transfers and there is no revolt line. Different non-national cultures use
                ' source score × target score / 100; with scores 60 and 50, that is 30%. The same
                ' non-national culture uses (100-60)×(100-50)/100, which is 20%.
                X7 = 0
                If costText.Length > 0 Then costText &= vbCrLf
                Dim cutAtLimit As Boolean = False
                If criteria = SLPlayer And X13 = SLPlayer Then
                    X7 = 100
                    costText &= "• Both Zones national culture: " & X7.ToString & "% of population will transfer."
                ElseIf criteria = SLPlayer Then
                    X7 = 100
                    costText &= "• Only source Zone is national culture: " & X7.ToString & "% of population will transfer."
                ElseIf X13 = SLPlayer Then
                    X7 = zoneInCasScore
                    cutAtLimit = True
                    costText &= "• Only target Zone is national culture: " & X7.ToString & "% of population will transfer."
                ElseIf criteria <> X13 Then
                    X7 = CInt(zoneInCasScore * X11 / 100)
                    cutAtLimit = True
                    costText &= "• Both Zones are different non-national cultures: " & X7.ToString & "% of population will transfer."
                ElseIf criteria = X13 Then
                    X7 = CInt((100 - zoneInCasScore) * (100 - X11) / 100)
                    cutAtLimit = True
                    costText &= "• Source and Target zone are same non-national culture: " & X7.ToString & "% of population will transfer."
                End If
                ' The part that merges is capped by the source loyalty, and the rest revolts. With
                ' X7 at 80 and loyalty at 70, C3 is 70, so the line reads 30% revolt.
                C3 = Min(X7, zoneLoyalty)
                If C3 < 100 And cutAtLimit Then
                    C3 = 100 - C3
                    If costText.Length > 0 Then costText &= vbCrLf
                    costText &= "• " & C3.ToString & "% on a revolt instead of a merger (loyalty is " & zoneLoyalty.ToString & ")."
                End If

                ' The population happiness drop is twice the loyalty shortfall, capped at 75.
                ' Loyalty 70 gives 60%, and loyalty 50 gives 100, capped to 75.
                If zoneLoyalty < 100 Then
                    C3 = 100 - zoneLoyalty
                    C3 = C3 * 2
                    If C3 > 75 Then C3 = 75
                    If costText.Length > 0 Then costText &= vbCrLf
                    costText &= "• Maximum " & C3.ToString & "% happiness drop for moving population."

                End If
                ' The worker happiness drop is the salary loss as a share of the source salary,
                ' times 50. X10 > 0 with X14 ≥ 0 means sourceZoneSalary is positive, so the
                ' division is defined. Salaries of 40 and 30 give CInt(12.5), which is 12. X10 and
                ' X11 are reused as scratch values here.
                If zoneWorkers > 0 Then
                    X10 = sourceZoneSalary - X14
                    If X10 > 0 Then
                        X11 = CInt(X10 / sourceZoneSalary * 50)
                        If costText.Length > 0 Then costText &= vbCrLf
                        costText &= "• Maximum " & X11.ToString & "% happiness drop for moving workers. (sal " & sourceZoneSalary.ToString & " > " & X14.ToString & ")"
                    End If
                End If

                ' One target with no blocker is enough to enable Confirm.
                If X2 = 0 Then
                    canMerge = True
                End If
                ' The flag carries the target zone id C4 and that target's blocker value X2.
                IO_AddFlag(0, Y1, "Merge into this Zone", "FLAG", C4, X2, 0, 1, 0)
                ' The title is moved up 4 pixels so it sits level with the flag.
                Y1 -= 4
                S = "Merge '" & locationName & "' into '" & conVoteZoneName & "'"
                IO_AddText(S, 50, Y1, 500, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                Y1 += 26

                Y10 = Y1
                If costText.Length > 0 Then Y1 += IO_AddTextAndReturnHeight(costText, 50, Y1, 750, IO_ColNr.Black, IO_FontNr.Regular)
                ' Each target block takes at least 40 pixels, even when its bullet text is short.
                Y1 = Max(Y10 + 40, Y1 + 20)
                Y1 += 20
            End If
        Next I
        ' Both versions show the cost. Only the 0/1 argument and the tooltip differ when no target
        ' is valid.
        If canMerge Then
            IO_AddButton("Confirm orders [" & minCost.ToString & "pp]", 0, Y1, 300, "CONFIRM", 1, 0, "Go ahead and merge with flagged Zone", cp, 4)
        Else
            IO_AddButton("Confirm orders [" & minCost.ToString & "pp]", 0, Y1, 300, "CONFIRM", 1, 1, "No valid options", cp, 4)
        End If

        IO_AddButton("Abort", 0 + 350, Y1, 200, "ABORT", 1, 0, "Ignore this merger. For now....", cp, 4)
        Y1 += 60

        ''---------------------------------------------------------------------------------------

        S = Helper_TextExtro(3, instance1id)
        IO_AddText(S, 0, Y1, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        ''--------------------------------------------
        Y1 += 25
        ''-------------------------------------------------------------



    End Sub
#End Region

End Class
