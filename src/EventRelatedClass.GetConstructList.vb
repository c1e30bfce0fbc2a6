' Decides, for one hex and one regime, which asset types can be built there and why the others
' cannot, and returns one SimpleStringList row per reported asset type. It first gathers facts
' about the hex: its zone, the zone's assigned location and city level, landscape, river sides,
' sea border, the nearest same-regime forest hex, and the assets already standing on it counted by
' category. Each asset-type row then passes coarse filters that hide it (foreign zone,
' public/private filter, missing precursor, no sea access). Rows still shown then go through
' detailed checks, where each failure clears canbuild and records a readable reason. Reasons are
' joined with "#" and stored with buildable, hidden, upgrade-satisfied and research-reason flags.
' Hidden rows never reach the result, except when the late same-group sibling check hides them.
Partial Public Class EventRelatedClass
    Public Function Helper_GetConstructList(ByVal regimeId As Integer, ByVal x As Integer, ByVal y As Integer, ByVal specificAssetTypeId As Integer, ByVal onlyPublic As Boolean, ByVal onlyPrivate As Boolean, ByVal isCity As Boolean) As SimpleStringList
        Dim result As SimpleStringList = New SimpleStringList

        Dim protectedId As Integer
        Dim i As Integer
        Dim j As Integer
        Dim n As Integer
        Dim element_2 As Integer
        Dim element_3 As Integer
        Dim element_4 As Integer
        Dim element_5 As Integer
        Dim element_6 As Integer
        Dim elem_9 As Integer
        Dim elem_13 As Integer
        Dim elem_15 As Integer
        Dim elem_6b As Integer
        Dim elem_2 As Integer
        Dim elem_1 As Integer
        Dim requiresAllowGrainFarming As Boolean
        Dim randomInsteadOfTechlevelCheck As Boolean
        Dim hexAsset As Integer
        Dim x2b As Integer
        Dim y2b As Integer
        Dim location3 As Integer
        Dim thing As Integer
        Dim slist_required As Integer
        Dim logicCheckStartReturn As Integer
        Dim requiredCharacterTrait As String
        Dim requiredEventLock As String
        Dim mention As String
        Dim rstr As String
        Dim bordersSidro As Boolean
        Dim onSpecialHex As Boolean
        Dim nearbyCityLevel As Integer
        Dim assignedLoc As Integer
        Dim assignedLocHex As Integer
        Dim nearbySeaHex As Coordinate
        Dim seaZoneNearby As Integer
        Dim specialZone As Integer
        Dim riverTypeX As Integer
        Dim regimeCapitalLocId As Integer
        Dim randomListSetting As Integer
        Dim miningTypeId As Integer
        Dim miningType As Integer
        Dim miningReserveId As Integer
        Dim miningReserve As Integer
        Dim miningEaseId As Integer
        Dim miningEase As Integer
        Dim miningDiscoveryId As Integer
        Dim miningDiscovery As Integer
        Dim vegetationId As Integer
        Dim vegetation As Integer
        Dim rainId As Integer
        Dim rainfall As Integer
        Dim rainTemp As Integer
        Dim cropsListId As Integer
        Dim cropType As Integer
        Dim temperatureId As Integer
        Dim temperature As Integer
        Dim cropTypeListId As Integer
        Dim climateListId As Integer
        Dim mNumber As Integer
        Dim temp20 As Integer
        Dim temp21 As Integer
        Dim temp22 As Integer
        Dim temp23 As Integer
        Dim temp24 As Integer
        Dim temp30 As Integer
        Dim temp31 As Integer
        Dim temp32 As Integer
        Dim temp33 As Integer
        Dim temp34 As Integer
        Dim tempSuitability As Integer
        Dim mMul As Integer
        Dim innerMul As Integer
        Dim theMul As Integer
        Dim scavengeId As Integer
        Dim scavenge As Integer
        Dim split_1 As String()
        Dim split_4 As String()
        Dim split_5 As String()
        Dim i9 As Integer
        Dim otherAssetTypeId As Integer
        Dim otherGroup As Integer
        Dim privateAssetTypeId As Integer
        Dim privateAssetPresent As Integer
        Dim assetList() As Integer

        Dim NN_SE As String
        NN_SE = "SE_Data"

        Dim thisStringListId As Integer
        ' Every list is found by its fixed index in the SE_Data library (SE_Random for randomId)
        ' and turned into an index into game.Data.StringListObj. All later GetData calls use these
        ' indexes, never the raw ids.
        thisStringListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 123, 0, 0))

        Dim infraAssetStringID As Integer
        infraAssetStringID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 188, 0, 0))

        Dim locationAssetStringID As Integer
        locationAssetStringID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 190, 0, 0))

        Dim hexfragmentStringID As Integer
        hexfragmentStringID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 156, 0, 0))

        Dim hexfeaturesID As Integer
        hexfeaturesID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 160, 0, 0))

        Dim fragmentAssetsID As Integer
        fragmentAssetsID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 148, 0, 0))

        Dim educationDefsID As Integer
        educationDefsID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 150, 0, 0))

        Dim assetTypeID As Integer
        assetTypeID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 144, 0, 0))

        Dim structuresID As Integer
        structuresID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 149, 0, 0))

        Dim regimeStringID As Integer
        regimeStringID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 166, 0, 0))

        Dim xtraItemsID As Integer
        xtraItemsID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 169, 0, 0))

        Dim factionTraitsID As Integer
        factionTraitsID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 168, 0, 0))

        Dim infrastructureAssetsStringId As Integer
        infrastructureAssetsStringId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 210, 0, 0))

        Dim mineTypesID As Integer
        mineTypesID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 362, 0, 0))

        Dim randomId As Integer
        ' This list comes from the SE_Random library, not SE_Data. It supplies randomListSetting
        ' and the display names for RANDOMKEY lock parts.
        randomId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))

        Dim regimeListID As Integer
        regimeListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 143, 0, 0))

        Dim mineTypesStringId As Integer
        ' Resolves the same list (362) as mineTypesID. The forest scan reads this variable and the
        ' mining check reads the other.
        mineTypesStringId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 362, 0, 0))

        ' Row 84, column 2 of the random-settings list. A value of 1 or more makes every category
        ' 7 (river or sea) asset unbuildable further down.
        randomListSetting = Val(game.Data.StringListObj(randomId).GetData(0, 84, 2))

        Dim zoneValue As Integer
        ' The hex's Zones value is the row key into the zone list: column 6 gives the zone's
        ' assigned location id and column 8 its owning regime. With no assigned location (0 or
        ' less), assignedLocHex stays -1; x2b/y2b are overwritten by the forest scan before any
        ' later use.
        zoneValue = CInt(CheckLibVarHex(x, y, NN_SE, "Zones"))
        assignedLoc = Val(game.Data.StringListObj(thisStringListId).GetData(0, zoneValue, 6))
        assignedLocHex = -1
        x2b = -1
        y2b = -1
        If assignedLoc > 0 Then
            assignedLocHex = game.HandyFunctionsObj.GetLocationByID(assignedLoc)
            x2b = game.Data.LocObj(assignedLocHex).X
            y2b = game.Data.LocObj(assignedLocHex).Y
        End If
        requiresAllowGrainFarming = True
        ' Stays True only when the zone belongs to regimeId. When False, every asset type is
        ' hidden at the coarse stage, so a foreign zone yields an empty result.
        randomInsteadOfTechlevelCheck = True
        Dim zoneRegime As Integer = Val(game.Data.StringListObj(thisStringListId).GetData(0, zoneValue, 8))
        If zoneRegime <> regimeId Then randomInsteadOfTechlevelCheck = False
        ' requiresAllowGrainFarming is cleared only when the zone's assigned location sits exactly
        ' on this hex.
        If assignedLocHex > -1 Then
            If game.Data.LocObj(assignedLocHex).X = x And game.Data.LocObj(assignedLocHex).Y = y Then
                requiresAllowGrainFarming = False
            End If
        End If
        ' City level of the zone, read from the hex-features list in the row whose column 0 is the
        ' zone and column 1 is "city". A non-numeric value reads as 0, which fails the city level
        ' check for any asset level of 1 or more.
        nearbyCityLevel = Val(game.Data.StringListObj(hexfeaturesID).GetData2(0, zoneValue, 1, "city", 2))

        Dim landscape As Integer
        landscape = game.Data.MapObj(0).HexObj(x, y).LandscapeType

        Dim landscapeIsMountain As Boolean = False
        bordersSidro = False
        onSpecialHex = False
        Dim landscapeIsSatisfactory As Boolean
        landscapeIsSatisfactory = False

        ' Column 12 of the regime list holds the regime's capital location id, compared with the
        ' zone's assigned location for category 9 assets.
        regimeCapitalLocId = Val(game.Data.StringListObj(regimeListID).GetData(0, regimeId, 12))

        Dim specialId As Integer
        ' A Special value from 1 to 99 satisfies the volcano requirement of category 8. A value of
        ' 0, or of 100 or more, does not.
        specialId = game.Data.FindLibVar("Special", "SE_Data")
        specialZone = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(specialId)
        If specialZone > 0 And specialZone < 100 Then
            landscapeIsSatisfactory = True
        End If

        ' These landscape type codes count as mountainous for the category 6 check.
        If landscape = 6 Or landscape = 7 Or landscape = 16 Or landscape = 17 Or landscape = 18 Or landscape = 25 Or landscape = 26 Or landscape = 29 Then
            landscapeIsMountain = True
        End If

        ' Shortest distance to a same-regime hex whose landscape type has a positive column 3 in
        ' list 362. It stays 9999 when no such hex is found or the list has fewer than 4 columns,
        ' and 9999 fails every category 12 check.
        Dim nearbyForest As Integer = 9999
        If game.Data.StringListObj(mineTypesStringId).Width >= 4 Then
            ' The scan covers a 7 by 7 box centred on the hex. y is clamped to 0..MapHeight while
            ' x wraps around, so valid columns run from 0 to MapWidth inclusive.
            Dim startX As Integer = x - 3
            Dim endX As Integer = x + 3
            Dim startY As Integer = y - 3
            Dim endY As Integer = y + 3
            If startY < 0 Then startY = 0
            If endY > game.Data.MapObj(0).MapHeight Then endY = game.Data.MapObj(0).MapHeight
            For x1 As Integer = startX To endX
                For y1 As Integer = startY To endY
                    x2b = x1
                    y2b = y1
                    ' Wrap example with MapWidth 50: x2b 52 becomes 52 - 51 = 1, and x2b -2
                    ' becomes 50 - (2 - 1) = 49.
                    If x2b > game.Data.MapObj(0).MapWidth Then
                        x2b -= (game.Data.MapObj(0).MapWidth + 1)
                    End If
                    If x2b < 0 Then
                        x2b = game.Data.MapObj(0).MapWidth - (Math.Abs(x2b) - 1)
                    End If

                    ' Only hexes owned by the same regime as the target hex count, and the target
                    ' hex itself is tested as well.
                    If game.Data.MapObj(0).HexObj(x2b, y2b).Regime = game.Data.MapObj(0).HexObj(x, y).Regime Then
                        Dim nearbyType As Integer
                        nearbyType = Val(game.Data.StringListObj(mineTypesStringId).GetData(0, game.Data.MapObj(0).HexObj(x2b, y2b).LandscapeType, 3))
                        If nearbyType > 0 Then
                            Dim nearbyTemp As Integer
                            nearbyTemp = game.HandyFunctionsObj.Distance(x, y, 0, x2b, y2b, 0, 9999)
                            If nearbyTemp < nearbyForest Then nearbyForest = nearbyTemp
                        End If
                    End If

                Next
            Next
        End If

        ' bordersSidro and onSpecialHex together feed the category 7 river-or-sea check.
        If game.HandyFunctionsObj.IsHexNextToSea(x, y, 0) Then
            bordersSidro = True
        End If

        onSpecialHex = False

        ' The hex counts as on a river when any of its six sides has a RiverType from 0 to 9 other
        ' than 4 and 5. Sides with -1 or with 10 or more do not count.
        For riverTypeX = 0 To 5
            specialZone = game.Data.MapObj(0).HexObj(x, y).RiverType(riverTypeX)
            If specialZone <> 4 And specialZone <> 5 And specialZone < 10 And specialZone > -1 Then
                onSpecialHex = True
            End If
        Next

        Dim thcount As Integer
        ' assetList is indexed by the category in column 4 of the asset-type list, so it is sized
        ' from that column's highest value plus spare slots.
        thcount = game.Data.StringListObj(assetTypeID).GetHighestValue(4, False)
        ReDim assetList(thcount + 9)

        ' Check if a asset has already been built here.

        For i = 0 To game.Data.StringListObj(fragmentAssetsID).Length
            element_6 = Val(game.Data.StringListObj(fragmentAssetsID).Data(i, 0))
            elem_15 = Val(game.Data.StringListObj(fragmentAssetsID).Data(i, 14))
            'also add protected assets
            If element_6 = zoneValue Or elem_15 > 0 Then
                element_3 = Val(game.Data.StringListObj(fragmentAssetsID).Data(i, 1))
                x2b = Val(game.Data.StringListObj(fragmentAssetsID).Data(i, 3))
                y2b = Val(game.Data.StringListObj(fragmentAssetsID).Data(i, 4))
                If x2b = x And y2b = y Then
                    protectedId = Val(game.Data.StringListObj(assetTypeID).GetData(0, element_3, 3))
                    hexAsset = Val(game.Data.StringListObj(assetTypeID).GetData(0, element_3, 4))
                    If protectedId = 1 Then
                        assetList(hexAsset) += 1
                    End If
                End If
            End If
        Next

        ' Main pass: one asset-type row per iteration, from index 0 through Length inclusive.
        For i = 0 To game.Data.StringListObj(assetTypeID).Length
            element_2 = Val(game.Data.StringListObj(assetTypeID).Data(i, 0))
            rstr = game.Data.StringListObj(assetTypeID).Data(i, 1)

            ' A value of -1 lists every type; any other value restricts the result to the type
            ' with that id in column 0.
            If specificAssetTypeId = -1 Or specificAssetTypeId = element_2 Then
                Dim canbuild As Boolean = True
                Dim sday As New SimpleStringList
                Dim canShow As Boolean = False

                Dim soeMentionNotAnymoreLegal As Boolean = False

                ' Column 32 is a level factor for the city level check. It is read only when the
                ' list is wide enough and is raised to at least 1. Example: factor 2 with city
                ' level 2 allows asset levels up to 4.
                Dim asset_level_original As Integer = 1
                If game.Data.StringListObj(assetTypeID).Width >= 32 Then
                    asset_level_original = Val(game.Data.StringListObj(assetTypeID).Data(i, 32))
                    If asset_level_original < 1 Then asset_level_original = 1
                End If

                elem_6b = Val(game.Data.StringListObj(assetTypeID).Data(i, 13))
                elem_15 = Val(game.Data.StringListObj(assetTypeID).Data(i, 14))

                ' Column 15 equal to 1 turns on the crop rainfall and temperature checks.
                elem_1 = Val(game.Data.StringListObj(assetTypeID).Data(i, 15))

                ' Column 2 is the level, compared against city level and trait values and used as
                ' the forest range. Column 3 drives the one-per-hex and city/outside-city rules.
                ' Column 4 selects the category checks. Column 5 is 1 for public and 0 for private
                ' types.
                elem_2 = Val(game.Data.StringListObj(assetTypeID).Data(i, 2))
                element_3 = Val(game.Data.StringListObj(assetTypeID).Data(i, 3))
                element_4 = Val(game.Data.StringListObj(assetTypeID).Data(i, 4))
                element_5 = Val(game.Data.StringListObj(assetTypeID).Data(i, 5))

                element_3 = Val(game.Data.StringListObj(assetTypeID).Data(i, 3))
                elem_9 = Val(game.Data.StringListObj(assetTypeID).Data(i, 9))
                ' Column 26 names a regime trait whose value must reach the asset level. A name of
                ' one character or less means there is no trait requirement.
                requiredCharacterTrait = game.Data.StringListObj(assetTypeID).Data(i, 26)

                ' When canShow becomes True, every detailed check under "If canShow = False"
                ' is skipped, and the asset is left out of the result. Here that happens for
                ' every asset when the zone belongs to another regime.
                If randomInsteadOfTechlevelCheck = False Then
                    canbuild = False
                    canShow = True
                End If

                ' onlyPublic hides private types (column 5 = 0) and takes precedence. onlyPrivate
                ' is consulted only when onlyPublic is False.
                If onlyPublic = True Then
                    If Val(game.Data.StringListObj(assetTypeID).Data(i, 5)) = 0 Then 'It's a private one
                        canbuild = False
                        canShow = True
                    End If
                ElseIf onlyPrivate = True Then
                    If Val(game.Data.StringListObj(assetTypeID).Data(i, 5)) = 1 Then 'It's a public one
                        canbuild = False
                        canShow = True
                    End If
                End If

                ' Column 13 below 1 hides the type outright.
                If elem_6b < 1 Then
                    canShow = True
                End If

                elem_15 = Val(game.Data.StringListObj(assetTypeID).Data(i, 14))
                elem_2 = Val(game.Data.StringListObj(assetTypeID).Data(i, 2))

                'Check if the asset level can be built in general
                Dim assetLevelAllowsBuilding As Boolean = False
                ' A level above 1 needs the type one level lower in the same group (column 14)
                ' already placed on this hex. Example: a level 3 type in group 5 looks for the
                ' type with column 14 = 5 and column 2 = 2. This is skipped when canbuild is
                ' already False, and assetLevelAllowsBuilding then stays False.
                If elem_2 > 1 And canbuild = True Then
                    ' element_2 is reused here for the predecessor's type id, overwriting the
                    ' column 0 value read at the top of the loop.
                    element_2 = Val(game.Data.StringListObj(assetTypeID).GetData2(14, elem_15, 2, elem_2 - 1, 0))
                    If element_2 > 0 Then
                        ' The lookup is keyed by zone, predecessor type, x, y and column 8 = 0,
                        ' and returns column 9, which serves as the placed asset's key. A result
                        ' below 1 means the predecessor is not on this hex, so the row is hidden.
                        location3 = Val(game.Data.StringListObj(fragmentAssetsID).GetData5(0, zoneValue, 1, element_2, 3, x, 4, y, 8, 0, 9))
                        If location3 < 1 Then
                            canbuild = False
                            canShow = True
                        Else
                            ' A positive column 8 on the record keyed by location3 keeps the row
                            ' visible but unbuildable while the predecessor is still being built.
                            thing = Val(game.Data.StringListObj(fragmentAssetsID).GetData(9, location3, 8))
                            If thing > 0 Then
                                'cant build yet
                                canbuild = False
                                sday.Add("Precursor is still under construction.", 1, 0, 0, 0, 0, 0, True, False)
                            Else
                                assetLevelAllowsBuilding = True
                            End If
                        End If
                    Else
                        'cant build yet
                        canbuild = False
                        canShow = True
                    End If
                End If

                ' Category 11 types are hidden entirely on hexes not next to the sea; the stricter
                ' sea-zone test comes later.
                If element_4 = 11 AndAlso game.HandyFunctionsObj.IsHexNextToSea(x, y, 0) = False Then
                    canbuild = False
                    canShow = True
                End If

                ' An upgrade whose predecessor check passed is exempt from the one-per-hex rule,
                ' even when the predecessor is among the counted assets.
                If element_3 = 1 And assetList(element_4) >= 1 And assetLevelAllowsBuilding = False Then
                    canbuild = False
                    sday.Add("One of this kind of Asset Type is already present in this Hex.", 1, 0, 0, 0, 0, 0, True, False)
                End If

                ' Detailed checks run only for rows still shown, and the result Add sits inside
                ' this block, so rows hidden so far produce no result row. Checks do not stop at
                ' the first failure, so several reasons can accumulate for one row.
                If canShow = False Then
                    If element_5 = 1 Then
                        'check for city level/techlevels
                        If nearbyCityLevel * asset_level_original < elem_2 Then
                            canbuild = False
                            sday.Add("City level has to be at least " & game.HandyFunctionsObj.GetRomanNumerical(elem_2) & ".", 1, 0, 0, 0, 0, 0, True, False)
                        End If
                        If requiredCharacterTrait.Length > 1 Then
                            ' The regime's trait value is read from list 210 in the row keyed by
                            ' regime id in column 0 and trait name in column 1.
                            thing = Val(game.Data.StringListObj(infrastructureAssetsStringId).GetData2(0, regimeId, 1, requiredCharacterTrait, 2))
                            If thing < elem_2 Then 'character trait is insufficient
                                canbuild = False
                                mention = requiredCharacterTrait
                                ' Trait names containing culture, tech or admin get a friendlier
                                ' display name. If several match, the last test wins, so admin
                                ' overrides tech and tech overrides culture.
                                If InStr(requiredCharacterTrait, "culture") > 0 Then
                                    mention = "Civilisation Level"
                                End If
                                If InStr(requiredCharacterTrait, "tech") > 0 Then
                                    mention = "Tech Level"
                                End If
                                If InStr(requiredCharacterTrait, "admin") > 0 Then
                                    mention = "Admin Level"
                                End If
                                sday.Add(mention & " has to be at least level " & elem_2.ToString & ".", 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If

                    If element_4 = 11 Then
                        seaZoneNearby = 0
                        ' At least one of the six neighbours must be an on-map sea hex with a
                        ' positive Zones value. Sea hexes without a zone do not qualify.
                        For j = 1 To 6
                            nearbySeaHex = game.HandyFunctionsObj.HexNeighbour(x, y, 0, j)
                            If nearbySeaHex.onmap = True Then
                                If game.HandyFunctionsObj.IsHexSea(nearbySeaHex.x, nearbySeaHex.y, 0) = True Then
                                    elem_13 = CInt(CheckLibVarHex(nearbySeaHex.x, nearbySeaHex.y, NN_SE, "Zones"))
                                    If elem_13 > 0 Then
                                        seaZoneNearby = 1
                                    End If
                                End If
                            End If
                        Next
                        If seaZoneNearby = 0 Then
                            canbuild = False
                            sday.Add("This Asset Type can only be built next to a Sea Zone (not lake).", 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If

                    ' Column 3 value 3 is refused inside a city and value 0 outside one. Other
                    ' values pass in both cases.
                    If isCity = True Then
                        If element_3 = 3 Then
                            canbuild = False
                            sday.Add("This Asset Type can only be built outside a City hex.", 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    Else
                        If element_3 = 0 Then
                            canbuild = False
                            sday.Add("This Asset Type can only be built inside a City hex.", 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If

                    ' Category 2 compares the hex's mining variables with the mine type in column
                    ' 9.
                    If element_4 = 2 Then
                        miningTypeId = game.Data.FindLibVar("MiningType", NN_SE)
                        miningType = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(miningTypeId)
                        miningReserveId = game.Data.FindLibVar("MiningReserve", NN_SE)
                        miningReserve = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(miningReserveId)
                        'Check if the asset requires specific mining discovery level
                        elem_13 = Val(game.Data.StringListObj(mineTypesID).GetData2(0, game.Data.MapObj(0).HexObj(x, y).LandscapeType, 1, elem_9, 2))
                        If elem_13 <= 0 Then
                            If miningType < 1 Or miningReserve < 1 Then
                                canbuild = False
                                sday.Add("No deposits discovered for this type of mine in this hex.", 1, 0, 0, 0, 0, 0, True, False)
                            ElseIf miningType <> elem_9 Then
                                canbuild = False
                                sday.Add("Not the right kind of desposits in this hex for this type of mine.", 1, 0, 0, 0, 0, 0, True, False)
                            Else
                                miningEaseId = game.Data.FindLibVar("MiningEase", NN_SE)
                                miningEase = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(miningEaseId)
                                miningDiscoveryId = game.Data.FindLibVar("MiningDiscovery", NN_SE)
                                miningDiscovery = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(miningDiscoveryId)
                                If miningDiscoveryId <= 0 Then miningDiscoveryId = 10
                                ' Even with deposits of the right type, a MiningDiscovery value
                                ' above 0 gives the no-deposits reason.
                                If miningDiscovery > 0 Then
                                    canbuild = False
                                    sday.Add("No deposits discovered for this type of mine in this hex.", 1, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        End If

                    End If

                    ' The mountain requirement applies only while the numeric Designer value is
                    ' below 205. From 205 on, category 6 can be built on any landscape.
                    If element_4 = 6 AndAlso (landscapeIsMountain = False And CInt(Val(game.Data.Designer)) < 205) Then
                        canbuild = False
                        sday.Add("Can only be constructed in mountainous area.", 1, 0, 0, 0, 0, 0, True, False)
                    End If

                    If element_4 = 12 Then
                        ' Column 2 doubles as the allowed forest range here. Example: level 2 with
                        ' the nearest friendly forest at distance 3 fails, while distance 2
                        ' passes.
                        If nearbyForest > elem_2 Then
                            canbuild = False
                            sday.Add("Can only be constructed if friendly forest Hex in range " & elem_2.ToString & ".", 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If

                    ' Refused when the hex has neither a qualifying river side nor a sea
                    ' neighbour, and always refused when randomListSetting is 1 or more.
                    If element_4 = 7 AndAlso ((onSpecialHex = False And bordersSidro = False) Or randomListSetting >= 1) Then
                        canbuild = False
                        sday.Add("Can only be constructed next to river or sea.", 1, 0, 0, 0, 0, 0, True, False)
                    End If

                    'volcano
                    If element_4 = 8 Then
                        If landscapeIsSatisfactory = False Then
                            canbuild = False
                            sday.Add("Can only be constructed on a volcano hex.", 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If

                    If element_4 = 9 Then
                        ' Compares the zone's assigned location with the capital location, so any
                        ' hex in the capital's zone qualifies, not only the capital hex itself.
                        If assignedLoc <> regimeCapitalLocId Then
                            canbuild = False
                            sday.Add("Can only be constructed in your Capital.", 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If

                    If elem_1 = 1 Then 'Needs valid crops
                        'check Vegetation
                        vegetationId = game.Data.FindLibVar("Vegetation", NN_SE)
                        ' rainfall ends up as the largest of four values: the SE_Data rain
                        ' variable and the SE_Random winter, summer and general rain maps.
                        vegetation = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(vegetationId)
                        rainId = game.Data.FindLibVar("rain", NN_SE)
                        rainfall = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(rainId)
                        rainId = game.Data.FindLibVar("rainmapWinter", "SE_Random")
                        rainTemp = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(rainId)
                        If rainTemp > rainfall Then
                            rainfall = rainTemp
                        End If
                        rainId = game.Data.FindLibVar("rainmapSummer", "SE_Random")
                        rainTemp = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(rainId)
                        If rainTemp > rainfall Then
                            rainfall = rainTemp
                        End If

                        rainId = game.Data.FindLibVar("rainmap", "SE_Random")
                        rainTemp = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(rainId)
                        If rainTemp > rainfall Then
                            rainfall = rainTemp
                        End If

                        ' The arid test applies only for nonzero vegetation outside 4 to 8.
                        ' Example: vegetation 2, peak rainfall 80 and crop type 11 give "Too
                        ' arid". Crop type 12 is exempt, and so is any rainfall above 100.
                        If vegetation < 4 Or vegetation > 8 Then
                            If vegetation <> 0 Then
                                'check rain @ spot (not over 100)
                                If rainfall <= 100 Then
                                    cropsListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 147, 0, 0))
                                    ' element_2 here holds the predecessor id when the level check
                                    ' above ran, otherwise this row's own column 0 id. Column 5 of
                                    ' list 147 is read with that key.
                                    cropType = Val(game.Data.StringListObj(cropsListId).GetData(0, element_2, 5))
                                    If cropType <> 12 Then
                                        canbuild = False
                                        sday.Add("Too arid for open farming.", 1, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If elem_1 = 1 Then 'Needs valid temperatures
                        temperatureId = game.Data.FindLibVar("TemperatureMap", "SE_Random")
                        temperature = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temperatureId)
                        'ok, we got the temperature for this hex now.

                        cropTypeListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 147, 0, 0))
                        ' Same list (156) as hexfragmentStringID. Rows 20 to 24 hold thresholds
                        ' for crop type 11 and rows 30 to 34 for crop type 12, all in column 2.
                        climateListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(NN_SE, 156, 0, 0))

                        mNumber = Val(game.Data.StringListObj(cropTypeListId).GetData(0, element_2, 5))

                        temp20 = Val(game.Data.StringListObj(climateListId).GetData(0, 20, 2))
                        temp21 = Val(game.Data.StringListObj(climateListId).GetData(0, 21, 2))

                        temp22 = Val(game.Data.StringListObj(climateListId).GetData(0, 22, 2))
                        temp23 = Val(game.Data.StringListObj(climateListId).GetData(0, 23, 2))

                        temp24 = Val(game.Data.StringListObj(climateListId).GetData(0, 24, 2))

                        temp30 = Val(game.Data.StringListObj(climateListId).GetData(0, 30, 2))
                        temp31 = Val(game.Data.StringListObj(climateListId).GetData(0, 31, 2))

                        temp32 = Val(game.Data.StringListObj(climateListId).GetData(0, 32, 2))
                        temp33 = Val(game.Data.StringListObj(climateListId).GetData(0, 33, 2))

                        temp34 = Val(game.Data.StringListObj(climateListId).GetData(0, 34, 2))

                        ' Crop type 11: suitability is the smaller of the two
                        ' Helper_MinimalToGoodMod results, from rows 20/21 and rows 24/23. Below
                        ' 50 it refuses only when the hex is under 10 (too cold) or over 35 (too
                        ' hot). Between 10 and 35 nothing is refused.
                        If mNumber = 11 Then
                            tempSuitability = 100
                            mMul = Helper_MinimalToGoodMod(temp20, temp21, temperature)
                            innerMul = Helper_MinimalToGoodMod(temp24, temp23, temperature)
                            theMul = Math.Min(mMul, innerMul)
                            ' The division yields a Double that is rounded back into the Integer,
                            ' so 100 * 49 / 100 stays 49.
                            tempSuitability = tempSuitability * theMul / 100

                            If tempSuitability < 50 And temperature < 10 Then
                                canbuild = False
                                sday.Add("Too cold for open farming.", 1, 0, 0, 0, 0, 0, True, False)
                            End If
                            If tempSuitability < 50 And temperature > 35 Then
                                canbuild = False
                                sday.Add("Too hot for open farming.", 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                        ' Crop type 12 uses rows 30/31 and 34/33, and takes its cold and hot
                        ' limits from rows 31 and 33 rather than fixed temperatures. Any other
                        ' crop type skips the temperature test.
                        If mNumber = 12 Then
                            tempSuitability = 100
                            mMul = Helper_MinimalToGoodMod(temp30, temp31, temperature)
                            innerMul = Helper_MinimalToGoodMod(temp34, temp33, temperature)
                            theMul = Math.Min(mMul, innerMul)
                            tempSuitability = tempSuitability * theMul / 100
                            If tempSuitability < 50 And temperature < temp31 Then
                                canbuild = False
                                sday.Add("Too cold for open farming.", 1, 0, 0, 0, 0, 0, True, False)
                            End If
                            If tempSuitability < 50 And temperature > temp33 Then
                                canbuild = False
                                sday.Add("Too hot for open farming.", 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If

                    'Scavenge
                    If element_4 = 3 Then
                        scavengeId = game.Data.FindLibVar("Scavenge", NN_SE)
                        scavenge = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(scavengeId)
                        ' The hex's Scavenge value must reach at least 100.
                        If scavenge < 100 Then
                            canbuild = False
                            sday.Add("Nothing to scavenge in this hex.", 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If

                    ' canShow cannot change between the outer check and here, so this block runs
                    ' for every row that reached the detailed checks.
                    If canShow = False Then
                        'check for Lock_Requires: events
                        requiredEventLock = game.Data.StringListObj(assetTypeID).Data(i, 6)
                        If requiredEventLock.Length > 1 Then
                            ' The whole lock expression from column 6 is evaluated first, and a
                            ' result below 1 clears canbuild. The parts split on & and ; are then
                            ' re-evaluated only to explain the failure. A failing part of an
                            ' unrecognised kind adds no reason, so a row can be unbuildable with
                            ' fewer reasons than failing parts.
                            logicCheckStartReturn = CheckLogicStringStart(game.Data.StringListObj(factionTraitsID).ID, game.Data.StringListObj(xtraItemsID).ID, requiredEventLock, 0, Nothing)
                            If logicCheckStartReturn < 1 Then
                                canbuild = False
                                split_1 = requiredEventLock.Split(New Char() {"&"c, ";"c})
                                For i9 = 0 To split_1.GetUpperBound(0)

                                    logicCheckStartReturn = CheckLogicStringStart(game.Data.StringListObj(factionTraitsID).ID, game.Data.StringListObj(xtraItemsID).ID, split_1(i9), 0, Nothing)
                                    If logicCheckStartReturn < 1 Then

                                        If InStr(split_1(i9), "TECH") > 0 Then
                                            'techlevel.X.Y>=23
                                            split_4 = split_1(i9).Split(New String() {">="}, StringSplitOptions.None)
                                            split_5 = split_4(0).Split(New Char() {"."c}, StringSplitOptions.None)
                                            If split_5.GetUpperBound(0) >= 1 Then
                                                thing = Val(split_5(1))
                                                If split_4.GetUpperBound(0) >= 1 Then
                                                    slist_required = Val(split_4(1))
                                                    mention = game.Data.StringListObj(locationAssetStringID).GetData(0, thing, 1)
                                                    If mention.Length > 1 Then
                                                        ' Any research reason sets the unclear flag stored
                                                        ' with the row.
                                                        soeMentionNotAnymoreLegal = True
                                                        sday.Add("Research on " & mention & " has to be >= " & slist_required.ToString & " points.", 1, 0, 0, 0, 0, 0, True, False)
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' This reason text is fixed and ignores whatever level
                                            ' the part actually names.
                                            If InStr(split_1(i9), "feudalLevel") > 0 Then
                                                sday.Add("Needs to have Feudal Level 1.", 1, 0, 0, 0, 0, 0, True, False)
                                            Else
                                                If InStr(split_1(i9), "GAMEKEY") > 0 Then
                                                    ' The "<" form is tested before ">". Names come from
                                                    ' list 156, keyed by the number after the first dot,
                                                    ' giving lower-than or higher-than reasons.
                                                    If InStr(split_1(i9), "<") > 0 Then
                                                        split_4 = split_1(i9).Split(New String() {"<"}, StringSplitOptions.None)
                                                        split_5 = split_4(0).Split(New Char() {"."c}, StringSplitOptions.None)
                                                        If split_5.GetUpperBound(0) >= 1 Then
                                                            thing = Val(split_5(1))
                                                            If split_4.GetUpperBound(0) >= 1 Then
                                                                slist_required = Val(split_4(1))
                                                                mention = game.Data.StringListObj(hexfragmentStringID).GetData(0, thing, 1)
                                                                If mention.Length > 1 Then
                                                                    sday.Add("Planet " & mention & " has to be lower than level " & slist_required.ToString & ".", 1, 0, 0, 0, 0, 0, True, False)
                                                                End If
                                                            End If
                                                        End If
                                                    ElseIf InStr(split_1(i9), ">") > 0 Then
                                                        split_4 = split_1(i9).Split(New String() {">"}, StringSplitOptions.None)
                                                        split_5 = split_4(0).Split(New Char() {"."c}, StringSplitOptions.None)
                                                        If split_5.GetUpperBound(0) >= 1 Then
                                                            thing = Val(split_5(1))
                                                            If split_4.GetUpperBound(0) >= 1 Then
                                                                slist_required = Val(split_4(1))
                                                                mention = game.Data.StringListObj(hexfragmentStringID).GetData(0, thing, 1)
                                                                If mention.Length > 1 Then
                                                                    sday.Add("Planet " & mention & " has to be higher than level " & slist_required.ToString & ".", 1, 0, 0, 0, 0, 0, True, False)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    ' Parsed the same way as GAMEKEY, but names are
                                                    ' taken from the SE_Random list at index 86.
                                                    If InStr(split_1(i9), "RANDOMKEY") > 0 Then
                                                        If InStr(split_1(i9), "<") > 0 Then
                                                            split_4 = split_1(i9).Split(New String() {"<"}, StringSplitOptions.None)
                                                            split_5 = split_4(0).Split(New Char() {"."c}, StringSplitOptions.None)
                                                            If split_5.GetUpperBound(0) >= 1 Then
                                                                thing = Val(split_5(1))
                                                                If split_4.GetUpperBound(0) >= 1 Then
                                                                    slist_required = Val(split_4(1))
                                                                    mention = game.Data.StringListObj(randomId).GetData(0, thing, 1)
                                                                    If mention.Length > 1 Then
                                                                        sday.Add("Planet " & mention & " has to be lower than level " & slist_required.ToString & ".", 1, 0, 0, 0, 0, 0, True, False)
                                                                    End If
                                                                End If
                                                            End If
                                                        ElseIf InStr(split_1(i9), ">") > 0 Then
                                                            split_4 = split_1(i9).Split(New String() {">"}, StringSplitOptions.None)
                                                            split_5 = split_4(0).Split(New Char() {"."c}, StringSplitOptions.None)
                                                            If split_5.GetUpperBound(0) >= 1 Then
                                                                thing = Val(split_5(1))
                                                                If split_4.GetUpperBound(0) >= 1 Then
                                                                    slist_required = Val(split_4(1))
                                                                    mention = game.Data.StringListObj(randomId).GetData(0, thing, 1)
                                                                    If mention.Length > 1 Then
                                                                        sday.Add("Planet " & mention & " has to be higher than level " & slist_required.ToString & ".", 1, 0, 0, 0, 0, 0, True, False)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If

                                                End If
                                            End If

                                        End If
                                    End If
                                Next
                            End If
                        End If

                    End If

                    If canShow = False Then
                        ' Scans every asset type, including this row itself. In the same group
                        ' (column 14), any placed type other than the direct lower level hides
                        ' this row. Example: with levels 1, 2 and 3 and level 2 on the hex, levels
                        ' 1 and 2 are hidden, while level 3 stays because level 2 is its
                        ' predecessor.
                        For j = 0 To game.Data.StringListObj(assetTypeID).Length
                            If CInt(Val(game.Data.StringListObj(assetTypeID).Data(j, 14))) = CInt(Val(game.Data.StringListObj(assetTypeID).Data(i, 14))) Then
                                If CInt(Val(game.Data.StringListObj(assetTypeID).Data(j, 2))) + 1 <> CInt(Val(game.Data.StringListObj(assetTypeID).Data(i, 2))) Then
                                    otherAssetTypeId = Val(game.Data.StringListObj(assetTypeID).Data(j, 0))
                                    ' The lookup is keyed by type, x and y (columns 1, 3 and 4),
                                    ' without the zone, and returns column 9. A value above 0
                                    ' means such an asset stands on this hex.
                                    thing = Val(game.Data.StringListObj(fragmentAssetsID).GetData3(1, otherAssetTypeId, 3, x, 4, y, 9))
                                    If thing > 0 Then
                                        canbuild = False
                                        ' This hiding happens after the reasons were gathered, so
                                        ' the row is still added with the hidden flag set. It is
                                        ' the only path by which a row with that flag reaches the
                                        ' result.
                                        canShow = True
                                    End If
                                End If
                            ElseIf CInt(Val(game.Data.StringListObj(assetTypeID).Data(j, 5))) = 0 And CInt(Val(game.Data.StringListObj(assetTypeID).Data(i, 5))) = 1 Then
                                If CInt(Val(game.Data.StringListObj(assetTypeID).Data(j, 25))) > 0 Then
                                    thing = Val(game.Data.StringListObj(assetTypeID).Data(j, 25))
                                    otherGroup = Val(game.Data.StringListObj(assetTypeID).GetData(0, thing, 14))
                                    If otherGroup = CInt(Val(game.Data.StringListObj(assetTypeID).Data(i, 14))) Then
                                        privateAssetTypeId = Val(game.Data.StringListObj(assetTypeID).Data(j, 0))
                                        privateAssetPresent = Val(game.Data.StringListObj(fragmentAssetsID).GetData3(1, privateAssetTypeId, 3, x, 4, y, 9))
                                        If privateAssetPresent > 0 Then
                                            canbuild = False
                                            ' This reason carries 2 in the second Add field, where
                                            ' every other reason carries 1.
                                            sday.Add("Nationalize your Private Asset '" & game.Data.StringListObj(assetTypeID).Data(j, 1) & "' to obtain this Asset.", 2, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                    Dim mentions As String = ""

                    ' Flags stored with the row: buildable when no check failed, hidden only via
                    ' the sibling check, satisfied when the predecessor requirement was met, and
                    ' unclear when a research reason was produced.
                    Dim oneIsBuildable As Integer = 0
                    Dim oneCantBuild As Integer = 0
                    Dim oneIsSatisfied As Integer = 0
                    Dim unclear As Integer = 0
                    If canbuild = True Then
                        oneIsBuildable = 1
                    End If
                    If canShow = True Then
                        oneCantBuild = 1
                    End If
                    If assetLevelAllowsBuilding = True Then
                        oneIsSatisfied = 1
                    End If
                    If soeMentionNotAnymoreLegal = True Then
                        unclear = 1
                    End If

                    ' Reasons are reordered with ReverseSort and then joined with "#", so two
                    ' reasons A and B become one string such as "A#B" in sorted order.
                    sday.ReverseSort()

                    For n = 0 To sday.Counter
                        If n > 0 Then mentions &= "#"
                        mentions &= sday.Id(n)
                    Next

                    ' The row's own id is re-read because element_2 may still hold the predecessor
                    ' id from the level check. Rows with an id of 0 or less are dropped.
                    element_2 = Val(game.Data.StringListObj(assetTypeID).Data(i, 0))

                    ' Stored fields are the joined reasons, 0, the type id, then the buildable,
                    ' hidden, satisfied and unclear flags.
                    If element_2 > 0 Then result.Add(mentions, 0, element_2, oneIsBuildable, oneCantBuild, oneIsSatisfied, unclear, False, False)
                End If
            End If
        Next

        ' Callers receive rows only for types that passed the coarse filters. The list is empty
        ' for foreign zones or when every type was filtered out.
        Return result
    End Function
End Class
