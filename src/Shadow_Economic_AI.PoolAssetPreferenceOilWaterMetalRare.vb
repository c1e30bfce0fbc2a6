' Builds weighted lists of construction options for the AI regime, one function per resource pool.
' Each list entry holds an asset type id as Id, a priority as Weight and a target hex as
' Data1/Data2. New builds come from loops over zoneList. Some loops pick a zone that lacks a
' family through IsFamilyAssetTypePresentInZone; others ask a site-finding helper for a hex, after
' MakeCoordListFamilyAssetPresent lists the hexes that already hold that family. Upgrades come
' from GetPublicAssetsThatCanUpgradeToo. Every function ends by passing its list through
' RemoveImpossibleConstructionFromList.
Partial Public Class Shadow_Economic_AI
#Region "Globals"

#End Region



#Region "Asset Preference"

    ''' <summary>
    ''' Returns at most two options for family 401. One is a new build at weight 100 on the hex of
    ''' the first zone, after ReverseSort, that lacks the family. The other is the first upgrade
    ''' candidate at weight 150, so an upgrade outranks a new build when both pass the final filter.
    ''' </summary>
    Function GetPoolAssetPreference_IndustryPointsPool() As SimpleList
        Dim I As Integer

        Dim AssetsToRemove As New SimpleList
        Dim CooordsInSettlementArea As New CoordList
        Dim weight As Integer
        Dim BestZones As SimpleList
        Dim BestZonesForThatAssetType As New SimpleList
        BestZones = New SimpleList

        'Undercycle
        BestZonesForThatAssetType = New SimpleList
        ' Only zones with no asset of family 401 qualify. Each keeps its zoneList weight so
        ' ReverseSort can rank them, and Data1/Data2 carry the zone hex that becomes the build
        ' site.
        For I = 0 To zoneList.Counter
            If IsFamilyAssetTypePresentInZone(zoneList.Id(I), 401) = False Then
                BestZonesForThatAssetType.Add(zoneList.Id(I), zoneList.Weight(I), zoneList.Data1(I), zoneList.Data2(I), 0, 0, 0, True, False)
            End If
        Next
        BestZonesForThatAssetType.ReverseSort()

        ' Counter is the last index, so -1 means no zone qualified and no new-build option is
        ' added.
        If BestZonesForThatAssetType.Counter > -1 Then
            weight = 100
            BestZones.Add(401, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
        End If

        'Upgrade existing asset
        BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(401)
        ' Upgrade results keep the type to build in Id and the hex in Data2/Data3, one column
        ' later than zone candidates, which is why those columns are copied into Data1/Data2 of
        ' BestZones.
        If BestZonesForThatAssetType.Counter > -1 Then
            weight = 150
            BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
        End If

        'Remove impossible construction from the list.
        RemoveImpossibleConstructionFromList(BestZones)

        ' The filter runs before returning, so the list can come back empty when no hex allows any
        ' candidate.
        GetPoolAssetPreference_IndustryPointsPool = BestZones
    End Function

    ''' <summary>
    ''' Collects options for families 231 and 341. For 231, every zone where Helper_GetBestMine
    ''' finds a hex adds one entry at base 200, scaled by the reserves-left modifier, plus one
    ''' upgrade at base 300. For 341, one new build and one upgrade are weighted by how far
    ''' itemProduction(7) exceeds itemNeed(7), and are left out when the weight ends at 0.
    ''' </summary>
    Function GetPoolAssetPreference_OilPool() As SimpleList
        Dim I As Integer

        Dim AssetsToRemove As New SimpleList
        Dim CooordsInSettlementArea As New CoordList
        Dim weight As Integer
        Dim BestZones As SimpleList
        Dim BestZonesForThatAssetType As New SimpleList
        Dim coord As Coordinate
        Dim zoneid As Integer
        Dim HandlerZones As CoordList
        BestZones = New SimpleList

        'Undercycle
        BestZonesForThatAssetType = New SimpleList
        For I = 0 To zoneList.Counter
            zoneid = zoneList.Id(I)
            ' Reset inside the loop so that entry 0 always belongs to the current zone; BestZones
            ' can therefore get one 231 entry per zone.
            BestZonesForThatAssetType = New SimpleList

            ' Hexes in this zone that already hold family 231, or hold the type allowed to build
            ' it next door, are passed to the mine search as HandlerZones.
            HandlerZones = Me.MakeCoordListFamilyAssetPresent(zoneid, 231)

            ' When no hex qualifies, onmap is False and the zone adds nothing; otherwise the
            ' helper's data1 score becomes the ranking weight and x/y become the site.
            coord = ai.game.EventRelatedObj.Helper_GetBestMine("SE_Data", "SE_Random", zoneid, 1, -1, -1, 999, HandlerZones, False)
            If coord.onmap = True Then
                BestZonesForThatAssetType.Add(zoneid, coord.data1, coord.x, coord.y, 0, 0, 0, True, False)
            End If

            BestZonesForThatAssetType.ReverseSort()

            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 200
                ' The reserves-left modifier gets the chosen hex and the type id, so the base 200
                ' is adjusted for that deposit.
                weight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfReservesLeft(weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 231)
                BestZones.Add(231, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
            End If
        Next

        'Upgrade existing asset
        BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(231)
        If BestZonesForThatAssetType.Counter > -1 Then
            weight = 300
            ' Here the type id passed to the modifier is the upgrade target from Id(0), not the
            ' fixed 231.
            weight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfReservesLeft(weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), BestZonesForThatAssetType.Id(0))
            BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
        End If

        'Undercycle - Refinery
        BestZonesForThatAssetType = New SimpleList
        ' A single 341 site is chosen from all zones that lack the family, ranked by zoneList
        ' weight.
        For I = 0 To zoneList.Counter
            If IsFamilyAssetTypePresentInZone(zoneList.Id(I), 341) = False Then
                BestZonesForThatAssetType.Add(zoneList.Id(I), zoneList.Weight(I), zoneList.Data1(I), zoneList.Data2(I), 0, 0, 0, True, False)
            End If
        Next

        BestZonesForThatAssetType.ReverseSort()

        If BestZonesForThatAssetType.Counter > -1 Then
            weight = 100
            ' Tiers are checked from the top, and the first one whose ratio test and absolute
            ' surplus test both hold wins. Example: production 2000 with need 300 passes the 4x
            ' tier (2000 > 1200, 1700 > 700) and gives 200. Production 1000 with need 300 lands in
            ' the 3x tier and gives 100. Production 800 with need 300 lands in the 1.5x tier and
            ' gives 5.
            If itemProduction(7) > itemNeed(7) * 4 And itemProduction(7) - itemNeed(7) > 700 Then
                weight = weight * 2
            ElseIf itemProduction(7) > itemNeed(7) * 3 And itemProduction(7) - itemNeed(7) > 600 Then
                weight = weight * 1
            ElseIf itemProduction(7) > itemNeed(7) * 2 And itemProduction(7) - itemNeed(7) > 500 Then
                ' weight is Integer, so the Double quotient is converted back with banker's
                ' rounding. 100/2 and 100/20 are exact, but 150/20 in the upgrade block gives 7.5,
                ' which is stored as 8.
                weight = weight / 2
            ElseIf itemProduction(7) > CInt(itemNeed(7) * 1.5) And itemProduction(7) - itemNeed(7) > 400 Then
                weight = weight / 20
            Else
                weight = 0
            End If

            If itemProduction(7) < itemNeed(7) + 300 Then
                weight = 0
            End If

            ' Unlike the 231 blocks, a weight of 0 means the 341 option is not added at all.
            If weight > 0 Then
                BestZones.Add(341, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
            End If
        End If


        'Upgrade existing asset - Refinery
        BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(341)
        ' extralevels becomes the larger of 1 and the candidate's Weight, plus one, capped at 5.
        ' It is then mapped 2→3, 3→5, 4→7 and 5→9. Example: Weight(0) 2 gives 3, which maps to 5.
        If BestZonesForThatAssetType.Counter > -1 Then
            Dim extralevels As Integer
            extralevels = 1
            ' The list is sorted before Weight(0) is read, so extralevels and the later floor use
            ' the same entry that gets added.
            BestZonesForThatAssetType.ReverseSort()
            If BestZonesForThatAssetType.Weight(0) > extralevels Then
                extralevels = BestZonesForThatAssetType.Weight(0)
            End If
            extralevels = extralevels + 1

            If extralevels > 5 Then
                extralevels = 5
            End If
            If extralevels = 2 Then
                extralevels = 3
            ElseIf extralevels = 3 Then
                extralevels = 5
            ElseIf extralevels = 4 Then
                extralevels = 7
            ElseIf extralevels = 5 Then
                extralevels = 9
            Else
                extralevels = 11
            End If

            weight = 150

            ' Surplus thresholds grow with extralevels. With extralevels 5, the top tier needs
            ' production above six times need and a surplus above 600 + 5*600 = 3600, and the
            ' lowest tier needs a surplus above 300 + 1500 = 1800.
            If itemProduction(7) > itemNeed(7) * 6 And itemProduction(7) - itemNeed(7) > 600 + extralevels * 600 Then
                weight = weight * 2
            ElseIf itemProduction(7) > itemNeed(7) * 4 And itemProduction(7) - itemNeed(7) > 500 + extralevels * 500 Then
                weight = weight * 1
            ElseIf itemProduction(7) > itemNeed(7) * 3 And itemProduction(7) - itemNeed(7) > 400 + extralevels * 400 Then
                weight = weight / 2
            ElseIf itemProduction(7) > itemNeed(7) * 2 And itemProduction(7) - itemNeed(7) > 300 + extralevels * 300 Then
                weight = weight / 20
            Else
                weight = 0
            End If

            ' A second floor scales with the candidate's Weight. With Weight(0) 2, production
            ' below need + 1000 drops the option.
            If itemProduction(7) < itemNeed(7) + 500 * BestZonesForThatAssetType.Weight(0) Then
                weight = 0
            End If

            If weight > 0 Then
                BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
            End If
        End If

        'Remove impossible construction from the list.
        RemoveImpossibleConstructionFromList(BestZones)

        GetPoolAssetPreference_OilPool = BestZones
    End Function

    ''' <summary>
    ''' Filters RL in place. An entry is kept only when its hex lies in a zone with a location, and
    ''' Helper_GetConstructList for RegimeId at that hex returns a row whose Data1 equals the
    ''' entry's Id with Data2 above 0.
    ''' </summary>
    Sub RemoveImpossibleConstructionFromList(ByRef RL As SimpleList)
        Dim I As Integer
        Dim A As Integer
        Dim S As Integer
        Dim X As Integer
        Dim Y As Integer
        Dim SL As SimpleStringList
        Dim Leader As Integer
        Dim LocationId As Integer

        Leader = -1
        ' Walks from the end so RemoveNr never shifts an entry that has not been checked yet.
        For I = RL.Counter To 0 Step -1
            X = RL.Data1(I)
            Y = RL.Data2(I)
            ' Data1/Data2 of each entry are read as X/Y, and zones.Value maps that hex to the row
            ' index used in the zone string list.
            S = zones.Value(X, Y)
            LocationId = Val(data.StringListObj(slotZones).GetData(0, S, 6))
            ' A zero or negative location id in column 6 of the zone row means the zone has no
            ' location. In that case Leader stays -1.
            Leader = -1
            If LocationId > 0 Then
                Leader = TGame.HandyFunctionsObj.GetLocationByID(LocationId)
            End If
            ' An entry whose zone has no location, or whose location lookup returns -1, is removed
            ' in the Else branch.
            If Leader > -1 Then
                ' The final Boolean given to Helper_GetConstructList is True only when the
                ' location itself sits on this exact hex; the other arguments are the same in both
                ' calls.
                If data.LocObj(Leader).X = X And data.LocObj(Leader).Y = Y Then
                    SL = TGame.EventRelatedObj.Helper_GetConstructList(RegimeId, X, Y, RL.Id(I), True, False, True)
                Else
                    SL = TGame.EventRelatedObj.Helper_GetConstructList(RegimeId, X, Y, RL.Id(I), True, False, False)
                End If

                ' Starts as remove. A single matching row with positive Data2 keeps the entry, and
                ' repeated matching rows change nothing.
                Dim removeIt As Boolean = True
                For A = 0 To SL.Counter
                    If SL.Data1(A) = RL.Id(I) Then
                        If SL.Data2(A) > 0 Then
                            removeIt = False
                        End If
                    End If
                Next
                If removeIt = True Then
                    RL.RemoveNr(I)
                End If
            Else
                RL.RemoveNr(I)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds options for families 601 and 3241. The 601 upgrade's weight rises with data.Round and
    ''' falls with the candidate's Weight. Family 3241 gets a new build at 100 in the first zone,
    ''' after ReverseSort, that lacks it, and an upgrade at 200.
    ''' </summary>
    Function GetPoolAssetPreference_BPPool() As SimpleList
        Dim I As Integer

        Dim AssetsToRemove As New SimpleList
        Dim CooordsInSettlementArea As New CoordList
        Dim weight As Integer
        Dim BestZones As SimpleList
        Dim BestZonesForThatAssetType As New SimpleList
        BestZones = New SimpleList

        'Upgrade existing asset
        BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(601)
        If BestZonesForThatAssetType.Counter > -1 Then
            ' Math.Max keeps the divisor at least 1, so a Weight of 0 or less cannot divide by
            ' zero. Example: round 40 and Weight 4 give 200 / 4 = 50; round 3 and Weight 4 give
            ' 3.75, stored as 4.
            weight = (5 * data.Round) / Math.Max(1, BestZonesForThatAssetType.Weight(0))
            BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
        End If

        'Undercycle
        BestZonesForThatAssetType = New SimpleList
        For I = 0 To zoneList.Counter
            If IsFamilyAssetTypePresentInZone(zoneList.Id(I), 3241) = False Then
                BestZonesForThatAssetType.Add(zoneList.Id(I), zoneList.Weight(I), zoneList.Data1(I), zoneList.Data2(I), 0, 0, 0, True, False)
            End If
        Next
        BestZonesForThatAssetType.ReverseSort()

        If BestZonesForThatAssetType.Counter > -1 Then
            weight = 100
            BestZones.Add(3241, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
        End If

        'Upgrade existing asset
        BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(3241)
        If BestZonesForThatAssetType.Counter > -1 Then
            weight = 200
            BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
        End If

        'Remove impossible construction from the list.
        RemoveImpossibleConstructionFromList(BestZones)

        GetPoolAssetPreference_BPPool = BestZones
    End Function

    ''' <summary>
    ''' Gathers options for families 241, 331, 321, 3051 and 3061. 241 is sited per zone by
    ''' Helper_GetBestMine and scaled by the water mining and reserves-left modifiers. Each of the
    ''' other four families is gated by a regime value from slotRegimeRes that must reach 100. 331
    ''' is weighted by sea or river modifiers. 321 falls back from a mountain hex to a farm hex and
    ''' is scaled by GetHexRadMod. 3051 also needs shqStage 4 and follows the surplus of item 15.
    ''' </summary>
    Function GetPoolAssetPreference_WaterPool() As SimpleList
        Dim I As Integer
        Dim A As Integer
        Dim X As Integer
        Dim Y As Integer
        Dim pollution As Integer
        ' pollution is read once from the game keys list and only gates the 321 block.
        pollution = Val(ai.game.Data.StringListObj(slotGameKeys).GetData(0, 6, 2))

        Dim AssetsToRemove As New SimpleList
        Dim CooordsInSettlementArea As New CoordList
        Dim weight As Integer
        Dim BestZones As SimpleList
        Dim BestZonesForThatAssetType As New SimpleList
        Dim coord As Coordinate
        Dim zoneid As Integer
        Dim HandlerZones2 As CoordList
        Dim HandlerZones3 As CoordList
        BestZones = New SimpleList


        'Start of Resources in Space
        'Start of Mine
        BestZonesForThatAssetType = New SimpleList
        For I = 0 To zoneList.Counter
            zoneid = zoneList.Id(I)
            ' Reset per zone so each zone with a found 241 hex contributes its own entry.
            BestZonesForThatAssetType = New SimpleList

            HandlerZones2 = Me.MakeCoordListFamilyAssetPresent(zoneid, 241)

            coord = ai.game.EventRelatedObj.Helper_GetBestMine("SE_Data", "SE_Random", zoneid, 5, -1, -1, 999, HandlerZones2, False)
            If coord.onmap = True Then
                BestZonesForThatAssetType.Add(zoneid, coord.data1, coord.x, coord.y, 0, 0, 0, True, False)
            End If

            BestZonesForThatAssetType.ReverseSort()

            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 700

                ' moddy works as a percentage. With 50, 700 * 50 / 100 gives 350 before the
                ' reserves-left adjustment.
                weight = weight * TGame.EventRelatedObj.GetHexWaterMiningMod(BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0)).moddy / 100
                weight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfReservesLeft(weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 241)
                BestZones.Add(241, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
            End If
        Next
        'Upgrade existing asset for Mine
        BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(241)
        If BestZonesForThatAssetType.Counter > -1 Then
            weight = 1100

            weight = weight * TGame.EventRelatedObj.GetHexWaterMiningMod(BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0)).moddy / 100
            weight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfReservesLeft(weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), BestZonesForThatAssetType.Id(0))
            BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
        End If

        'check cash to purification plant
        A = Val(data.StringListObj(slotRegimeRes).GetData2(0, 47, 1, RegimeId, 2))
        ' The value read with key 47 for RegimeId gates this 331 block and, later, the 3051 block;
        ' below 100 no 331 option is considered.
        If A >= 100 Then

            'DESALINATION PLANT
            BestZonesForThatAssetType = New SimpleList
            For I = 0 To zoneList.Counter
                zoneid = zoneList.Id(I)

                HandlerZones3 = Me.MakeCoordListFamilyAssetPresent(zoneid, 331)

                coord = ai.game.EventRelatedObj.Helper_GetBestWaterPurification("SE_Data", "SE_Random", zoneid, -1, -1, HandlerZones3)

                If coord.onmap = True Then
                    BestZonesForThatAssetType.Add(zoneid, coord.data1, coord.x, coord.y, 0, 0, 0, True, False)
                End If

                BestZonesForThatAssetType.ReverseSort()

                If BestZonesForThatAssetType.Counter > -1 Then
                    weight = 1400

                    ' X and Y start at 0, so a hex with neither sea nor river keeps only the fixed
                    ' third of the weight.
                    X = 0
                    Y = 0
                    If TGame.HandyFunctionsObj.IsHexNextToSea(BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0) = True Then
                        X = TGame.EventRelatedObj.GetHexSeaWaterMod(BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0)).moddy
                    End If
                    If TGame.HandyFunctionsObj.HasHexRiver(BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0) = True Then
                        Y = TGame.EventRelatedObj.GetHexRiverWaterMod(BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0)).moddy
                    End If
                    ' Only the better of the sea and river modifiers counts; they are not added
                    ' together.
                    X = Math.Max(X, Y)

                    ' Splits the weight into a fixed 33% part and a 66% part scaled by X as a
                    ' percentage. Example with base 1400: X 50 gives 462 + 462 = 924, X 0 gives
                    ' 462, and X 100 gives 1386.
                    weight = CInt(weight * 0.33) + CInt((weight * 0.66 * X) / 100)

                    BestZones.Add(331, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
                End If
            Next

            'Upgrade existing asset for Desalination Plant
            BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(331)
            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 2100

                X = 0
                Y = 0
                If TGame.HandyFunctionsObj.IsHexNextToSea(BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0) = True Then
                    X = TGame.EventRelatedObj.GetHexSeaWaterMod(BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0)).moddy
                End If
                If TGame.HandyFunctionsObj.HasHexRiver(BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0) = True Then
                    Y = TGame.EventRelatedObj.GetHexRiverWaterMod(BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0)).moddy
                End If
                X = Math.Max(X, Y)

                ' Same split for the upgrade base 2100: X 100 gives 693 + 1386 = 2079, and X 0
                ' gives 693.
                weight = CInt(weight * 0.33) + CInt((weight * 0.66 * X) / 100)

                BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
            End If
        End If

        'Check cash to build Reverse Osmosis.
        A = Val(data.StringListObj(slotRegimeRes).GetData2(0, 20, 1, RegimeId, 2))
        ' Needs the key 20 value at 100 or more, plus either pollution below 4 or a data.Designer
        ' value of 205 or more. AndAlso skips the second test when the first fails.
        If A >= 100 AndAlso (pollution < 4 Or CInt(Val(TGame.Data.Designer)) >= 205) Then

            'RESERVOIR OR WELL
            BestZonesForThatAssetType = New SimpleList
            For I = 0 To zoneList.Counter
                zoneid = zoneList.Id(I)

                HandlerZones2 = Me.MakeCoordListFamilyAssetPresent(zoneid, 321)

                coord = ai.game.EventRelatedObj.Helper_GetBestMountain("SE_Data", "SE_Random", zoneid, -1, -1, HandlerZones2)
                If coord.onmap = True Then
                    BestZonesForThatAssetType.Add(zoneid, coord.data1, coord.x, coord.y, 0, 0, 0, True, False)
                Else
                    ' When no mountain hex is found, the farm search is tried, and Data3 is set to
                    ' 1 to mark that the site came from it.
                    coord = ai.game.EventRelatedObj.Helper_GetBestFarm("SE_Data", zoneid, True, -1, -1, 999, Nothing, True)
                    If coord.onmap = True Then
                        BestZonesForThatAssetType.Add(zoneid, coord.data1, coord.x, coord.y, 1, 0, 0, True, False)
                    End If
                End If
                BestZonesForThatAssetType.ReverseSort()

                If BestZonesForThatAssetType.Counter > -1 Then
                    weight = 100
                    ' Farm sites start at half the mountain base, 50 instead of 100, before the
                    ' GetHexRadMod percentage is applied.
                    If BestZonesForThatAssetType.Data3(0) = 1 Then
                        weight = 50
                    End If

                    weight = weight * TGame.EventRelatedObj.GetHexRadMod(BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0)).moddy / 100
                    BestZones.Add(321, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
                End If
            Next

            'Upgrade existing asset
            BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(321)
            If BestZonesForThatAssetType.Counter > -1 Then
                Dim hextopo As Integer
                hextopo = TGame.Data.MapObj(0).HexObj(BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0)).LandscapeType
                ' The upgrade hex's landscape type picks the base: any of the eight listed types
                ' gives 150, any other gives 75. The GetHexRadMod percentage is applied
                ' afterwards.
                If hextopo = 6 Or hextopo = 7 Or hextopo = 16 Or hextopo = 17 Or hextopo = 18 Or hextopo = 25 Or hextopo = 26 Or hextopo = 29 Then
                    weight = 150
                Else
                    weight = 75
                End If

                weight = weight * TGame.EventRelatedObj.GetHexRadMod(BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0)).moddy / 100
                BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
            End If
        End If

        'check cash to Deep Water Heavy Industry Development
        A = Val(data.StringListObj(slotRegimeRes).GetData2(0, 47, 1, RegimeId, 2))
        ' Requires both the key 47 value at 100 or more and shqStage of 4 or above.
        If A >= 100 AndAlso shqStage >= 4 Then

            'Undercycle
            BestZonesForThatAssetType = New SimpleList
            For I = 0 To zoneList.Counter
                If IsFamilyAssetTypePresentInZone(zoneList.Id(I), 3051) = False Then
                    BestZonesForThatAssetType.Add(zoneList.Id(I), zoneList.Weight(I), zoneList.Data1(I), zoneList.Data2(I), 0, 0, 0, True, False)
                End If
            Next

            BestZonesForThatAssetType.ReverseSort()

            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 50
                ' These tiers test only the absolute surplus of item 15 over need. Example:
                ' surplus 1000 exceeds 900 but not 1750, so 50 stays 50. Surplus 500 gives 25, and
                ' surplus 300 gives 2.5, stored as 2 by banker's rounding.
                If itemProduction(15) > itemNeed(15) + 1750 Then
                    weight = weight * 2
                ElseIf itemProduction(15) > itemNeed(15) + 900 Then
                    weight = weight * 1
                ElseIf itemProduction(15) > itemNeed(15) + 450 Then
                    weight = weight / 2
                ElseIf itemProduction(15) > itemNeed(15) + 250 Then
                    weight = weight / 20
                Else
                    weight = 0
                End If

                ' This entry is added even when the weight ended at 0, unlike the 341 blocks.
                BestZones.Add(3051, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
            End If

            'Upgrade existing asset
            BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(3051)
            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 75
                ' Same tiers with base 75: halving gives 37.5, stored as 38, and dividing by 20
                ' gives 3.75, stored as 4.
                If itemProduction(15) > itemNeed(15) + 1750 Then
                    weight = weight * 2
                ElseIf itemProduction(15) > itemNeed(15) + 900 Then
                    weight = weight * 1
                ElseIf itemProduction(15) > itemNeed(15) + 450 Then
                    weight = weight / 2
                ElseIf itemProduction(15) > itemNeed(15) + 250 Then
                    weight = weight / 20
                Else
                    weight = 0
                End If

                BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
            End If
        End If

        'check cash to  Lunar Mine Development
        A = Val(data.StringListObj(slotRegimeRes).GetData2(0, 114, 1, RegimeId, 2))
        ' Family 3061 uses fixed weights, 40 for a new build and 60 for an upgrade, once the key
        ' 114 value reaches 100.
        If A >= 100 Then

            'Undercycle
            BestZonesForThatAssetType = New SimpleList
            For I = 0 To zoneList.Counter
                If IsFamilyAssetTypePresentInZone(zoneList.Id(I), 3061) = False Then
                    BestZonesForThatAssetType.Add(zoneList.Id(I), zoneList.Weight(I), zoneList.Data1(I), zoneList.Data2(I), 0, 0, 0, True, False)
                End If
            Next

            BestZonesForThatAssetType.ReverseSort()

            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 40
                BestZones.Add(3061, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
            End If

            'Upgrade existing asset
            BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(3061)
            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 60
                BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
            End If
        End If

        'Remove impossible construction from the list.
        RemoveImpossibleConstructionFromList(BestZones)

        GetPoolAssetPreference_WaterPool = BestZones
    End Function

    ''' <summary>
    ''' Returns the hexes of assets in ZoneId that match the family in one of two ways. Either their
    ''' type belongs to family forFamilyId by asset type column 14, or their column 4 matches column
    ''' 4 of the family's own type row, which is used only when column 3 there equals 1. Callers
    ''' build this list afresh for each zone before a site search and pass it as HandlerZones.
    ''' </summary>
    Function MakeCoordListFamilyAssetPresent(ByVal ZoneId As Integer, ByVal forFamilyId As Integer) As CoordList
        Dim I As Integer
        Dim X As Integer
        Dim Y As Integer
        Dim CL As New CoordList
        Dim A As Integer
        Dim B As Integer
        Dim C As Integer
        Dim D As Integer
        Dim E As Integer
        Dim F As Integer
        Dim G As Integer
        Dim ThisIsTheFamilyAssetTypeIwantToCheckIdFor As Integer
        Dim ThisIsIdOfAssetNextDoorTypeThatCanConstructTheAssetIWantToCheckFor As Integer
        ' Column 3 of the family's asset type row acts as a switch. Only when it is 1 is column 4
        ' read; otherwise the id stays -1, which the > 0 test below never accepts.
        ThisIsTheFamilyAssetTypeIwantToCheckIdFor = Val(data.StringListObj(slotAssetTypes).GetData(0, forFamilyId, 3))
        ThisIsIdOfAssetNextDoorTypeThatCanConstructTheAssetIWantToCheckFor = -1
        If ThisIsTheFamilyAssetTypeIwantToCheckIdFor = 1 Then
            ThisIsIdOfAssetNextDoorTypeThatCanConstructTheAssetIWantToCheckFor = Val(data.StringListObj(slotAssetTypes).GetData(0, forFamilyId, 4))
        End If

        With data
            'get public var slot
            F = .FindLibVar("Zones", "SE_Data")

            'find the assets to remove from the list.
            'Do cycle / get location assets are present in 'A/B"
            For I = 0 To data.StringListObj(slotAssets).Length
                ' Runs from 0 to Length inclusive over the asset rows. Columns 3 and 4 hold the
                ' asset's hex, and F is the "Zones" map variable in "SE_Data", looked up once
                ' before the loop.
                A = Val(data.StringListObj(slotAssets).Data(I, 3))
                B = Val(data.StringListObj(slotAssets).Data(I, 4))

                'store the zoneid here
                G = -2
                ' An X of -1 or less leaves G at -2, so such an asset can only match ZoneId
                ' through its own column 0.
                If A > -1 Then
                    G = data.MapObj(0).HexObj(A, B).GetHexLibVarValue(F)
                End If

                ' An asset belongs to the zone either by its column 0 or by the Zones value of its
                ' hex, whichever matches.
                If CInt(Val(data.StringListObj(slotAssets).Data(I, 0))) = ZoneId Or G = ZoneId Then
                    'Remember it.
                    E = Val(data.StringListObj(slotAssets).Data(I, 1))
                    'is the asset already built?
                    D = Val(data.StringListObj(slotAssetTypes).GetData(0, E, 14))
                    C = Val(data.StringListObj(slotAssetTypes).GetData(0, E, 4))
                    ' The family match is tested first, and the column 4 test only runs for assets
                    ' of other families. Both branches add the same hex with 0 as the third value.
                    If D = forFamilyId Then
                        'Remember this place, this assset is present here. This area is occupied
                        X = Val(data.StringListObj(slotAssets).Data(I, 3))
                        Y = Val(data.StringListObj(slotAssets).Data(I, 4))
                        CL.AddCoord(X, Y, 0)
                    ElseIf C = ThisIsIdOfAssetNextDoorTypeThatCanConstructTheAssetIWantToCheckFor And ThisIsIdOfAssetNextDoorTypeThatCanConstructTheAssetIWantToCheckFor > 0 Then
                        X = Val(data.StringListObj(slotAssets).Data(I, 3))
                        Y = Val(data.StringListObj(slotAssets).Data(I, 4))
                        CL.AddCoord(X, Y, 0)
                    End If
                End If
            Next
        End With

        MakeCoordListFamilyAssetPresent = CL
    End Function

    ''' <summary>
    ''' Collects options for families 205, 206 and 3071. 205 is sited per zone by Helper_GetBestMine
    ''' at base 800, with a 1200 upgrade, both scaled by the reserves-left modifier. 206 uses
    ''' Helper_GetBestScavenge at 400 and 600 with the scavenge-left modifier, and favours hexes
    ''' with a positive artifactType. 3071 is offered at 170 and 210 only when the key 115 regime
    ''' value reaches 100.
    ''' </summary>
    Function GetPoolAssetPreference_MetalPool() As SimpleList
        Dim I As Integer

        Dim AssetsToRemove As New SimpleList
        Dim CooordsInSettlementArea As New CoordList
        Dim weight As Integer
        Dim BestZones As SimpleList
        Dim BestZonesForThatAssetType As New SimpleList
        Dim coord As Coordinate
        Dim zoneid As Integer
        Dim HandlerZones As CoordList
        BestZones = New SimpleList

        'Undercycle
        BestZonesForThatAssetType = New SimpleList
        For I = 0 To zoneList.Counter
            zoneid = zoneList.Id(I)
            BestZonesForThatAssetType = New SimpleList

            ' Built per zone so the mine search skips hexes already tied to family 205 in that
            ' zone.
            HandlerZones = Me.MakeCoordListFamilyAssetPresent(zoneid, 205)

            coord = ai.game.EventRelatedObj.Helper_GetBestMine("SE_Data", "SE_Random", zoneid, 2, -1, -1, 999, HandlerZones, False)
            If coord.onmap = True Then
                BestZonesForThatAssetType.Add(zoneid, coord.data1, coord.x, coord.y, 0, 0, 0, True, False)
            End If

            BestZonesForThatAssetType.ReverseSort()

            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 800
                weight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfReservesLeft(weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 205)
                BestZones.Add(205, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
            End If
        Next

        'Upgrade existing asset
        BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(205)
        If BestZonesForThatAssetType.Counter > -1 Then
            ' The upgrade base of 1200 sits above the new-build 800, and the modifier gets the
            ' upgrade target id from Id(0).
            weight = 1200
            weight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfReservesLeft(weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), BestZonesForThatAssetType.Id(0))
            BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
        End If



        'Undercycle - Scavenging
        BestZonesForThatAssetType = New SimpleList
        For I = 0 To zoneList.Counter
            zoneid = zoneList.Id(I)

            HandlerZones = Me.MakeCoordListFamilyAssetPresent(zoneid, 206)

            coord = ai.game.EventRelatedObj.Helper_GetBestScavenge("SE_Data", "SE_Random", zoneid, -1, -1, 9999, HandlerZones)
            Dim A As Integer
            Dim B As Integer
            If coord.onmap = True Then
                ' The artifact check runs only when data.Designer is 97 or more. A positive
                ' artifactType on the hex multiplies that zone's ranking score by 9 before it is
                ' stored.
                If CInt(Val(data.Designer)) >= 97 Then
                    A = data.FindLibVar("artifactType", "SE_Data")
                    B = data.MapObj(0).HexObj(coord.x, coord.y).GetHexLibVarValue(A)
                    If B > 0 Then
                        'exists
                        coord.data1 = coord.data1 * 9
                    End If
                End If
                BestZonesForThatAssetType.Add(zoneid, coord.data1, coord.x, coord.y, 0, 0, 0, True, False)
            End If

            BestZonesForThatAssetType.ReverseSort()

            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 400
                weight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfScavengeLeft(weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 206)

                ' The artifact test is repeated on the chosen hex and multiplies the final weight
                ' by 4 after the scavenge-left modifier; a modified 300 becomes 1200.
                If CInt(Val(data.Designer)) >= 97 Then
                    A = data.FindLibVar("artifactType", "SE_Data")
                    B = data.MapObj(0).HexObj(BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0)).GetHexLibVarValue(A)
                    If B > 0 Then
                        'exists
                        weight = weight * 4
                    End If
                End If

                BestZones.Add(206, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
            End If
        Next

        'Upgrade existing asset - Scavenging
        BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(206)
        If BestZonesForThatAssetType.Counter > -1 Then
            weight = 600
            weight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfScavengeLeft(weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), BestZonesForThatAssetType.Id(0))
            BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
        End If


        'check cash to Steel Manufacturing - Replaced by Smelting Complex
        Dim A2 As Integer
        ' The key 115 value must reach 100 before family 3071 is considered at all.
        A2 = Val(data.StringListObj(slotRegimeRes).GetData2(0, 115, 1, RegimeId, 2))
        If A2 >= 100 Then

            'Undercycle
            BestZonesForThatAssetType = New SimpleList
            For I = 0 To zoneList.Counter
                If IsFamilyAssetTypePresentInZone(zoneList.Id(I), 3071) = False Then
                    BestZonesForThatAssetType.Add(zoneList.Id(I), zoneList.Weight(I), zoneList.Data1(I), zoneList.Data2(I), 0, 0, 0, True, False)
                End If
            Next

            BestZonesForThatAssetType.ReverseSort()

            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 170
                BestZones.Add(3071, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
            End If

            'Upgrade existing asset
            BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(3071)
            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 210
                BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
            End If
        End If

        'Remove impossible construction from the list.
        RemoveImpossibleConstructionFromList(BestZones)

        GetPoolAssetPreference_MetalPool = BestZones
    End Function

    ''' <summary>
    ''' Same shape as the metal pool with different weights. Family 211 is mined at 300 with a 400
    ''' upgrade. Family 206 is scavenged at 150 and 175 with no artifact bonus. Family 3071 is
    ''' offered at 100 and 125, behind the key 115 regime value of 100.
    ''' </summary>
    Function GetPoolAssetPreference_RarePool() As SimpleList
        Dim I As Integer

        Dim AssetsToRemove As New SimpleList
        Dim CooordsInSettlementArea As New CoordList
        Dim weight As Integer
        Dim BestZones As SimpleList
        Dim BestZonesForThatAssetType As New SimpleList
        Dim coord As Coordinate
        Dim zoneid As Integer
        Dim HandlerZones As CoordList
        Dim HandlerZones2 As CoordList
        BestZones = New SimpleList

        'Undercycle
        BestZonesForThatAssetType = New SimpleList
        For I = 0 To zoneList.Counter
            zoneid = zoneList.Id(I)
            ' Reset per zone so each zone with a found 211 hex adds its own option.
            BestZonesForThatAssetType = New SimpleList

            HandlerZones = Me.MakeCoordListFamilyAssetPresent(zoneid, 211)

            coord = ai.game.EventRelatedObj.Helper_GetBestMine("SE_Data", "SE_Random", zoneid, 3, -1, -1, 999, HandlerZones, False)
            If coord.onmap = True Then
                BestZonesForThatAssetType.Add(zoneid, coord.data1, coord.x, coord.y, 0, 0, 0, True, False)
            End If

            BestZonesForThatAssetType.ReverseSort()

            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 300
                weight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfReservesLeft(weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 211)
                BestZones.Add(211, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
            End If
        Next

        'Upgrade existing asset
        BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(211)
        If BestZonesForThatAssetType.Counter > -1 Then
            weight = 400
            weight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfReservesLeft(weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), BestZonesForThatAssetType.Id(0))
            BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
        End If

        'Undercycle - Scavenging
        BestZonesForThatAssetType = New SimpleList
        For I = 0 To zoneList.Counter
            zoneid = zoneList.Id(I)

            ' HandlerZones2 holds the family 206 hexes, so the scavenging search is kept apart
            ' from the 211 list in HandlerZones.
            HandlerZones2 = Me.MakeCoordListFamilyAssetPresent(zoneid, 206)

            coord = ai.game.EventRelatedObj.Helper_GetBestScavenge("SE_Data", "SE_Random", zoneid, -1, -1, 9999, HandlerZones2)
            If coord.onmap = True Then
                BestZonesForThatAssetType.Add(zoneid, coord.data1, coord.x, coord.y, 0, 0, 0, True, False)
            End If

            BestZonesForThatAssetType.ReverseSort()

            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 150
                weight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfScavengeLeft(weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 206)
                BestZones.Add(206, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
            End If
        Next

        'Upgrade existing asset - Scavenging
        BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(206)
        If BestZonesForThatAssetType.Counter > -1 Then
            weight = 175
            weight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfScavengeLeft(weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), BestZonesForThatAssetType.Id(0))
            BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
        End If

        'check cash to Smelting Complex
        Dim A As Integer
        ' The same key 115 value as in the metal pool gates family 3071 here, at lower weights.
        A = Val(data.StringListObj(slotRegimeRes).GetData2(0, 115, 1, RegimeId, 2))
        If A >= 100 Then

            'Undercycle
            BestZonesForThatAssetType = New SimpleList
            For I = 0 To zoneList.Counter
                If IsFamilyAssetTypePresentInZone(zoneList.Id(I), 3071) = False Then
                    BestZonesForThatAssetType.Add(zoneList.Id(I), zoneList.Weight(I), zoneList.Data1(I), zoneList.Data2(I), 0, 0, 0, True, False)
                End If
            Next

            BestZonesForThatAssetType.ReverseSort()

            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 100
                BestZones.Add(3071, weight, BestZonesForThatAssetType.Data1(0), BestZonesForThatAssetType.Data2(0), 0, 0, 0, True, False)
            End If

            'Upgrade existing asset
            BestZonesForThatAssetType = GetPublicAssetsThatCanUpgradeToo(3071)
            If BestZonesForThatAssetType.Counter > -1 Then
                weight = 125
                BestZones.Add(BestZonesForThatAssetType.Id(0), weight, BestZonesForThatAssetType.Data2(0), BestZonesForThatAssetType.Data3(0), 0, 0, 0, True, False)
            End If
        End If

        'Remove impossible construction from the list.
        RemoveImpossibleConstructionFromList(BestZones)

        ' Returned after filtering, so the list may be empty when no hex allows any of the
        ' candidates.
        GetPoolAssetPreference_RarePool = BestZones
    End Function

#End Region


End Class
