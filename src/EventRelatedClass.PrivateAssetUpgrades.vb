' Decides which private assets a zone may upgrade or build, and what each costs in credits, using
' the string-list tables that the HelperEconomyData slots point to: the assets table, asset types,
' zones, construction costs, production costs and logic flags. The two upgrade finders scan every
' asset in hed.zoneId, look up the next level of each asset's family, and return a sorted
' SimpleList of upgrade type, credit cost and the asset's stored credits. The cost helper checks
' one asset type at one coordinate and returns its credit cost, or -1 when it cannot be built.
' Every path runs the same gates in the same order: Helper_GetConstructList placement, the city
' level cap, the type's logic string against the flag tables, a population-support limit against
' popSurplus, and the credit budget. The two upgrade finders write ZONEID, REGIMEID and ROUND into
' the flag-instruction table before they run any logic strings.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns one entry per qualifying asset in hed.zoneId: the next-level type id, its credit
    ''' cost and the credits stored on the asset row. If any asset that reaches the upgrade stage
    ''' has a positive upgrade path id, the whole result is cleared, even when that asset itself
    ''' fails the later checks. popSurplus defaults to -1, which skips the population-support check.
    ''' </summary>
    Public Function Helper_GetPrivateAssetsThatCanUpgrade(ByRef hed As HelperEconomyData, familyId As Integer, creditsAvailable As Integer, Optional popSurplus As Integer = -1) As SimpleList
        Dim rList As New SimpleList
        Dim thex As Integer
        Dim they As Integer
        Dim zoneId As Integer
        Dim loyalty As Integer
        Dim assettypeid As Integer
        Dim ownerFamilyId As Integer
        Dim credits As Integer
        Dim upgradePathId As Integer
        Dim idx As Integer
        Dim tpopsupportp As Integer
        Dim tpopsupportc As Integer

        Dim checkClass As Integer
        Dim checkLevel As Integer
        Dim upgradeAssetTypeId As Integer
        Dim upgradeClass As Integer
        Dim assetFamilyId As Integer
        Dim slist As SimpleStringList
        Dim zonex As Integer
        Dim pixelx As Integer
        Dim pixely As Integer

        Dim constructHere As Boolean

        Dim upgradeLogic As String
        Dim canBuildHere As Boolean
        Dim doesPassCost As Boolean
        Dim upgradeCost As Integer
        Dim prodCheckId As Integer
        Dim supportBase As Integer
        Dim supportProdCost As Integer
        Dim supportDeficit As Integer
        Dim miningType As Integer
        Dim miningReserve As Integer
        Dim minReserveRequired As Integer
        Dim libvarid As Integer

        Dim gotProvinceUpgrade As Boolean = False

        ' These three entries are the context that CheckLogicStringStart reads further down, so
        ' they must be written before the loop evaluates any logic string.
        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "ZONEID", 1, hed.zoneId, False)
        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "REGIMEID", 1, hed.regid, False)
        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "ROUND", 1, game.Data.Round, False)

        ' Scans every asset row. Rows in other zones are skipped, so every column read below
        ' belongs to an asset in hed.zoneId.
        For i As Integer = 0 To game.Data.StringListObj(hed.slotAssets).Length


            zoneId = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 0))
            If zoneId = hed.zoneId Then
                assettypeid = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 1))
                thex = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 3))
                they = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 4))
                loyalty = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 5))
                upgradePathId = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 8))
                credits = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 9))
                ownerFamilyId = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 11))

                ' The asset's type row gives its level (column 2), upgrade class (column 5) and
                ' family (column 14). The level drives both the next-level lookup and the city
                ' cap.
                checkLevel = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assettypeid, 2))
                upgradeClass = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assettypeid, 5))
                checkClass = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assettypeid, 7))
                assetFamilyId = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assettypeid, 14))

                ' A familyId below 1 lets every family past this first filter. The later check
                ' still needs assetFamilyId = familyId, so only matching rows can reach the
                ' result.
                If familyId = assetFamilyId Or familyId < 1 Then

                    ' A positive zone location id is turned into a location index. Its X/Y replace
                    ' the asset's coordinates only when the asset row stores -1, meaning it has no
                    ' hex of its own.
                    zonex = Val(game.Data.StringListObj(hed.slotZones).GetData(0, zoneId, 6))
                    If zonex > 0 Then
                        zonex = game.HandyFunctionsObj.GetLocationByID(zonex)
                        If thex = -1 Then
                            thex = game.Data.LocObj(zonex).X
                            they = game.Data.LocObj(zonex).Y
                        End If
                    End If

                    ' Zone columns 10 and 11 hold the zone's own coordinate. constructHere tells
                    ' Helper_GetConstructList whether the asset sits exactly on that spot.
                    pixelx = Val(game.Data.StringListObj(hed.slotZones).GetData(0, zoneId, 10))
                    pixely = Val(game.Data.StringListObj(hed.slotZones).GetData(0, zoneId, 11))
                    constructHere = False
                    If pixelx = thex And pixely = they Then
                        constructHere = True
                    End If

                    ' Column 32 is read only when the type table is at least 32 columns wide. A
                    ' missing, zero or negative value falls back to 1, so the city cap below is
                    ' never multiplied by less than 1.
                    Dim maxSize As Integer = 1
                    If game.Data.StringListObj(hed.slotAssetTypes).Width >= 32 Then
                        maxSize = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assettypeid, 32))
                        If maxSize < 1 Then
                            maxSize = 1
                        End If
                    End If

                    ' Finds the type in the same family (column 14) whose level (column 2) is one
                    ' higher, and returns its id from column 0. For example, a level-2 asset looks
                    ' for the level-3 type of its family. No such type yields 0, and the asset is
                    ' skipped.
                    upgradeAssetTypeId = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData2(14, assetFamilyId, 2, checkLevel + 1, 0))
                    If upgradeAssetTypeId > 0 Then
                        ' Placement is checked for the upgrade type at the asset's coordinate.
                        ' Only a first value of 1 in Data2 lets the asset go on.
                        slist = Helper_GetConstructList(hed.regid, thex, they, upgradeAssetTypeId, False, True, constructHere)

                        If slist.Data2(0) = 1 Then
                            ' The asset must have a non-positive upgrade class and a positive
                            ' level, and the current level must be strictly below hed.city *
                            ' maxSize. For example, with city 2 and maxSize 1, a level-1 asset may
                            ' go to level 2, but a level-2 asset stops here.
                            If upgradeClass <= 0 And assetFamilyId = familyId And checkLevel > 0 And checkLevel < hed.city * maxSize Then
                                upgradeAssetTypeId = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData2(14, assetFamilyId, 2, checkLevel + 1, 0))
                                If upgradeAssetTypeId > 0 Then
                                    canBuildHere = True
                                    ' A logic string of one character or fewer counts as no
                                    ' condition. A longer one must evaluate to at least 1 against
                                    ' the flag tables, or the upgrade is blocked.
                                    upgradeLogic = game.Data.StringListObj(hed.slotAssetTypes).GetData(0, upgradeAssetTypeId, 6)
                                    If upgradeLogic.Length > 1 Then
                                        If CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, upgradeLogic, 0, Nothing) < 1 Then
                                            canBuildHere = False
                                        End If
                                    End If

                                    ' This flag is set before canBuildHere and the cost checks, so
                                    ' an asset with an upgrade path still empties the final list
                                    ' even when it cannot afford or build its upgrade.
                                    If upgradePathId > 0 Then
                                        gotProvinceUpgrade = True
                                    End If

                                    If canBuildHere Then
                                        ' The credit cost is found by matching the upgrade type in
                                        ' column 0, 3 in column 1 and "credits" in column 2, and
                                        ' reading column 3.
                                        upgradeCost = Val(game.Data.StringListObj(hed.slotConstructionCost).GetData3(0, upgradeAssetTypeId, 1, 3, 2, "credits", 3))
                                        If upgradeCost <= creditsAvailable Then
                                            doesPassCost = True
                                            ' This check runs only for upgrade class 0 and a
                                            ' non-negative popSurplus. It sums the "poppoints"
                                            ' rows of production class 3, with current-type rows
                                            ' going to supportBase and upgrade-type rows going to
                                            ' supportProdCost.
                                            If upgradeClass = 0 And popSurplus >= 0 Then
                                                supportProdCost = 0
                                                supportBase = 0
                                                For idx = 0 To game.Data.StringListObj(hed.slotProdCost).Length
                                                    prodCheckId = Val(game.Data.StringListObj(hed.slotProdCost).Data(idx, 0))
                                                    If prodCheckId = assettypeid Or prodCheckId = upgradeAssetTypeId Then
                                                        tpopsupportc = Val(game.Data.StringListObj(hed.slotProdCost).Data(idx, 2))
                                                        If tpopsupportc = 3 Then
                                                            If LCase(game.Data.StringListObj(hed.slotProdCost).Data(idx, 3)) = "poppoints" Then
                                                                tpopsupportp = Val(game.Data.StringListObj(hed.slotProdCost).Data(idx, 4))
                                                                If prodCheckId = assettypeid Then
                                                                    supportBase += tpopsupportp
                                                                Else
                                                                    supportProdCost += tpopsupportp
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Next

                                                ' The check applies only when both sums are
                                                ' positive. It fails when the extra points exceed
                                                ' CInt(0.9 * popSurplus). For example, base 4 and
                                                ' upgrade 10 give a deficit of 6; a surplus of 5
                                                ' gives CInt(4.5) = 4 under banker's rounding, so
                                                ' the upgrade fails, while a surplus of 7 gives 6
                                                ' and passes.
                                                If supportProdCost > 0 And supportBase > 0 Then
                                                    supportDeficit = supportProdCost - supportBase
                                                    If (supportDeficit > 0 And supportDeficit > CInt(0.9 * popSurplus)) Then
                                                        doesPassCost = False
                                                    End If
                                                End If
                                            End If

                                            ' Only a current type whose column 4 is 4 gets the hex
                                            ' reserve check. The hex's own miningType value then
                                            ' replaces the table value and picks the base reserve.
                                            miningType = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assettypeid, 4))
                                            If miningType = 4 Then
                                                libvarid = game.Data.FindLibVar("miningType", "SE_Data")
                                                miningType = game.Data.MapObj(0).HexObj(thex, they).GetHexLibVarValue(libvarid)
                                                libvarid = game.Data.FindLibVar("miningReserve", "SE_Data")
                                                miningReserve = game.Data.MapObj(0).HexObj(thex, they).GetHexLibVarValue(libvarid)
                                                ' The base reserve per hex mining type is 100, 50,
                                                ' 20, 2 or 250 for types 1 to 5, and 10 for any
                                                ' other value.
                                                minReserveRequired = 10
                                                If miningType = 1 Then
                                                    minReserveRequired = 100
                                                End If
                                                If miningType = 2 Then
                                                    minReserveRequired = 50
                                                End If
                                                If miningType = 3 Then
                                                    minReserveRequired = 20
                                                End If
                                                If miningType = 4 Then
                                                    minReserveRequired = 2
                                                End If
                                                If miningType = 5 Then
                                                    minReserveRequired = 250
                                                End If
                                                ' The base is scaled by the current level. For
                                                ' example, hex type 2 at level 1 needs 50 * (5 + 25)
                                                ' = 1500 reserve.
                                                minReserveRequired = minReserveRequired * (5 + 25 * checkLevel)
                                                ' A hex miningType of 0 or less skips the reserve
                                                ' limit entirely.
                                                If miningType > 0 And miningReserve < minReserveRequired Then
                                                    doesPassCost = False
                                                End If
                                            End If

                                            If doesPassCost Then
                                                ' The entry carries the upgrade type id, its credit
                                                ' cost and the asset's stored credits. This variant
                                                ' passes True as the eighth argument to Add.
                                                rList.Add(upgradeAssetTypeId, upgradeCost, credits, 0, 0, 0, 0, True, False)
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

        ' A single province-path asset discards every upgrade already collected, so the caller
        ' gets an empty list.
        If gotProvinceUpgrade Then
            rList = New SimpleList
        End If

        ' The list is sorted before it is returned.
        rList.Sort()
        Return rList



    End Function

    ''' <summary>
    ''' Runs the same filters in the same order as Helper_GetPrivateAssetsThatCanUpgrade, including
    ''' clearing the list when any province-path asset is found. The only difference is the False
    ''' passed as the eighth argument when entries are added.
    ''' </summary>
    Public Function Helper_GetPrivateAssetsThatCanUpgrade_WithDetails(ByRef hed As HelperEconomyData, familyId As Integer, creditsAvailable As Integer, Optional popSurplus As Integer = -1) As SimpleList
        Dim rList As New SimpleList
        Dim thex As Integer
        Dim they As Integer
        Dim zoneId As Integer
        Dim loyalty As Integer
        Dim assettypeid As Integer
        Dim ownerFamilyId As Integer
        Dim credits As Integer
        Dim upgradePathId As Integer
        Dim idx As Integer
        Dim tpopsupportp As Integer
        Dim tpopsupportc As Integer

        Dim checkClass As Integer
        Dim checkLevel As Integer
        Dim upgradeAssetTypeId As Integer
        Dim upgradeClass As Integer
        Dim assetFamilyId As Integer
        Dim slist As SimpleStringList
        Dim zonex As Integer
        Dim pixelx As Integer
        Dim pixely As Integer

        Dim constructHere As Boolean

        Dim upgradeLogic As String
        Dim canBuildHere As Boolean
        Dim doesPassCost As Boolean
        Dim upgradeCost As Integer
        Dim prodCheckId As Integer
        Dim supportBase As Integer
        Dim supportProdCost As Integer
        Dim supportDeficit As Integer
        Dim miningType As Integer
        Dim miningReserve As Integer
        Dim minReserveRequired As Integer
        Dim libvarid As Integer

        Dim gotProvinceUpgrade As Boolean = False

        ' Like the sibling method, this sets the logic-evaluation context before any
        ' CheckLogicStringStart call in the loop.
        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "ZONEID", 1, hed.zoneId, False)
        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "REGIMEID", 1, hed.regid, False)
        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "ROUND", 1, game.Data.Round, False)

        For i As Integer = 0 To game.Data.StringListObj(hed.slotAssets).Length


            zoneId = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 0))
            If zoneId = hed.zoneId Then
                assettypeid = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 1))
                thex = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 3))
                they = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 4))
                loyalty = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 5))
                upgradePathId = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 8))
                credits = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 9))
                ownerFamilyId = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 11))

                checkLevel = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assettypeid, 2))
                upgradeClass = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assettypeid, 5))
                checkClass = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assettypeid, 7))
                assetFamilyId = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assettypeid, 14))

                If familyId = assetFamilyId Or familyId < 1 Then

                    zonex = Val(game.Data.StringListObj(hed.slotZones).GetData(0, zoneId, 6))
                    If zonex > 0 Then
                        zonex = game.HandyFunctionsObj.GetLocationByID(zonex)
                        If thex = -1 Then
                            thex = game.Data.LocObj(zonex).X
                            they = game.Data.LocObj(zonex).Y
                        End If
                    End If

                    pixelx = Val(game.Data.StringListObj(hed.slotZones).GetData(0, zoneId, 10))
                    pixely = Val(game.Data.StringListObj(hed.slotZones).GetData(0, zoneId, 11))
                    constructHere = False
                    If pixelx = thex And pixely = they Then
                        constructHere = True
                    End If

                    Dim maxSize As Integer = 1
                    If game.Data.StringListObj(hed.slotAssetTypes).Width >= 32 Then
                        maxSize = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assettypeid, 32))
                        If maxSize < 1 Then
                            maxSize = 1
                        End If
                    End If

                    upgradeAssetTypeId = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData2(14, assetFamilyId, 2, checkLevel + 1, 0))
                    If upgradeAssetTypeId > 0 Then
                        slist = Helper_GetConstructList(hed.regid, thex, they, upgradeAssetTypeId, False, True, constructHere)

                        If slist.Data2(0) = 1 Then
                            ' Rows let through by a familyId below 1 in the earlier filter still
                            ' have to match familyId exactly here.
                            If upgradeClass <= 0 And assetFamilyId = familyId And checkLevel > 0 And checkLevel < hed.city * maxSize Then
                                upgradeAssetTypeId = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData2(14, assetFamilyId, 2, checkLevel + 1, 0))
                                If upgradeAssetTypeId > 0 Then
                                    canBuildHere = True
                                    upgradeLogic = game.Data.StringListObj(hed.slotAssetTypes).GetData(0, upgradeAssetTypeId, 6)
                                    If upgradeLogic.Length > 1 Then
                                        If CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, upgradeLogic, 0, Nothing) < 1 Then
                                            canBuildHere = False
                                        End If
                                    End If

                                    If upgradePathId > 0 Then
                                        gotProvinceUpgrade = True
                                    End If

                                    If canBuildHere Then
                                        upgradeCost = Val(game.Data.StringListObj(hed.slotConstructionCost).GetData3(0, upgradeAssetTypeId, 1, 3, 2, "credits", 3))
                                        If upgradeCost <= creditsAvailable Then
                                            doesPassCost = True
                                            If upgradeClass = 0 And popSurplus >= 0 Then
                                                supportProdCost = 0
                                                supportBase = 0
                                                For idx = 0 To game.Data.StringListObj(hed.slotProdCost).Length
                                                    prodCheckId = Val(game.Data.StringListObj(hed.slotProdCost).Data(idx, 0))
                                                    If prodCheckId = assettypeid Or prodCheckId = upgradeAssetTypeId Then
                                                        tpopsupportc = Val(game.Data.StringListObj(hed.slotProdCost).Data(idx, 2))
                                                        If tpopsupportc = 3 Then
                                                            If LCase(game.Data.StringListObj(hed.slotProdCost).Data(idx, 3)) = "poppoints" Then
                                                                tpopsupportp = Val(game.Data.StringListObj(hed.slotProdCost).Data(idx, 4))
                                                                If prodCheckId = assettypeid Then
                                                                    supportBase += tpopsupportp
                                                                Else
                                                                    supportProdCost += tpopsupportp
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Next

                                                If supportProdCost > 0 And supportBase > 0 Then
                                                    supportDeficit = supportProdCost - supportBase
                                                    If (supportDeficit > 0 And supportDeficit > CInt(0.9 * popSurplus)) Then
                                                        doesPassCost = False
                                                    End If
                                                End If
                                            End If

                                            miningType = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assettypeid, 4))
                                            If miningType = 4 Then
                                                libvarid = game.Data.FindLibVar("miningType", "SE_Data")
                                                miningType = game.Data.MapObj(0).HexObj(thex, they).GetHexLibVarValue(libvarid)
                                                libvarid = game.Data.FindLibVar("miningReserve", "SE_Data")
                                                miningReserve = game.Data.MapObj(0).HexObj(thex, they).GetHexLibVarValue(libvarid)
                                                minReserveRequired = 10
                                                If miningType = 1 Then
                                                    minReserveRequired = 100
                                                End If
                                                If miningType = 2 Then
                                                    minReserveRequired = 50
                                                End If
                                                If miningType = 3 Then
                                                    minReserveRequired = 20
                                                End If
                                                If miningType = 4 Then
                                                    minReserveRequired = 2
                                                End If
                                                If miningType = 5 Then
                                                    minReserveRequired = 250
                                                End If
                                                minReserveRequired = minReserveRequired * (5 + 25 * checkLevel)
                                                If miningType > 0 And miningReserve < minReserveRequired Then
                                                    doesPassCost = False
                                                End If
                                            End If

                                            If doesPassCost Then
                                                ' This is the only place where the method differs
                                                ' from the sibling: the eighth Add argument is False
                                                ' instead of True.
                                                rList.Add(upgradeAssetTypeId, upgradeCost, credits, 0, 0, 0, 0, False, False)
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

        ' An asset with an upgrade path empties the result here too, whether or not its own
        ' upgrade passed.
        If gotProvinceUpgrade Then
            rList = New SimpleList
        End If

        rList.Sort()
        Return rList



    End Function

    ''' <summary>
    ''' Returns the credit cost of building assetTypeId at coordinate thex in hed.zoneId, or -1 when
    ''' placement, existing assets, the city cap, the logic string, population support or the budget
    ''' rule it out. A valid cost of 0 is returned as 0, so callers must test for -1 and not for 0.
    ''' This method does not write ZONEID, REGIMEID or ROUND, so its logic string sees whatever
    ''' values the flag-instruction table already holds.
    ''' </summary>
    Public Function Helper_GetPrivateAssetBuildableAndCreditCost(ByRef hed As HelperEconomyData, assetTypeId As Integer, creditsAvailable As Integer, thex As Coordinate, Optional popSurplus As Integer = -1) As Integer
        ' Column 2 is the type's level. It is compared with the levels of existing same-family
        ' assets and with the city cap.
        Dim assetClass As Integer = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assetTypeId, 2))
        Dim checkx As Integer
        Dim checky As Integer
        Dim checkParentZoneId As Integer
        Dim checkZoneId As Integer
        Dim checkAssetTypeId As Integer
        Dim checkAssetClass As Integer
        Dim slist As SimpleStringList
        Dim prodCheckId As Integer
        Dim prodCheckClass As Integer
        Dim totaCt As Integer


        Dim upgradeLogic As String = game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assetTypeId, 6)
        Dim placementType As Integer = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assetTypeId, 3))
        Dim upgradeClass As Integer = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assetTypeId, 5))
        Dim checkClass As Integer = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assetTypeId, 7))
        Dim assetFamilyId As Integer = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assetTypeId, 14))
        Dim assetCreditCost As Integer
        Dim supportClass As Integer
        Dim supportLevel As Integer
        ' The zone's own coordinate. Building exactly on it sets constructHere for the placement
        ' check.
        Dim pixelx As Integer = Val(game.Data.StringListObj(hed.slotZones).GetData(0, hed.zoneId, 10))
        Dim pixely As Integer = Val(game.Data.StringListObj(hed.slotZones).GetData(0, hed.zoneId, 11))

        Dim constructHere As Boolean = False
        If pixelx = thex.X And pixely = thex.Y Then
            constructHere = True
        End If

        Dim replaceAssetTypeId As Integer = -1
        ' Column 25 holds another asset type id. When it is positive, that type's family becomes
        ' the replace family, and any existing asset of that family can block construction below.
        totaCt = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assetTypeId, 25))
        If totaCt > 0 Then
            replaceAssetTypeId = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, totaCt, 14))
        End If

        ' Everything after this depends on the placement check: when the first value of Data2 is
        ' not 1, the method falls straight through to -1.
        slist = Helper_GetConstructList(hed.regid, thex.X, thex.Y, assetTypeId, False, True, constructHere)

        If slist.Data2(0) = 1 Then

            ' The scan also covers assets whose parent zone (column 14) is this zone, but the
            ' checks below only act on them for positioned types at the same coordinate.
            For i As Integer = 0 To game.Data.StringListObj(hed.slotAssets).Length
                checkZoneId = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 0))

                checkParentZoneId = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 14))
                If checkZoneId = hed.zoneId Or checkParentZoneId = hed.zoneId Then
                    checkAssetTypeId = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 1))
                    checkAssetClass = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, checkAssetTypeId, 14))
                    checkx = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 3))
                    checky = Val(game.Data.StringListObj(hed.slotAssets).Data(i, 4))
                    supportClass = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, checkAssetTypeId, 2))
                    supportLevel = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, checkAssetTypeId, 5))

                    ' Placement type 0 compares against every asset directly in the zone.
                    ' Placement type 1 or more compares only against the asset on the target hex.
                    If (placementType = 0 And checkZoneId = hed.zoneId) Or (placementType >= 1 And thex.X = checkx And thex.Y = checky) Then
                        'Only prevent constructing of other assets in zone is asset to be constructed has a replace asset type.
                        If checkAssetClass = replaceAssetTypeId And replaceAssetTypeId > -1 And supportLevel > 0 Then
                            ' The blocking asset must be of the replace family and have a positive
                            ' upgrade class (column 5).
                            Return -1
                        End If

                        ' An existing same-family asset with a positive level blocks the build
                        ' unless it is exactly one level below. For example, building level 3 is
                        ' blocked by a level-1 or level-3 asset, but allowed beside a level-2 one.
                        If checkAssetClass = assetFamilyId AndAlso supportClass > 0 AndAlso supportClass <> assetClass - 1 Then
                            Return -1
                        End If

                    End If


                End If
            Next

            ' maxSize is read from column 32 when the table is wide enough and is clamped to at
            ' least 1, as in the upgrade finders.
            Dim maxSize As Integer = 1
            If game.Data.StringListObj(hed.slotAssetTypes).Width >= 32 Then
                maxSize = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assetTypeId, 32))
                If maxSize < 1 Then
                    maxSize = 1
                End If
            End If

            ' The cap allows levels up to hed.city * maxSize inclusive. For example, with city 2
            ' and maxSize 1, level 2 passes and level 3 returns -1.
            If assetClass > 0 And assetClass > hed.city * maxSize Then
                'Stop construction of multiple Hab Rings (and also ether mirrors using the same avenue of discovery)
                Return -1
            End If

            Dim canConstruct As Boolean = True
            ' A logic string longer than one character must evaluate to at least 1, or
            ' construction is refused.
            If upgradeLogic.Length > 1 Then
                If CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, upgradeLogic, 0, Nothing) < 1 Then
                    canConstruct = False
                End If
            End If

            ' Only the new type's "poppoints" rows of production class 3 are summed here; there is
            ' no base subtraction.
            If upgradeClass = 0 And popSurplus >= 0 Then
                Dim supportProdCost As Integer = 0
                Dim tpopsupport As Integer
                For i As Integer = 0 To game.Data.StringListObj(hed.slotProdCost).Length
                    prodCheckId = Val(game.Data.StringListObj(hed.slotProdCost).Data(i, 0))
                    If prodCheckId = assetTypeId Then
                        prodCheckClass = Val(game.Data.StringListObj(hed.slotProdCost).Data(i, 2))
                        If prodCheckClass = 3 Then
                            If LCase(game.Data.StringListObj(hed.slotProdCost).Data(i, 3)) = "poppoints" Then
                                tpopsupport = Val(game.Data.StringListObj(hed.slotProdCost).Data(i, 4))
                                supportProdCost += tpopsupport
                            End If
                        End If
                    End If
                Next

                ' The threshold is 80% of popSurplus after CInt rounding. For example, a surplus
                ' of 10 allows up to 8 points, so 9 blocks the build. A sum of 0 never blocks.
                If supportProdCost > 0 And supportProdCost > CInt(popSurplus * 0.8) Then
                    canConstruct = False
                End If

            End If

            If canConstruct Then
                ' The cost is read with the same three-column match as the upgrade finders. It is
                ' returned only when it fits within creditsAvailable.
                assetCreditCost = Val(game.Data.StringListObj(hed.slotConstructionCost).GetData3(0, assetTypeId, 1, 3, 2, "credits", 3))
                If assetCreditCost <= creditsAvailable Then
                    Return assetCreditCost
                End If
            End If
        End If

        ' Reached on a failed placement check, a failed logic or support check, or a cost above
        ' the budget.
        Return -1
    End Function

End Class
