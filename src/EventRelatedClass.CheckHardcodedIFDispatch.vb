Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Dispatches a numbered condition code to its check. Most codes return a count, an id or 1/0,
    ''' and any unhandled code returns -1. Codes 47, 55 and 70 also change stored data when called.
    ''' </summary>
    Public Function checkHardcodedIF(ByVal hardcodedNr As Integer, ByVal storyID As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer, Optional ByVal extra1 As Integer = -1) As Integer
        'Returns like True or False

        If hardcodedNr = 1 Then 'Skill
            If instance2id = 1 Then
                ' Both branches are identical except the ninth argument, which is True only when
                ' instance2id is 1.
                Return CheckHardcoded_SkillRoll(storyID, instance1id, True, 100, True, False, False, False, True, False)
            Else
                Return CheckHardcoded_SkillRoll(storyID, instance1id, True, 100, True, False, False, False, False, False)
            End If

        ElseIf hardcodedNr = 2 Then 'Card count neighbour regime zones
            Return CheckHardcoded_CardIdCount(storyID, instance1id)

        ElseIf hardcodedNr = 3 Then 'Instance2id in percent Instance1id chance of false
            Return Helper_GetInversePercentage(storyID, instance1id, instance2id)

        ElseIf hardcodedNr = 4 Then 'Power points in zone
            Return CheckHardcoded_PowerPointsInZone(storyID, instance1id, instance2id, extra1)

        ElseIf hardcodedNr = 5 Then 'Roll needed to make for specific character
            Return CheckHardcoded_SkillRoll_WhoMadeRoll(storyID, instance1id)

        ElseIf hardcodedNr = 6 Then 'Slot size of Instance1id character location of Instance2id character
            Dim j, i, k As Integer

            i = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 184, 0, 0))
            j = game.Data.StringListObj(i).GetDataCount(2, storyID)

            ' An instance1id of 0 returns the raw count itself instead of the slot size.
            If instance1id = 0 Then
                Return j
            End If

            ' Maps the count to a slot size. For example, a count of 3 gives 16, and anything
            ' above 8 stays capped at 60. A count of 0 or less leaves k at 0.
            If j = 1 Then
                k = 4
            ElseIf j = 2 Then
                k = 8
            ElseIf j = 3 Then
                k = 16
            ElseIf j = 4 Then
                k = 28
            ElseIf j = 5 Then
                k = 44
            ElseIf j = 6 Then
                k = 52
            ElseIf j = 7 Then
                k = 56
            ElseIf j = 8 Then
                k = 60
            ElseIf j > 8 Then
                k = 60
            End If

            Return k

        ElseIf hardcodedNr = 7 Then 'Instance1 = what, Instance2id = what
            Return CheckHardcoded_RandomCityZone(storyID, instance1id, instance2id)

        ElseIf hardcodedNr = 8 Then 'Get random regime binary1 based on weight
            Return CheckHardcoded_RandomBinaryTech(storyID, instance1id)

        ElseIf hardcodedNr = 9 Then 'Returns random asset based on assetZoneRelevance
            Return CheckHardcoded_RandomMineAsset(storyID, instance1id, instance2id)

        ElseIf hardcodedNr = 10 Then 'Get asset info
            Return CheckHardcoded_AssetInfo(storyID, instance1id, instance2id)

        ElseIf hardcodedNr = 11 Then 'Asset family info
            Return CheckHardcoded_AssetFamilyLevel(storyID, instance1id, -1, -1, False)

        ElseIf hardcodedNr = 12 Then 'Has feat
            Return CheckHardHasFeat(storyID, instance1id)

        ElseIf hardcodedNr = 13 Then 'Highest character id
            Return CheckHighestCharId()

        ElseIf hardcodedNr = 14 Then 'Total amount spies
            Return CheckHardcoded_TotalSpies(storyID, instance1id)

        ElseIf hardcodedNr = 15 Then 'CheckHardcoded_FactionId (storyid)
            Return CheckHardcoded_FactionId(storyID, instance1id)

        ElseIf hardcodedNr = 16 Then 'Diplomatic modifier
            Return CheckHardcoded_DiplomaticModifier(storyID, instance1id)

        ElseIf hardcodedNr = 17 Then 'Zone hex count
            Return CheckHardcoded_ZoneHexCount(storyID)

        ElseIf hardcodedNr = 18 Then 'Zone Hex Perk
            Return CheckHardcoded_ZoneHexPerks(storyID, instance1id, instance2id)

        ElseIf hardcodedNr = 19 Then 'Specific character feat count
            Return CheckHardcoded_UnitFeatCount(storyID, instance1id, True)

        ElseIf hardcodedNr = 20 Then 'Unit to make sub for
            Return CheckHardcoded_UnitSubCount(storyID)

        ElseIf hardcodedNr = 21 Then 'Random not known discovery tech
            Return CheckHardcoded_RandomDiscoveryTech(storyID, instance1id)

        ElseIf hardcodedNr = 22 Then 'Is prospect capable
            Return CheckHardcoded_MakeProspectDisvoery(storyID)

        ElseIf hardcodedNr = 23 Then 'Is Archeology capable
            Return CheckHardcoded_MakeArcheologyDisvoery(storyID)

        ElseIf hardcodedNr = 24 Then
            Return CheckHardcoded_3rdPartyCharRecruit(storyID, instance1id, instance2id)

        ElseIf hardcodedNr = 25 Then 'Decrease level by 1
            Return CheckHardcoded_AssetDecreaseLevel(storyID, instance1id, instance2id)

        ElseIf hardcodedNr = 26 Then 'JOB LEADER
            Return CheckHardcoded_JobLeader(storyID, instance1id, instance2id)

        ElseIf hardcodedNr = 27 Then 'Relationship adjust
            Return CheckHardcoded_ProfileRelationRoll(storyID, instance1id, instance2id)

        ElseIf hardcodedNr = 28 Then 'Get zone
            Return CheckHardcoded_CharZoneId(storyID)

        ElseIf hardcodedNr = 29 Then 'Seniority ranking of char id 1 (pause excluded) based on srole 3 and level
            Return Helper_GetCharacterSeniorityRanking(storyID, instance1id, instance2id)

        ElseIf hardcodedNr = 30 Then
            Return CheckHardHasRegimeFeat(storyID, instance1id)

        ElseIf hardcodedNr = 31 Then 'Returns random neighbour zone
            Return CheckRandomZoneNeighbour(storyID, instance1id)

        ElseIf hardcodedNr = 32 Then 'Returns zone id of from historical unit
            Return CheckHardcoded_HistoricalUnitZoneId(storyID)

        ElseIf hardcodedNr = 33 Then 'Returns regime id of hq unit of regime
            Return CheckLocIDofRegimeId(storyID, instance1id)

        ElseIf hardcodedNr = 34 Then 'Returns x,y coord of location id
            Return CheckCoordOfLocId(storyID)

        ElseIf hardcodedNr = 35 Then 'Sets x,y of promise, instance1id = mission id, instance2id = extra id, returns slot
            Return CheckSetPromiseXY(storyID, instance1id, instance2id)

        ElseIf hardcodedNr = 36 Then 'Gets free promise id, returns slot in strinlgist
            Return CheckPromiseId(storyID)

        ElseIf hardcodedNr = 37 Then
            Return CheckFreeHexFeatXY(storyID)

        ElseIf hardcodedNr = 38 Then
            Return CheckFreeFreeFolkXY(storyID)

        ElseIf hardcodedNr = 39 Then 'Gets number of OR for specific character, instance1id determines if job or corridor position, (<=5 = job)
            Return CheckJobOrCabinetFeatCount(storyID, instance1id)

        ElseIf hardcodedNr = 40 Then 'Is regime at war with major faction
            Return CheckAtWarWithMajor(storyID)

        ElseIf hardcodedNr = 41 Then 'Gets x,y coord of zone based on target hq
            Return CheckCoordOfZoneId(storyID)

        ElseIf hardcodedNr = 42 Then 'Gets profile ID type 345 (Trade House) based on location
            Return CheckTradeHouseBorders(storyID, instance1id, instance2id)

        ElseIf hardcodedNr = 43 Then 'Get auction success chance
            Return CheckMTHAuction(storyID, instance1id, -1)

        ElseIf hardcodedNr = 44 Then 'Get coastal hex, instance1 = neighbour preference, returns coordinate slot in stringlist (95)
            Return CheckCoastHexXY(storyID, instance1id)

        ElseIf hardcodedNr = 45 Then
            Return CheckRandomLeaderForMTH(storyID, instance1id, 0)

        ElseIf hardcodedNr = 46 Then 'Get number of item1 in storage HQ
            Dim j, k As Integer

            k = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

            ' The zone id comes from column 6 of the story's row; 0 or below returns 0 with no
            ' lookup.
            j = Val(game.Data.StringListObj(k).GetData(0, storyID, 6)) 'Zone

            If j > 0 Then
                j = game.HandyFunctionsObj.GetLocationByID(j)

                If j > -1 Then
                    Dim slot, itemcount As Integer
                    slot = game.Data.LocObj(j).HQ

                    If slot > -1 Then
                        itemcount = game.Data.UnitObj(slot).items.list.FindWeight(instance1id, -1, -1, -1, -1, -1)
                        Return itemcount
                    End If
                End If
            End If

            Return 0

        ElseIf hardcodedNr = 47 Then 'Check trade convoy combatvalue
            Dim j, k As Integer

            k = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
            ' Negative stored values are read as 0.
            j = Val(game.Data.StringListObj(k).GetData(0, storyID, 1)) 'Combat combat
            j = Math.Max(0, j)

            ' Only a positive instance1id adds to the stored value and writes it back. Zero or
            ' negative values just read it.
            If instance1id > 0 Then
                j += instance1id
                game.Data.StringListObj(k).SetData(0, storyID, 1, j, False)
            End If

            Return j

        ElseIf hardcodedNr = 48 Then 'Zone count
            Return CheckHardcoded_ZoneCount(storyID)

        ElseIf hardcodedNr = 49 Then 'Mine Asset count Extend
            Return CheckHardcoded_MineExtend(storyID, instance1id)

        ElseIf hardcodedNr = 50 Then 'Asset Sub family levels percentage
            Return CheckHardcoded_AssetSubTypesLevelsPerc(storyID, instance1id, instance2id, -1, False)

        ElseIf hardcodedNr = 51 Then 'Get number of item1 in storage HQ and in the zone
            Dim j, k As Integer

            k = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

            j = Val(game.Data.StringListObj(k).GetData(0, storyID, 6)) 'Zone

            If j > 0 Then
                Dim slot, itemcount, zoneItemCount As Integer
                j = game.HandyFunctionsObj.GetLocationByID(j)
                itemcount = 0
                zoneItemCount = 0

                If j > -1 Then
                    slot = game.Data.LocObj(j).HQ
                    ' Code 51 counts items lying in the zone as well as in its HQ. A zone with no
                    ' HQ still returns its own zone count.
                    zoneItemCount = game.Data.LocObj(j).items.list.FindWeight(instance1id, -1, -1, -1, -1, -1)

                    If slot > -1 Then
                        itemcount = game.Data.UnitObj(slot).items.list.FindWeight(instance1id, -1, -1, -1, -1, -1)
                    End If
                End If

                Return itemcount + zoneItemCount
            End If

            Return 0

        ElseIf hardcodedNr = 52 Then 'Returns random neighbour zone
            Return CheckCultureZoneNeighbour(storyID, instance1id)

        ElseIf hardcodedNr = 53 Then 'Returns true or false if char is computer controlled
            Return CheckComputerLeader()

        ElseIf hardcodedNr = 54 Then 'SHOW MTH
            Dim i, j, k, l, m, slot, bidState As Integer

            k = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
            l = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))


            Dim neiWeightList As SimpleList = New SimpleList
            For j = 0 To game.Data.StringListObj(k).Length
                If storyID = CInt(Val(game.Data.StringListObj(k).Data(j, 0))) Then 'Storyid = place where offer will be open
                    m = Val(game.Data.StringListObj(k).Data(j, 1)) 'Zoneid
                    slot = Val(game.Data.StringListObj(k).Data(j, 2)) '2 = slot

                    i = Val(game.Data.StringListObj(l).GetData(0, m, 11)) 'Auction ID
                    bidState = Val(game.Data.StringListObj(l).GetData(0, m, 4))    'Currently open for bids (1 = wait for round 5)

                    ' Three filters. A positive instance1id matches that auction id only. 0
                    ' matches any zone with an auction. 999 matches only zones whose auction is
                    ' open for bids (state 1).
                    If (i = instance1id And instance1id > 0) Or (i > 0 And instance1id = 0) Or (i > 0 And instance1id = 999 And bidState = 1) Then
                        ' With 999 the slot is collected, otherwise the zone id, so the meaning of
                        ' the return value depends on instance1id.
                        If instance1id = 999 Then
                            neiWeightList.Add(slot, 100, 0, 0, 0, 0, 0, True, False)

                        Else
                            neiWeightList.Add(m, 100, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            Next

            If neiWeightList.Counter > -1 Then
                ' The seed depends only on round, game id and story, so asking twice in the same
                ' round gives the same zone. CInt rounds GameID / 1000 to the nearest integer. For
                ' example, round 3, game id 12345 and story 2 give 3 * 12 + 2 * 1002 = 2040.
                m = neiWeightList.GetRandomIdbasedOnWeightWithSeed(game.Data.Round * CInt(game.Data.GameID / 1000) + storyID * 1002)
                Return m
            Else
                Return 0
            End If
        ElseIf hardcodedNr = 55 Then 'Buy Liquidate Asset
            Dim k, l, slot, value, price As Integer
            Dim assetName As String

            k = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0)) 'SSF Slots
            l = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0)) 'Name list
            Dim ssflist As SimpleList = game.EventRelatedObj.republicaObj.Helper_SSFprices(-1, -1) 'Get asset Values 
            value = ssflist.FindNr(instance1id, -1, -1, -1, -1, -1) 'Look for  value

            ' Code 55 matches the asset id against column 1 of the SSF slots, while code 70
            ' matches it against column 2.
            slot = game.Data.StringListObj(k).FindRow2(0, storyID, 1, instance1id)

            If value > -1 And slot > -1 Then 'There is such an asset in the database
                ' The sale price is half the listed value, using Math.Round's round-half-to-even.
                ' A value of 250 gives 125, and 125 gives 62.
                price = Math.Round(ssflist.Weight(value) / 2)
                assetName = game.Data.StringListObj(l).GetData(0, instance1id, 1)
                game.EventRelatedObj.AddLeaderLog(0, assetName & " (SSF) has been sold.")
                ' The name is read before the row is removed. The caller adds the returned price,
                ' as the log text already says the asset is gone.
                game.Data.StringListObj(k).RemoveRow(slot) 'Remove from asset list

                Return price 'Add Ecu
            ElseIf value = -1 And slot > -1 Then 'There Is no such an asset in the database but the stringlist has a row for it
                ' With no listed value the price is a random multiple of 10 from Next(10, 25).
                price = DrawMod.RandyNumber.Next(10, 25) * 10
                assetName = game.Data.StringListObj(l).GetData(0, instance1id, 1)
                game.EventRelatedObj.AddLeaderLog(0, assetName & " (SSF) has been liquidated.")
                game.Data.StringListObj(k).RemoveRow(slot) 'Remove from asset list

                Return price 'Add Ecu
            Else
                Return 0
            End If
        ElseIf hardcodedNr = 56 Then 'Is SSF in the list
            Dim k, l, m As Integer

            k = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0)) 'SSF Slots
            l = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0)) 'Name list

            m = game.Data.StringListObj(k).FindRow2(0, storyID, 1, instance1id)

            If m > -1 Then
                Return 1
            Else
                Return 0
            End If

        ElseIf hardcodedNr = 60 Then 'Returns if card is available, returns true or false on storyid, storyid = card
            ' When politics is disabled, codes 60 to 65 skip their branch and fall through to the
            ' -1 at the end.
            If game.EventRelatedObj.Helper_PolticsEnabled() Then
                Return republicaObj.CheckRepublicaCard_GeneralIF(game.Data.Turn, storyID)
            End If

        ElseIf hardcodedNr = 61 Then 'Returns if target is a valid target based a target logic, returns true or false on storyid, storyid = card
            If game.EventRelatedObj.Helper_PolticsEnabled() Then
                Return republicaObj.CheckRepublicaCard_TargetLogicIF(game.Data.Turn, storyID, instance1id, False)
            End If

        ElseIf hardcodedNr = 62 Then 'Returns if card is available for computer, returns weight on storyid, storyid = card
            If game.EventRelatedObj.Helper_PolticsEnabled() Then
                Return republicaObj.CheckRepublicaCard_GeneralWEIGHT(game.Data.Turn, storyID)
            End If

        ElseIf hardcodedNr = 63 Then 'Favor/renoun gained
            If game.EventRelatedObj.Helper_PolticsEnabled() Then
                Dim slotIR2, sl, a, assetId As Integer

                slotIR2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
                sl = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))
                a = storyID
                assetId = Val(game.Data.StringListObj(slotIR2).GetData(0, a, 13))
                ' Renown is (30 - column 49) / 3, rounded to an Integer, and never below 0. Column
                ' 49 at 10 gives 20 / 3, stored as 7; at 35 or above it gives 0.
                Dim renounCount As Integer = (30 - CInt(Val(game.Data.StringListObj(slotIR2).GetData(0, a, 49)))) / 3
                If renounCount < 0 Then
                    renounCount = 0
                End If

                'Prestige gained by unit leader (from asset data itself)
                If assetId > 0 Then
                    ' A linked asset replaces the computed renown entirely with column 15 of that
                    ' asset's row; the two are not added.
                    renounCount = Val(game.Data.StringListObj(sl).GetData(0, assetId, 15))
                End If

                Return renounCount
            End If 'Favor/Renoun


        ElseIf hardcodedNr = 64 Then 'Returns hq leader id best suited for a particular mission (accounts for skill and social standing)

            If game.EventRelatedObj.Helper_PolticsEnabled() Then
                Dim slotIR2, sl, w, v, a, u As Integer

                slotIR2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
                sl = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))
                Dim SimList As SimpleList = New SimpleList '2=turn,3story,4=counter2,value

                'Loop trough assets
                For a = 0 To game.Data.StringListObj(slotIR2).Length
                    v = Val(game.Data.StringListObj(slotIR2).Data(a, 5)) 'Get storyid of asset in lisr
                    If v = storyID Then
                        w = Val(game.Data.StringListObj(slotIR2).Data(a, 6)) 'Get operation 
                        ' Code 64 accepts operations 2 to 10, while code 65 below also accepts
                        ' operation 1.
                        If w >= 2 And w <= 10 Then 'Ignore defend regime operations
                            u = Val(game.Data.StringListObj(slotIR2).Data(a, 0)) 'Slot in list
                            Dim assetId As Integer = Val(game.Data.StringListObj(slotIR2).GetData(0, u, 13))
                            Dim renounCount As Integer = (30 - CInt(Val(game.Data.StringListObj(slotIR2).GetData(0, u, 49)))) / 3
                            If renounCount < 0 Then
                                renounCount = 0
                            End If

                            'Prestige gained by unit leader (from asset data itself)
                            If assetId > 0 Then
                                renounCount = Val(game.Data.StringListObj(sl).GetData(0, assetId, 15))
                            End If

                            Dim neiSen As Integer = Helper_GetCharacterSeniorityRanking(storyID, u, 0)
                            ' Seniority cuts renown by up to half. Renown 20 with a seniority
                            ' ranking of 40 loses Round(20 * 0.5 * 40 / 100) = 4, leaving 16.
                            renounCount -= Math.Round(renounCount * 0.5 * neiSen / 100)
                            SimList.Add(u, renounCount, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                Next

                If SimList.Counter > -1 Then
                    ' Codes 64 and 65 both return the first id after sorting, but sort in opposite
                    ' directions (SortHighSpeed here, ReverseSortHighSpeed in 65).
                    SimList.SortHighSpeed()
                    Return SimList.Id(0)
                Else
                    Return 0
                End If
            End If

        ElseIf hardcodedNr = 65 Then 'Returns hq leader id  with highest audience in cabinet based on renoun
            If game.EventRelatedObj.Helper_PolticsEnabled() Then
                Dim slotIR2, sl, w, v, a, j As Integer

                slotIR2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
                sl = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))
                Dim SimList As SimpleList = New SimpleList '2=turn,3story,4=counter2,value

                'Loop trough assets
                For a = 0 To game.Data.StringListObj(slotIR2).Length
                    v = Val(game.Data.StringListObj(slotIR2).Data(a, 5)) 'Get storyid of asset in lisr
                    If v = storyID Then
                        w = Val(game.Data.StringListObj(slotIR2).Data(a, 6)) 'Get operation 
                        If w >= 1 And w <= 10 Then 'Ignore defend regime operations
                            j = Val(game.Data.StringListObj(slotIR2).Data(a, 0)) 'Slot in list
                            Dim assetId As Integer = Val(game.Data.StringListObj(slotIR2).GetData(0, j, 13))
                            Dim hqLeaderId As Integer = Val(game.Data.StringListObj(sl).GetData(0, assetId, 6))
                            ' Only the unit recorded as the asset's HQ leader is counted. Rows
                            ' with no asset id (0) are dropped here.
                            If assetId > 0 And hqLeaderId = j Then
                                Dim renounCount As Integer = (30 - CInt(Val(game.Data.StringListObj(slotIR2).GetData(0, j, 49)))) / 3
                                If renounCount < 0 Then
                                    renounCount = 0
                                End If

                                'Prestige gained by unit leader (from asset data itself)
                                If assetId > 0 Then
                                    renounCount = Val(game.Data.StringListObj(sl).GetData(0, assetId, 15))
                                End If

                                SimList.Add(j, renounCount, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                Next

                If SimList.Counter > -1 Then
                    SimList.ReverseSortHighSpeed(False)
                    Return SimList.Id(0)
                Else
                    Return 0
                End If

            End If

        ElseIf hardcodedNr = 66 Then
            Dim slotIR2, sl, a, assetId As Integer

            slotIR2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            sl = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))
            a = storyID
            assetId = Val(game.Data.StringListObj(slotIR2).GetData(0, a, 13)) 'Prof limit

            Return assetId

        ElseIf hardcodedNr = 67 Then 'Returns if country has any active agreement promise
            Return CheckPromiseCount()

        ElseIf hardcodedNr = 68 Then 'Returns which regime id has the lowest bribes stat
            Dim k, p As Integer

            k = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
            p = Val(game.Data.StringListObj(k).GetData(9, storyID, 0))

            Return p

        ElseIf hardcodedNr = 69 Then 'Returns sla ltve of a specific deployed mission for an asset
            Dim slotIR2, j As Integer

            slotIR2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            j = Val(game.Data.StringListObj(slotIR2).GetData2(6, storyID, 7, instance1id, 0))

            Return j

        ElseIf hardcodedNr = 70 Then 'Remove SSF asset
            Dim l, m, n, o, p, q, r As Integer
            Dim assetName As String

            l = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0)) 'SSF Slots
            m = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0)) 'Name list
            n = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0)) 'regime

            Dim ssflist As SimpleList = game.EventRelatedObj.republicaObj.Helper_SSFprices(-1, -1) 'Get asset Values 
            o = -1

            ' There is no early exit, so with duplicate asset ids the last matching index wins.
            For p = 0 To ssflist.Counter
                If ssflist.Data5(p) = instance1id Then 'Look for asset id
                    o = p
                End If
            Next

            q = game.Data.StringListObj(l).FindRow2(0, storyID, 2, instance1id)

            If q > -1 Then
                ' Column 1 of the matched slot row is the key into the name list, not the asset id
                ' itself.
                r = Val(game.Data.StringListObj(l).Data(q, 1))

                If o > -1 And q > -1 Then 'There is such an asset in the database
                    Dim price As Integer = Math.Round(ssflist.Weight(o) / 2)
                    assetName = game.Data.StringListObj(m).GetData(0, r, 1)
                    game.EventRelatedObj.AddLeaderLog(0, assetName & " (SSF) has been removed by force.")
                    game.Data.StringListObj(l).RemoveRow(q) 'Remove from asset list

                    Return price 'Add Ecu
                ElseIf o = -1 And q > -1 Then 'There Is no such an asset in the database but the stringlist has a row for it
                    Dim price As Integer = DrawMod.RandyNumber.Next(10, 25) * 10
                    assetName = game.Data.StringListObj(m).GetData(0, r, 1)
                    game.EventRelatedObj.AddLeaderLog(0, assetName & " (SSF) has been removed by force.")
                    game.Data.StringListObj(l).RemoveRow(q) 'Remove from asset list

                    Return price 'Add Ecu
                End If
            End If
            Return 0

        ElseIf hardcodedNr = 71 Then
            Dim slotIR2, p As Integer

            slotIR2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 184, 0, 0))
            p = Val(game.Data.StringListObj(slotIR2).GetData2(2, storyID, 1, instance1id, 0))

            Return p

        ElseIf hardcodedNr = 72 Then 'Returns random asset id in region
            Dim slotIR, slotIR2, a, b, c, d, e, counter, slotIR3 As Integer
            slotIR = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))
            ' A feudal level below 1 returns 0 before any asset is scanned.
            counter = Val(game.Data.StringListObj(slotIR).GetData2(0, storyID, 1, "feudalLevel", 2))

            If counter < 1 Then
                Return 0
            End If

            slotIR2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))
            Dim SimList As SimpleList = New SimpleList '2=turn,3story,4=counter2,value

            'Loop trough assets
            For a = 0 To game.Data.StringListObj(slotIR2).Length
                'Is asset from story regime
                e = Val(game.Data.StringListObj(slotIR2).Data(a, 3))

                If e = storyID Then
                    b = Val(game.Data.StringListObj(slotIR2).Data(a, 16)) 'Regionid
                    If b > 0 Then
                        c = Val(game.Data.StringListObj(slotIR2).Data(a, 0))
                        SimList.Add(c, 100, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next

            If SimList.Counter > -1 Then
                'Since all results have same weight theyre random
                d = SimList.GetRandomIdbasedOnWeightWithSeed(game.Data.GameID * game.Data.Round)
                ' The picked id is used as the row key in list 200, and its column 16 is the region
                ' returned. A 0 or missing region returns 0.
                slotIR3 = Val(game.Data.StringListObj(slotIR2).GetData(0, d, 16))

                If slotIR3 > 0 Then
                    Return slotIR3 'Returns the targe tregion
                Else
                    Return 0
                End If
            Else
                Return 0
            End If

        ElseIf hardcodedNr = 73 Then 'Check if able to improve
            Dim slotIR2, slotIR, currentSys, x, y, relStat, dipRel, diptrade, dipres, dipPact, relStatSum As Integer

            slotIR = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))
            currentSys = Val(game.Data.StringListObj(slotIR).GetData2(0, storyID, 1, "currentSystem", 2))
            slotIR2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 275, 0, 0))

            'Get relations stats
            x = storyID
            y = instance1id
            relStat = Val(game.Data.StringListObj(slotIR2).GetData3(0, x, 1, y, 2, "relation", 3))
            dipRel = Val(game.Data.StringListObj(slotIR2).GetData3(0, x, 1, y, 2, "diprel", 3))
            diptrade = Val(game.Data.StringListObj(slotIR2).GetData3(0, x, 1, y, 2, "diptrade", 3))
            dipres = Val(game.Data.StringListObj(slotIR2).GetData3(0, x, 1, y, 2, "dipres", 3))
            dipPact = Val(game.Data.StringListObj(slotIR2).GetData3(0, x, 1, y, 2, "dippact", 3))
            relStatSum = dipRel + diptrade + dipres + dipPact

            ' At least one diplomatic tie is required; the sum of the four dip stats must reach 1.
            If relStatSum < 1 Then
                Return 0
            ElseIf currentSys < 1 Or currentSys = 1 Or currentSys = 3 Or currentSys = 9 Then
                Return 0
            Else
                Return 1
            End If

        ElseIf hardcodedNr = 74 Then 'Check if able to improve
            Dim slotIR2, relStat, dipRel, diptrade, dipres, dipPact, relStatSum, minToolow, x, y As Integer
            slotIR2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 275, 0, 0))

            x = storyID
            y = instance1id
            relStat = Val(game.Data.StringListObj(slotIR2).GetData3(0, x, 1, y, 2, "relation", 3))
            dipRel = Val(game.Data.StringListObj(slotIR2).GetData3(0, x, 1, y, 2, "diprel", 3))
            diptrade = Val(game.Data.StringListObj(slotIR2).GetData3(0, x, 1, y, 2, "diptrade", 3))
            dipres = Val(game.Data.StringListObj(slotIR2).GetData3(0, x, 1, y, 2, "dipres", 3))
            dipPact = Val(game.Data.StringListObj(slotIR2).GetData3(0, x, 1, y, 2, "dippact", 3))

            relStatSum = dipRel + diptrade + dipres + dipPact
            minToolow = 80 'Beyond this value we assume player would not sue for peace

            ' The relation threshold grows with the number of diplomatic ties. A sum of 0 or 1
            ' gives 40, 2 gives 50, 3 or 4 give 60, 5 to 8 give 70, and more than 8 keeps 80. For
            ' example, a sum of 3 with relation 55 returns 1.
            If relStatSum <= 1 Then
                minToolow = 40
            ElseIf relStatSum <= 2 Then
                minToolow = 50
            ElseIf relStatSum <= 4 Then
                minToolow = 60
            ElseIf relStatSum <= 8 Then
                minToolow = 70
            End If

            If relStat <= minToolow Then
                Return 1
            Else
                Return 0
            End If

        ElseIf hardcodedNr = 75 Then 'Get total number of members in weapon
            Dim slotIR, slot2, a, b As Integer

            slotIR = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0)) 'Factiosn
            slot2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0)) 'Zones

            a = Val(game.Data.StringListObj(slotIR).GetData(0, storyID, 12)) 'Get zoneId of determined weapon
            b = Val(game.Data.StringListObj(slot2).GetData(6, a, 0)) 'Count army members


            Return b

        ElseIf hardcodedNr = 76 Then 'Gets number of subs in HQ of unit
            Return CheckHardcoded_UnitSubCountHQ(storyID)

        ElseIf hardcodedNr = 77 Then 'Gets the neighbour regoon if same rank is exact
            Dim SimList As SimpleList
            SimList = helper_GetZoneNeighbourSlots(instance1id)
            Dim a, zoneRegList, zoneRegimeId, relTier, zoneRegimeRankId, c As Integer

            zoneRegList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

            If SimList.Counter > -1 Then
                Dim simList2 As SimpleList = New SimpleList
                For a = 0 To SimList.Counter
                    zoneRegimeId = Val(game.Data.StringListObj(zoneRegList).Data(SimList.Id(a), 8))
                    ' Skips zones held by the story regime or by the regime whose turn it is.
                    If Not zoneRegimeId = storyID And Not zoneRegimeId = game.Data.RegimeObj(game.Data.Turn).id Then 'Is not own stats and not neutral
                        zoneRegimeRankId = game.HandyFunctionsObj.GetRegimeByID(storyID)
                        c = game.HandyFunctionsObj.GetRegimeByID(zoneRegimeId)

                        If zoneRegimeRankId > -1 And c > -1 Then
                            relTier = game.Data.RegimeObj(zoneRegimeRankId).RegimeRel(c)

                            ' The relation tier must equal instance2id exactly.
                            If relTier = instance2id Then
                                simList2.AddWeight(zoneRegimeId, 100, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                    End If
                Next

                If simList2.Counter > -1 Then
                    'Since all results have same weight theyre random
                    zoneRegimeId = simList2.GetRandomIdbasedOnWeightWithSeed(game.Data.GameID * game.Data.Round)
                    Return zoneRegimeId

                Else
                    Return 0
                End If
            Else
                Return 0
            End If


        ElseIf hardcodedNr = 78 Then
            Dim storyZone, slotIR, a, zoneRegimeId, relTier, storyRegimeZoneRankId, zoneRankId, c As Integer

            'Get storyRegime zoneRank'
            storyRegimeZoneRankId = checkHardcodedIF(28, storyID, 0, 0, -1)
            slotIR = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0)) 'IR2
            storyZone = Val(game.Data.StringListObj(slotIR).GetData(0, storyID, 5))

            Dim simList2 As SimpleList = New SimpleList
            For a = 0 To game.Data.StringListObj(slotIR).Length
                zoneRegimeId = Val(game.Data.StringListObj(slotIR).Data(a, 5))
                c = Val(game.Data.StringListObj(slotIR).Data(a, 0))
                ' Candidates share the story's column-5 value, exclude the story row itself, and
                ' need a tier of 3 or 4 in column 6.
                If zoneRegimeId = storyZone And Not c = storyID Then 'Is not own stats and not neutral
                    relTier = Val(game.Data.StringListObj(slotIR).Data(a, 6))
                    If relTier = 3 Or relTier = 4 Then
                        zoneRankId = checkHardcodedIF(28, c, 0, 0, -1)
                        If zoneRankId = storyRegimeZoneRankId Then
                            simList2.Add(c, 100, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            Next

            If simList2.Counter > -1 Then
                'Since all results have same weight theyre random
                Return simList2.GetRandomIdbasedOnWeightWithSeed(game.Data.GameID * game.Data.Round)
            Else
                Return 0
            End If

        ElseIf hardcodedNr = 79 Then 'Get Storyregime job prestige
            Dim a, slotIR, slotIR2 As Integer

            slotIR = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            slotIR2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))

            a = Val(game.Data.StringListObj(slotIR).GetData(0, storyID, 13))

            If a > 0 Then
                Dim prestige As Integer = Val(game.Data.StringListObj(slotIR2).GetData(0, a, 17))

                Return prestige
            Else
                Return 0
            End If

        ElseIf hardcodedNr = 80 Then 'Get Cleansing Facility
            Dim i, j, k, l, a, m, slot, bidState As Integer

            j = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
            k = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))
            l = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))

            'Loop battle slots
            Dim neiWeightList As SimpleList = New SimpleList
            For a = 0 To game.Data.StringListObj(j).Length
                If storyID = CInt(Val(game.Data.StringListObj(j).Data(a, 0))) Then 'Storyid = place where offer will be open
                    m = Val(game.Data.StringListObj(j).Data(a, 1)) 'Zoneid
                    slot = Val(game.Data.StringListObj(j).Data(a, 2)) '2 = slot

                    i = Val(game.Data.StringListObj(k).GetData(0, m, 11)) 'Auction ID
                    bidState = Val(game.Data.StringListObj(k).GetData(0, m, 4))    'Currently open for bids (1 = wait for round 5)

                    'Simpleweightlist add unit id weight slot
                    Dim bribepower As Integer = Val(game.Data.StringListObj(l).GetData(9, slot, 0))
                    ' Only slots with positive bribe power are collected; the power is stored with
                    ' each entry.
                    If bribepower > 0 Then
                        If (i = instance1id And instance1id > 0) Or (i > 0 And instance1id = 0) Or (i > 0 And instance1id = 999 And bidState = 1) Then
                            If instance1id = 999 Then
                                neiWeightList.Add(slot, 100, bribepower, 0, 0, 0, 0, True, False)

                            Else
                                neiWeightList.Add(m, 100, bribepower, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If

                End If
            Next

            If neiWeightList.Counter > -1 Then
                'Since all results have same weight theyre random
                a = neiWeightList.GetRandomIdbasedOnWeightWithSeed(game.Data.Round * CInt(game.Data.GameID / 1000) + storyID * 1002)
                ' The draw returns the collected id, and FindData then reads a stored value for
                ' that id.
                m = neiWeightList.FindData(a, 1)
                Return m

            Else
                Return 0
            End If

        ElseIf hardcodedNr = 81 Then 'Returns highest seniority hq unit of unit source
            Dim slotIR, zoneID, slotIR2, a, b, c, d, e, f, g, h As Integer

            slotIR = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            slotIR2 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))
            zoneID = storyID 'IR2 lcoation zone
            Dim simList As SimpleList = New SimpleList

            'Get all units of story loc
            For a = 0 To game.Data.StringListObj(slotIR2).Length
                b = Val(game.Data.StringListObj(slotIR2).Data(a, 3)) 'Location zone
                If b = zoneID Then
                    c = Val(game.Data.StringListObj(slotIR2).Data(a, 0)) 'Slot of unit id
                    d = Val(game.Data.StringListObj(slotIR2).Data(a, 11))
                    simList.Add(c, d, 0, 0, 0, 0, 0, True, False) 'Add leader
                End If
            Next

            simList.Sort()
            ' Seeded from game id, round and turn, so rerunning within the same turn of the same
            ' game draws the same sequence. Next(50, 100) yields 50 to 99, scaling each weight to
            ' between half and just under full.
            Dim rand As New Random(game.Data.GameID + game.Data.Round * (game.Data.Turn + 1))

            'Now get the most senior high rank hq unit id
            Dim simList2 As SimpleList = New SimpleList
            If simList.Counter > -1 Then
                For a = 0 To game.Data.StringListObj(slotIR).Length
                    e = Val(game.Data.StringListObj(slotIR).Data(a, 5))

                    If e = zoneID Then
                        f = Val(game.Data.StringListObj(slotIR).Data(a, 6)) 'Operation
                        g = Val(game.Data.StringListObj(slotIR).Data(a, 7))

                        ' Only operations 2 to 10 take part, and 8 is skipped as well.
                        If f > 1 And f <= 10 And f <> 8 Then 'No pause
                            c = Val(game.Data.StringListObj(slotIR).Data(a, 0)) 'Unit id

                            b = Helper_GetCharacterSeniorityRanking(zoneID, c, 0) 'Num of characters working in irtarget regime and lower senior ranks
                            d = Helper_GetCharacterSocialStandingRanking(zoneID, c) 'Num of characters working in irtarget regime and lower social rank

                            h = Val(game.Data.StringListObj(slotIR).Data(a, 13)) 'Prof
                            If h > 0 Then
                                e = simList.FindNr(h, -1, -1, -1, -1, -1)
                                ' Weight per unit falls with its index in the sorted leader list:
                                ' index 0 or not found (-1) gives 100, index 1 gives 50, index 3
                                ' gives 25. The Integer assignment rounds, so index 2 gives 33.
                                g = 100 / (Math.Max(e, 0) + 1)  'Higher prof chance
                            Else
                                ' A unit with no assigned leader gets 100 divided by the list's
                                ' entry count plus two. With 4 leaders (Counter 3) that is 100 /
                                ' 6, stored as 17.
                                g = 100 / (simList.Counter + 3) 'No assigned leader
                            End If

                            'The high rank h est chance output total weight
                            e = (b + d) * g

                            'Add some chance untrality
                            e = e * rand.Next(50, 100) / 100
                            ' Job prestige rank is turned into a multiplier of 100 minus the rank,
                            ' never below 25. So high-prestige jobs keep at least a quarter of
                            ' their weight.
                            f = Helper_GetJobPrestigeRank(zoneID, f)
                            f = 100 - f
                            f = Math.Max(25, f)

                            ' Worked number: seniority 2 plus standing 3, times g = 50, gives 250.
                            ' A random factor of 80 brings it to 200. A prestige rank of 90 floors
                            ' f at 25, giving a final weight of 50.
                            e = e * f / 100
                            simList2.AddWeight(c, e, 0, 0, 0, 0, 0, True, False, False) 'seniority x prestige rank
                        End If
                    End If
                Next
            End If

            If simList2.Counter > -1 Then
                simList2.SortHighSpeed()

                Return simList2.Id(0)
            Else
                Return 0
            End If

        ElseIf hardcodedNr = 82 Then
            Dim slotIR, p As Integer

            slotIR = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))
            p = Val(game.Data.StringListObj(slotIR).GetData2(0, storyID, 1, instance1id, 2))

            ' Any stored value of 1 or more counts as yes.
            If p >= 1 Then
                Return 1
            Else
                Return 0
            End If
        ElseIf hardcodedNr = 83 Then
            Dim a, slotIR, slotIR2, asset, zoneRegimeId, relTier, storyRegimeZoneRankId, zoneRankId, c As Integer

            slotIR = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 184, 0, 0))
            slotIR2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 185, 0, 0))
            asset = storyID

            Dim chance As Integer = 0
            For a = 0 To game.Data.StringListObj(slotIR2).Length
                zoneRegimeId = Val(game.Data.StringListObj(slotIR2).Data(a, 0))
                If zoneRegimeId = 1 Or zoneRegimeId = 4 Then
                    relTier = Val(game.Data.StringListObj(slotIR).GetData(0, zoneRegimeId, 2))
                    storyRegimeZoneRankId = Val(game.Data.StringListObj(slotIR).GetData(0, zoneRegimeId, 3))
                    ' Rows only contribute when column 2 of the matched row in list 184 equals the
                    ' asset id passed as storyID.
                    If relTier = asset Then
                        zoneRankId = Val(game.Data.StringListObj(slotIR2).Data(a, 1)) 'Secrecy
                        c = Val(game.Data.StringListObj(slotIR2).Data(a, 2)) 'Power points of zone
                        ' Each matching row adds its power points times the rank column as a
                        ' percentage, rounded up. 30 points at 25 gives 7.5, which becomes 8. Only
                        ' rows whose first column is 1 or 4 count.
                        chance += Math.Ceiling(c * storyRegimeZoneRankId / 100)
                    End If
                End If
            Next


            Return chance

        ElseIf hardcodedNr = 84 Then
            Dim slotIR, zoneID, slotIR2, a, c, d, e, f, g, h, i, j, k, l, regimeToId, slotZwittt4, slotc6, neiRegimeDipAccess, SimList2 As Integer

            slotIR = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
            slotIR2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 275, 0, 0))
            slotZwittt4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
            slotc6 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
            zoneID = storyID
            Dim simList As SimpleList = New SimpleList

            'Loop through all zones
            For a = 0 To game.Data.StringListObj(slotIR).Length
                c = Val(game.Data.StringListObj(slotIR).Data(a, 0)) 'Slot of zone 
                k = Val(game.Data.StringListObj(slotIR).Data(a, 8)) 'Regime of zone 

                ' Zones held by the story regime or by no regime (id 0 or below) are skipped.
                If k <> storyID And k > 0 Then 'Is not own stats and not neutral
                    regimeToId = game.HandyFunctionsObj.GetRegimeByID(k)

                    neiRegimeDipAccess = Val(game.Data.StringListObj(slotc6).GetData(0, k, 1))

                    ' Only regimes whose access value in the faction list is 1 or 2 can be picked.
                    If neiRegimeDipAccess = 1 Or neiRegimeDipAccess = 2 Then 'Embargo and Peace ONLY
                        'Regimes use Diplomatic Espionage to gather info
                        d = Val(game.Data.StringListObj(slotIR2).GetData3(0, zoneID, 1, k, 2, "recon", 3)) 'Recon

                        ' The story regime needs at least one recon point toward the zone's regime
                        ' before the zone is weighed.
                        If d >= 1 Then
                            g = Val(game.Data.StringListObj(slotZwittt4).GetData2(0, c, 1, "pop", 2)) 'Population
                            h = Val(game.Data.StringListObj(slotZwittt4).GetData2(0, c, 1, "worker", 2)) 'Worker
                            i = CInt(Val(game.Data.StringListObj(slotZwittt4).GetData2(0, c, 1, "hunger", 2))) * 4 'Hunger
                            j = CInt(Val(game.Data.StringListObj(slotZwittt4).GetData2(0, c, 1, "unrest", 2))) * 2 'Unrest
                            e = Val(game.Data.StringListObj(slotZwittt4).GetData2(0, c, 1, "danger", 2)) 'Great Danger
                            f = Val(game.Data.StringListObj(slotZwittt4).GetData2(0, c, 1, "qol", 2)) '100 - Quality Of Life
                            f = 100 - f 'Negative influecne
                            If f < 0 Then
                                d = 0
                            End If
                            ' f becomes the tenth of the quality-of-life shortfall, rounded up. A
                            ' qol of 35 gives 65 and then 7.
                            f = Math.Ceiling(f / 10)

                            SimList2 = simList.FindNr(k, -1, -1, -1, -1, -1)
                            ' The worker strength term is the square root of 1 + pop + workers,
                            ' stored as an Integer. Pop 20 with 4 workers gives sqrt(25) = 5.
                            l = 1 + g + h 'Worker strength
                            l = Math.Sqrt(l)  'Reduce worker impact
                            ' Hunger counts four times and unrest twice, before scaling by worker
                            ' strength.
                            Dim populationEffect As Integer = (i + j + e + f) * l

                            ' Zones need a positive effect and more than 5 pop plus workers. The
                            ' weight is the effect squared, so the worst zones dominate the draw.
                            If populationEffect > 0 And (g + h) > 5 Then
                                simList.AddWeight(k, populationEffect * populationEffect, 0, 0, 0, 0, 0, True, False, False) 'Have higher chance of being choosen otherwise the ai is too weak
                            End If
                        End If
                    End If
                End If
            Next

            If simList.Counter > -1 Then
                ' This draw picks a slot index, not an id; the id is read from that slot next.
                a = simList.GetRandomSlotbasedOnWeightWithSeed(CInt(game.Data.GameID / 100) + game.Data.Round * (game.Data.Turn + 221))
                d = simList.Id(a)

                Return d
            Else
                Return 0
            End If

        ElseIf hardcodedNr = 85 Then 'Returns job prestige
            Dim w, v, j, storyRegId, fid As Integer

            w = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            v = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))
            storyRegId = Val(game.Data.StringListObj(w).GetData(0, storyID, 6))
            fid = Val(game.Data.StringListObj(w).GetData(0, storyID, 7))

            ' An instance1id below 1 passes the story itself to the prestige helper, otherwise -1.
            If instance1id < 1 Then
                j = Helper_Get_Job_Prestige(storyRegId, storyID, fid)
            Else
                j = Helper_Get_Job_Prestige(storyRegId, -1, fid)
            End If


            Return j


        ElseIf hardcodedNr = 101 Then
            Return CheckHardcodedIF_NewOrg(storyID, instance1id, instance2id) 'Returns if story can create new organisation for instance1id story
        ElseIf hardcodedNr = 102 Then
            Return CheckHardcodedIF_AppointDirector(storyID, instance1id, instance2id) 'Returns if character can be appointed as director for instance1id story
        ElseIf hardcodedNr = 104 Then
            Return CheckHardcodedIF_ResearchObjective(storyID, instance1id, instance2id) 'Returns if story can set research objective for instance1id story
        ElseIf hardcodedNr = 105 Then
            Return CheckHardcodedIF_OobObjective(storyID, instance1id, instance2id) 'Returns if story can set force model objective for instance1id story
        ElseIf hardcodedNr = 106 Then
            Return CheckHardcodedIF_SetModelForOrg(storyID, instance1id, instance2id) 'Returns if story can set force model for instance1id story

        ElseIf hardcodedNr = 203 Then
            Return CheckHardcodedIF_OrgOverview(storyID, instance1id, instance2id) 'Returns if story can have its own organisation overview

        ElseIf hardcodedNr = 601 Then
            Return CheckHardcodedIF_AppointCommander(storyID, instance1id, instance2id) 'Returns if a member can be appointed as a commander

        ElseIf hardcodedNr = 602 Then
            Return CheckHardcodedIF_AppointGov(storyID, instance1id, instance2id) 'Returns if a member can be appointed as a zone governor

        ElseIf hardcodedNr = 603 Then
            Return CheckHardcodedIF_CouncilBudget(storyID, instance1id, instance2id) 'Returns if a council member is able to set budget

        ElseIf hardcodedNr = 604 Then
            Return CheckHardcodedIF_ZoneOrders(storyID, instance1id, instance2id) 'Returns if a character is able to give zone orders

        ElseIf hardcodedNr = 605 Then
            Return CheckHardcodedIF_AppointAdvisor(storyID, instance1id, instance2id) 'Returns if an org is able to appoint advisor

        ElseIf hardcodedNr = 801 Then
            Return CheckHardcodedIF_Demand_Make(storyID, instance1id, instance2id) 'Returns if an org is able to Make Demand

        ElseIf hardcodedNr = 803 Then
            Return CheckHardcodedIF_Demand_Resolve(storyID, instance1id, instance2id) 'Returns if an org is able to solve demand

        ElseIf hardcodedNr = 831 Then
            Return CheckHardcodedIF_Faction_Job(storyID, instance1id, instance2id) 'Returns if an org is able request jobs

        ElseIf hardcodedNr = 910 Then
            Return CheckHardcodedIF_Speech_Make(storyID, instance1id, instance2id) 'Returns if an org is able give general speech

        ElseIf hardcodedNr = 916 Then
            Return CheckHardcodedIF_CreateCustomOOB(storyID, instance1id, instance2id, False) 'Returns if story has access to create new objectives

        End If


        ' Reached for unknown codes, and also for codes 60 to 65 when politics is disabled.
        Return -1
    End Function

End Class
