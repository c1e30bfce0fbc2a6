' Event actions that change a zone's assets and the diplomacy between two regimes, all by reading
' and rewriting rows of string lists found through CheckStringlistID on "SE_Data". Assets are rows
' of list 148, keyed by an id in column 9, with their type in column 1 and their hex in columns 3
' and 4. Types in list 144 carry a family in column 14 and a rank in column 2, so raising or
' lowering a level swaps an asset's type for the same family's type one rank up or down. Each
' level method keeps only assets whose hex "Zones" library variable equals the requested zone,
' gathers them into a weighted SimpleList, reverse-sorts it and acts on the first entry.
' Helper_MakePeace writes a "dipClear" value into list 275 and sets relations both ways, and
' Helper_CanAttack later reads both.
Partial Public Class EventRelatedClass

#Region "hardcoded"
    Public Sub ExecHardcoded_giveTech(ByVal regId As Integer, ByVal techId As Integer)
        ' Copies column 1 of the table-190 row whose column 0 equals techId into the class field
        ' localTempText; the grant itself only uses techId.
        Dim slot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 190, 0, 0))
        localTempText = game.Data.StringListObj(slot).GetData(0, techId, 1)
        ' The third argument, 100, is passed unchanged to Helper_AddFreeTech; the discovery
        ' variant below passes no such value.
        Helper_AddFreeTech(regId, techId, 100)
    End Sub

    Public Sub ExecHardcoded_giveDiscoveryTech(ByVal regId As Integer, ByVal techId As Integer)
        ' Same lookup as ExecHardcoded_giveTech, so localTempText holds the tech's column 1 text
        ' after either call.
        Dim slot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 190, 0, 0))
        localTempText = game.Data.StringListObj(slot).GetData(0, techId, 1)
        Helper_AddFreeDiscoveryTech(regId, techId)
    End Sub

    Public Sub ExecHardcoded_addAsset(ByVal zoneId As Integer, ByVal assetTypeId As Integer)
        ' Only the zone and the asset type come from the caller; the two -1 values and False are
        ' fixed here.
        Helper_AddAsset(zoneId, -1, -1, assetTypeId, False)
    End Sub

    ''' <summary>
    ''' Raises one asset of the given family in a zone by one rank, retypes it to the family's
    ''' next-rank type, then deletes one other flagged asset of that new type in the same zone. useX
    ''' and useY of -1 mean any hex; otherwise both passes only count assets on that exact hex.
    ''' </summary>
    Public Sub ExecHardcoded_AssetIncreaseLevel(ByVal zoneId As Integer, ByVal familyId As Integer, Optional ByVal useX As Integer = -1, Optional ByVal useY As Integer = -1)
        Dim i As Integer
        Dim possibleCombos As Integer
        Dim list As Integer
        Dim libVarId As Integer
        Dim buildingTypeXPPriority As SimpleList
        Dim realIndex As Integer
        Dim upgradeToTypeId As Integer
        Dim lastBuildingId As Integer

        Dim assetTblSlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        Dim assetTypeTblSlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))
        Dim sLibvar As String = "SE_Data"
        libVarId = game.Data.FindLibVar("Zones", sLibvar)
        realIndex = 0

        buildingTypeXPPriority = New SimpleList

        ' The bound is Length itself, so index Length is read as well.
        For i = 0 To game.Data.StringListObj(assetTblSlot).Length
            possibleCombos = Val(game.Data.StringListObj(assetTblSlot).Data(i, 0))
            lastBuildingId = Val(game.Data.StringListObj(assetTblSlot).Data(i, 9))
            Dim hexX As Integer = Val(game.Data.StringListObj(assetTblSlot).Data(i, 3))
            Dim hexY As Integer = Val(game.Data.StringListObj(assetTblSlot).Data(i, 4))

            ' Rows with a negative coordinate are skipped before HexObj is indexed with them.
            If hexX > -1 And hexY > -1 AndAlso ((useX = -1) Or (hexX = useX And hexY = useY)) Then
                Dim thisZoneId As Integer = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(libVarId)
                If thisZoneId = zoneId Then
                    ' Column 8 acts as a flag in both passes: here it sets the weight, and the
                    ' second pass only deletes rows where it is above 0.
                    Dim isUpgradeable As Integer = Val(game.Data.StringListObj(assetTblSlot).Data(i, 8))
                    list = Val(game.Data.StringListObj(assetTblSlot).Data(i, 1))
                    Dim typeFamilyId As Integer = Val(game.Data.StringListObj(assetTypeTblSlot).GetData(0, list, 14))
                    Dim rowXPRank As Integer = Val(game.Data.StringListObj(assetTypeTblSlot).GetData(0, list, 2))

                    ' The weight gives rows whose column 8 is not 1 a 500-point lead and subtracts
                    ' the rank, e.g. an unflagged rank-2 row scores 998 and a flagged rank-1 row
                    ' 499.
                    If typeFamilyId = familyId Then
                        If isUpgradeable = 1 Then
                            buildingTypeXPPriority.Add(lastBuildingId, 500 - rowXPRank, rowXPRank, 0, 0, 0, 0, True, False)
                        Else
                            buildingTypeXPPriority.Add(lastBuildingId, 1000 - rowXPRank, rowXPRank, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            End If
        Next

        ' The entry at index 0 after ReverseSort is the one upgraded; a Counter of -1 means no
        ' asset of the family was found, and nothing changes.
        buildingTypeXPPriority.ReverseSort()
        If buildingTypeXPPriority.Counter > -1 Then
            lastBuildingId = buildingTypeXPPriority.Id(0)
            Dim lastXP As Integer = buildingTypeXPPriority.Data1(0)
            ' Finds the type whose column 14 equals the family and whose column 2 is one above the
            ' chosen asset's rank, returning its column 0; a rank-2 asset asks for rank 3. A
            ' result of 0 or less leaves everything as it was.
            upgradeToTypeId = Val(game.Data.StringListObj(assetTypeTblSlot).GetData2(14, familyId, 2, lastXP + 1, 0))
            If upgradeToTypeId > 0 Then
                ' Retypes the row found by its id in column 9, then zeroes column 8, so the
                ' upgraded asset no longer counts as flagged, and zeroes column 5.
                game.Data.StringListObj(assetTblSlot).SetData(9, lastBuildingId, 1, upgradeToTypeId, False)
                game.Data.StringListObj(assetTblSlot).SetData(9, lastBuildingId, 8, 0, False)
                game.Data.StringListObj(assetTblSlot).SetData(9, lastBuildingId, 5, 0, False)
                ' The chosen id is kept apart because the second loop reuses lastBuildingId.
                Dim foundLastBuilding As Integer = lastBuildingId
                For i = 0 To game.Data.StringListObj(assetTblSlot).Length
                    possibleCombos = Val(game.Data.StringListObj(assetTblSlot).Data(i, 0))
                    list = Val(game.Data.StringListObj(assetTblSlot).Data(i, 1))
                    lastBuildingId = Val(game.Data.StringListObj(assetTblSlot).Data(i, 9))
                    Dim isUpgradeable As Integer = Val(game.Data.StringListObj(assetTblSlot).Data(i, 8))
                    Dim hexX As Integer = Val(game.Data.StringListObj(assetTblSlot).Data(i, 3))
                    Dim hexY As Integer = Val(game.Data.StringListObj(assetTblSlot).Data(i, 4))
                    ' The first other asset in the same zone and hex filter that already has the
                    ' new type and a column 8 above 0 is deleted, so an upgrade consumes one such
                    ' asset; if none exists the upgrade still stands.
                    If list = upgradeToTypeId AndAlso hexX > -1 And hexY > -1 And foundLastBuilding <> lastBuildingId And list = upgradeToTypeId And isUpgradeable > 0 AndAlso ((useX = -1) Or (hexX = useX And hexY = useY)) Then
                        Dim thisZoneId As Integer = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(libVarId)
                        If thisZoneId = zoneId Then
                            game.Data.StringListObj(assetTblSlot).RemoveRow(i)
                            i = 999999
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes up to levelsToDecrease ranks from zone assets whose type has a value above 0 in column
    ''' ColSlotPositive and whose column 8 is below 1. It returns the ranks taken, counting a
    ''' deleted asset's whole remaining rank. It edits list 148 as it counts.
    ''' </summary>
    Public Function CheckHardcoded_AssetDecreaseLevel(ByVal zoneId As Integer, ByVal ColSlotPositive As Integer, ByVal levelsToDecrease As Integer) As Integer
        Dim i As Integer
        Dim possibleCombos As Integer
        Dim rowIndex As Integer
        Dim libVarId As Integer
        Dim removedBuildings As Integer
        Dim buildingTypeXPPriority As SimpleList
        Dim list As Integer
        Dim xpRank As Integer
        Dim typeDevName As Integer
        Dim familyId As Integer
        Dim typeXP As Integer
        Dim downgradeToTypeId As Integer
        Dim lastBuildingId As Integer

        Dim assetTblSlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        Dim assetTypeTblSlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))
        Dim sLibvar As String = "SE_Data"
        libVarId = game.Data.FindLibVar("Zones", sLibvar)
        possibleCombos = 0


        buildingTypeXPPriority = New SimpleList

        For i = 0 To game.Data.StringListObj(assetTblSlot).Length
            possibleCombos = Val(game.Data.StringListObj(assetTblSlot).Data(i, 0))
            lastBuildingId = Val(game.Data.StringListObj(assetTblSlot).Data(i, 9))
            Dim hexX As Integer = Val(game.Data.StringListObj(assetTblSlot).Data(i, 3))
            Dim hexY As Integer = Val(game.Data.StringListObj(assetTblSlot).Data(i, 4))
            Dim isUpgradeable As Integer = Val(game.Data.StringListObj(assetTblSlot).Data(i, 8))

            If hexX > -1 And hexY > -1 Then
                Dim thisZoneId As Integer = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(libVarId)
                If thisZoneId = zoneId Then
                    list = Val(game.Data.StringListObj(assetTblSlot).Data(i, 1))
                    familyId = Val(game.Data.StringListObj(assetTypeTblSlot).GetData(0, list, 14))
                    ' ColSlotPositive chooses which type column must be above 0 for eligibility;
                    ' the rank still comes from column 2.
                    xpRank = Val(game.Data.StringListObj(assetTypeTblSlot).GetData(0, list, ColSlotPositive))
                    typeXP = Val(game.Data.StringListObj(assetTypeTblSlot).GetData(0, list, 2))
                    If xpRank > 0 Then
                        If isUpgradeable < 1 Then
                            ' A lower rank gives a larger weight: rank 1 gives 900, rank 3 gives
                            ' 700. Data1 keeps the current rank, and Data2 keeps the family from
                            ' the type's column 14.
                            buildingTypeXPPriority.Add(lastBuildingId, 1000 - (typeXP * 100), typeXP, familyId, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            End If
        Next

        ' Each pass acts on index 0 only, and the weight is never updated, so one asset is stepped
        ' down until deleted before the next is touched. With ranks 1 and 3 and 3 levels to take,
        ' the rank-1 asset (900) is deleted, then the rank-3 one (700) drops to 2 and then to 1.
        While buildingTypeXPPriority.Counter > -1 And levelsToDecrease > 0
            buildingTypeXPPriority.ReverseSort()
            If buildingTypeXPPriority.Counter > -1 Then
                lastBuildingId = buildingTypeXPPriority.Id(0)
                Dim lastLevel As Integer = buildingTypeXPPriority.Data1(0)
                Dim lastFamily As Integer = buildingTypeXPPriority.Data2(0)
                If lastLevel > 1 Then
                    ' Same-family type one rank lower, e.g. rank 3 asks for rank 2.
                    downgradeToTypeId = Val(game.Data.StringListObj(assetTypeTblSlot).GetData2(14, lastFamily, 2, lastLevel - 1, 0))
                    If downgradeToTypeId > 0 Then
                        game.Data.StringListObj(assetTblSlot).SetData(9, lastBuildingId, 1, downgradeToTypeId, False)
                        game.Data.StringListObj(assetTblSlot).SetData(9, lastBuildingId, 5, 0, False)
                        levelsToDecrease -= 1
                        removedBuildings += 1
                        buildingTypeXPPriority.Data1(0) -= 1
                    Else
                        ' With no lower type, the asset is deleted and its whole rank is charged,
                        ' so levelsToDecrease can fall below 0 and the result can exceed the
                        ' request: asking 2 from a lone rank-3 asset with no rank-2 type returns
                        ' 3.
                        levelsToDecrease = levelsToDecrease - lastLevel
                        removedBuildings = removedBuildings + lastLevel
                        buildingTypeXPPriority.Data1(0) = 0
                        rowIndex = game.Data.StringListObj(assetTblSlot).FindRow(9, lastBuildingId)
                        game.Data.StringListObj(assetTblSlot).RemoveRow(rowIndex)
                    End If
                Else
                    ' An asset at rank 1 or lower is deleted and counts as one level.
                    rowIndex = game.Data.StringListObj(assetTblSlot).FindRow(9, lastBuildingId)
                    game.Data.StringListObj(assetTblSlot).RemoveRow(rowIndex)
                    levelsToDecrease -= 1
                    removedBuildings += 1
                    buildingTypeXPPriority.Data1(0) = 0
                End If
                ' An entry leaves the list once its tracked rank reaches 0, so the next pass moves
                ' on to another asset.
                If buildingTypeXPPriority.Data1(0) < 1 Then
                    buildingTypeXPPriority.RemoveNr(0)
                End If
            End If
        End While
        ' The result is 0 when no asset qualified or when levelsToDecrease was 0 or less.
        Return removedBuildings
    End Function

    ''' <summary>
    ''' Same step-down loop with no return value and wider selection: no column 8 or ColSlotPositive
    ''' test, an optional single asset id, an optional hex, and a familyId of 0 or less meaning any
    ''' family.
    ''' </summary>
    Public Sub ExecHardcoded_AssetDecreaseLevel(ByVal zoneId As Integer, ByVal familyId As Integer, ByVal levelsToDecrease As Integer, Optional ByVal specificAssetId As Integer = -1, Optional ByVal useX As Integer = -1, Optional ByVal useY As Integer = -1)
        Dim i As Integer
        Dim possibleCombos As Integer
        Dim rowIndex As Integer
        Dim libVarId As Integer
        Dim buildingTypeXPPriority As SimpleList
        Dim list As Integer
        Dim xpRank As Integer
        Dim typeDevName As Integer
        Dim typeXP As Integer
        Dim downgradeToTypeId As Integer
        Dim lastBuildingId As Integer

        Dim assetTblSlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        Dim assetTypeTblSlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))
        Dim sLibvar As String = "SE_Data"
        libVarId = game.Data.FindLibVar("Zones", sLibvar)
        possibleCombos = 0

        buildingTypeXPPriority = New SimpleList

        For i = 0 To game.Data.StringListObj(assetTblSlot).Length
            lastBuildingId = Val(game.Data.StringListObj(assetTblSlot).Data(i, 9))
            ' A specificAssetId of -1 accepts every row; any other value keeps only the row with
            ' that id.
            If specificAssetId = -1 Or specificAssetId = lastBuildingId Then
                possibleCombos = Val(game.Data.StringListObj(assetTblSlot).Data(i, 0))
                Dim hexX As Integer = Val(game.Data.StringListObj(assetTblSlot).Data(i, 3))
                Dim hexY As Integer = Val(game.Data.StringListObj(assetTblSlot).Data(i, 4))

                If hexX > -1 And hexY > -1 Then
                    Dim thisZoneId As Integer = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(libVarId)
                    If (useX = -1 Or (useX = hexX And useY = hexY)) AndAlso thisZoneId = zoneId Then
                        list = Val(game.Data.StringListObj(assetTblSlot).Data(i, 1))
                        Dim typeFamilyId As Integer = Val(game.Data.StringListObj(assetTypeTblSlot).GetData(0, list, 14))
                        Dim rowXPRank As Integer = Val(game.Data.StringListObj(assetTypeTblSlot).GetData(0, list, 2))
                        ' A positive specificAssetId replaces the family filter with the asset's
                        ' own family, so the familyId passed in is ignored; an id of 0 still
                        ' limits rows to id 0 but keeps the family test.
                        If specificAssetId > 0 Then familyId = typeFamilyId

                        If typeFamilyId = familyId Or familyId <= 0 Then
                            ' Weight is 1000 minus rank times 100, so rank 2 scores 800 and comes
                            ' ahead of rank 4 at 600; Data1 holds the rank and Data2 the row's
                            ' family.
                            buildingTypeXPPriority.Add(lastBuildingId, 1000 - (rowXPRank * 100), rowXPRank, typeFamilyId, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            End If
        Next

        While buildingTypeXPPriority.Counter > -1 And levelsToDecrease > 0
            buildingTypeXPPriority.ReverseSort()
            If buildingTypeXPPriority.Counter > -1 Then
                lastBuildingId = buildingTypeXPPriority.Id(0)
                Dim lastLevel As Integer = buildingTypeXPPriority.Data1(0)
                If lastLevel > 1 Then
                    ' Uses each row's own family, kept in Data2, to find the type one rank lower.
                    downgradeToTypeId = Val(game.Data.StringListObj(assetTypeTblSlot).GetData2(14, buildingTypeXPPriority.Data2(0), 2, lastLevel - 1, 0))
                    If downgradeToTypeId > 0 Then
                        game.Data.StringListObj(assetTblSlot).SetData(9, lastBuildingId, 1, downgradeToTypeId, False)
                        game.Data.StringListObj(assetTblSlot).SetData(9, lastBuildingId, 5, 0, False)
                        levelsToDecrease -= 1
                        buildingTypeXPPriority.Data1(0) -= 1
                    Else
                        ' A missing lower type deletes the asset and charges its whole rank, which
                        ' can end the loop with the count below 0.
                        levelsToDecrease = levelsToDecrease - lastLevel
                        buildingTypeXPPriority.Data1(0) = 0
                        rowIndex = game.Data.StringListObj(assetTblSlot).FindRow(9, lastBuildingId)
                        game.Data.StringListObj(assetTblSlot).RemoveRow(rowIndex)
                    End If
                Else
                    rowIndex = game.Data.StringListObj(assetTblSlot).FindRow(9, lastBuildingId)
                    game.Data.StringListObj(assetTblSlot).RemoveRow(rowIndex)
                    levelsToDecrease -= 1
                    buildingTypeXPPriority.Data1(0) = 0
                End If
                If buildingTypeXPPriority.Data1(0) < 1 Then
                    buildingTypeXPPriority.RemoveNr(0)
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Only infoType 1 acts: it writes newValue into the MiningEase library variable of the hex in
    ''' the asset's columns 3 and 4; any other infoType changes nothing.
    ''' </summary>
    Public Sub ExecHardcoded_SetAssetInfo(ByVal assetId As Integer, ByVal infoType As Integer, ByVal newValue As Integer)
        Dim hexX As Integer
        Dim hexY As Integer
        Dim libVarId As Integer
        Dim assetTblSlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        Dim sLibvar As String = "SE_Data"

        If infoType = 1 Then
            libVarId = game.Data.FindLibVar("MiningEase", sLibvar)
            ' The asset row is found by its id in column 9.
            hexX = Val(game.Data.StringListObj(assetTblSlot).GetData(9, assetId, 3))
            hexY = Val(game.Data.StringListObj(assetTblSlot).GetData(9, assetId, 4))
            game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(libVarId, newValue)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when regslot may act against targetslot. A negative target allows only recon.
    ''' Relations 1 and 2 block. Relation 0 blocks only while the pair's dipClear value is below 1,
    ''' and even then recon is allowed, as is a target whose tribe-table column 1 is 1 or above 2.
    ''' Any other relation value allows the action.
    ''' </summary>
    Public Function Helper_CanAttack(ByVal regslot As Integer, ByVal targetslot As Integer, ByVal isRecon As Boolean, Optional ByVal hexX As Integer = -1, Optional ByVal hexY As Integer = -1) As Boolean
        Dim sLibvar As String = "SE_Data"
        Dim tribeId As Integer
        Dim regimeId As Integer
        Dim zoneId As Integer
        Dim ownerTribeId As Integer
        Dim stringtableTribes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLibvar, 143, 0, 0))
        Dim stringtableLibvars As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sLibvar, 210, 0, 0))
        Dim stringtableRegimeIdeas As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLibvar, 275, 0, 0))
        Dim libvarMilitaryTech As Integer
        Dim gameStateWar As Integer
        Dim warResult As Integer
        Dim canAttack As Integer

        Dim treatAsRebel As Integer

        If targetslot < 0 And isRecon = True Then
            Return True
        End If
        If targetslot < 0 Then
            Return False
        End If
        ' The regime's id, not its slot, keys tribe table 143; column 1 of that row becomes
        ' regimeId, which lifts the relation-0 block when it is 1 or above 2.
        tribeId = game.Data.RegimeObj(targetslot).id
        regimeId = Val(game.Data.StringListObj(stringtableTribes).GetData(0, tribeId, 1))
        ' Reads column 3 of the list-275 row whose columns 0, 1 and 2 hold this regime's id, the
        ' target's id and "dipClear"; Helper_MakePeace writes 1 there.
        gameStateWar = Val(game.Data.StringListObj(stringtableRegimeIdeas).GetData3(0, game.Data.RegimeObj(regslot).id, 1, game.Data.RegimeObj(targetslot).id, 2, "dipClear", 3))

        Dim actionResult As Integer = 0
        If targetslot = -1 Then
            Return False
        End If

        ' The order matters: the recon and regimeId checks run after the relation-0 block and set
        ' actionResult back to 0.
        If game.Data.RegimeObj(regslot).RegimeRel(targetslot) = 2 Then actionResult = 1
        If game.Data.RegimeObj(regslot).RegimeRel(targetslot) = 1 Then actionResult = 1
        If game.Data.RegimeObj(regslot).RegimeRel(targetslot) = 0 AndAlso gameStateWar < 1 Then
            actionResult = 1
            If isRecon = True Then actionResult = 0
            If regimeId = 1 Or regimeId > 2 Then actionResult = 0
        End If

        If actionResult = 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Puts two regimes at peace by writing 1 into the "dipClear" cell of list 275 for both
    ''' orderings of the pair and setting RegimeRel to 1 both ways. With relation 1,
    ''' Helper_CanAttack returns False; the dipClear value allows attacks if the relation later
    ''' returns to 0.
    ''' </summary>
    Public Sub Helper_MakePeace(ByVal regSlot As Integer, ByVal targetRegSlot As Integer, Optional ByVal intentional As Boolean = True)
        Dim sLibvar As String = "SE_Data"
        Dim tribeId As Integer
        Dim regimeId As Integer
        Dim zoneId As Integer
        Dim ownerTribeId As Integer
        Dim stringtableTribes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLibvar, 143, 0, 0))
        Dim stringtableLibvars As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sLibvar, 210, 0, 0))
        Dim stringtableRegimeIdeas As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLibvar, 275, 0, 0))
        Dim libvarMilitaryTech As Integer
        Dim gameStateWar As Integer
        Dim warResult As Integer
        Dim canAttack As Integer
        Dim warResultDescription As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLibvar, 196, 0, 0))
        Dim eventConsequences As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLibvar, 123, 0, 0))
        Dim notificationsPermanent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLibvar, 198, 0, 0))
        Dim defaultTexts As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLibvar, 160, 0, 0))
        Dim effectedHexesList As SimpleList
        Dim effectedHexX As Integer()
        Dim effectedHexY As Integer()
        Dim regId As Integer
        Dim regimeId2 As Integer
        Dim tribeId2 As Integer
        Dim currentReg As Integer
        Dim currentTribe As Integer


        tribeId = game.Data.RegimeObj(regSlot).id
        regimeId = Val(game.Data.StringListObj(stringtableTribes).GetData(0, tribeId, 1))

        tribeId2 = game.Data.RegimeObj(targetRegSlot).id
        regimeId2 = Val(game.Data.StringListObj(stringtableTribes).GetData(0, tribeId2, 1))
        ' Both orderings are written because Helper_CanAttack looks the pair up with the acting
        ' regime's id first.
        game.Data.StringListObj(stringtableRegimeIdeas).SetData3(0, tribeId, 1, tribeId2, 2, "dipClear", 3, 1, True)
        game.Data.StringListObj(stringtableRegimeIdeas).SetData3(0, tribeId2, 1, tribeId, 2, "dipClear", 3, 1, True)

        ' Each regime keeps its relation against the other's slot, so both sides are set to keep
        ' them matching.
        game.Data.RegimeObj(regSlot).RegimeRel(targetRegSlot) = 1
        game.Data.RegimeObj(targetRegSlot).RegimeRel(regSlot) = 1
    End Sub

#End Region

End Class
