' Works out how much prestige a character's job is worth, and creates asset records together with
' their map locations and connecting roads. Helper_Get_Job_Prestige gives a flat score per job
' type, or passes the whole call to Helper_Get_Job_Prestige_Republica when Helper_PolticsEnabled
' returns True. That variant shifts the score by how an assigned location or unit ranks among its
' regime's, weighted by population or troop numbers. Helper_StartAssetConstruction and
' Helper_AddAsset take new asset ids from the same counter cell, append rows to the same asset
' list and can call Helper_MakeRoad. Helper_IsAssetUnderConstructionOrUpgrade then reads those
' rows back by id.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Looks up the character's regime in column 5 of the character list and appends one log row
    ''' under that regime. The fixed values "2" and "0" sit around the text and the character id,
    ''' and the empty strings fill the row's remaining columns.
    ''' </summary>
    Public Sub Helper_LeaderRelationLog(charId As Integer, texty As String)
        Dim RegimeId As Integer
        Dim stringListCharRelationLogId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 372, 0, 0))
        Dim stringListCharId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        ' Val turns an empty cell into 0, so an unknown character is logged under regime 0.
        RegimeId = Val(game.Data.StringListObj(stringListCharId).GetData(0, charId, 5))
        game.Data.StringListObj(stringListCharRelationLogId).AddRowWithData(RegimeId.ToString, "2", texty, "0", charId.ToString, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
    End Sub

    ''' <summary>
    ''' Gives a flat score per job type plus a per-level bonus. jobSpecId only matters when the call
    ''' is passed on to the Republica variant.
    ''' </summary>
    Function Helper_Get_Job_Prestige(jobTypeNr As Integer, charId As Integer, Optional jobSpecId As Integer = -1) As Integer
        Dim jobType As Integer = jobTypeNr
        ' When politics is enabled the Republica variant supplies the whole result, including its
        ' own level bonus, and nothing below runs.
        If Helper_PolticsEnabled() = True Then
            Return Helper_Get_Job_Prestige_Republica(jobType, charId, jobSpecId)
        End If
        ' Base scores: type 2 gives 20, types 3, 9 and 10 give 40, types 6 and 8 give 70, types 4
        ' and 5 give 100, and any other type gives 0.
        Dim prestige As Integer = 0
        If jobType = 2 Then
            prestige = 20
        End If
        If jobType = 8 Then
            prestige = 70
        End If
        If jobType = 3 Then
            prestige = 40
        End If
        If jobType = 4 Then
            prestige = 100
        End If
        If jobType = 5 Then
            prestige = 100
        End If
        If jobType = 6 Then
            prestige = 70
        End If
        If jobType = 9 Then
            prestige = 40
        End If
        If jobType = 10 Then
            prestige = 40
        End If
        ' Adds 10 per level read from column 83 of the character list. This applies only for a
        ' positive character id and a Designer value of at least 220. For example, job type 3 with
        ' level 2 gives 40 + 20 = 60. Character id 0 never gets the bonus.
        If charId > 0 And CInt(Val(game.Data.Designer)) >= 220 Then
            Dim stringListCharId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            Dim PerId As Integer = Val(game.Data.StringListObj(stringListCharId).GetData(0, charId, 83))
            If PerId > 0 Then
                prestige += 10 * PerId
            End If
        End If
        Return prestige
    End Function

    ''' <summary>
    ''' Starts from the same base table as Helper_Get_Job_Prestige. For job types 10, 5, 3 and 4
    ''' with a known spec id, it then ranks that spec among its regime's entries and moves the score
    ''' by the rank as a percentage of the list length. The same level bonus is applied last.
    ''' </summary>
    Function Helper_Get_Job_Prestige_Republica(jobTypeNr As Integer, charId As Integer, Optional jobSpecId As Integer = -1) As Integer
        Dim jobType As Integer = jobTypeNr
        Dim stringListCharId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim RegimeId As Integer = Val(game.Data.StringListObj(stringListCharId).GetData(0, charId, 5))
        ' A regime id below 3 is replaced with the id of the regime whose turn it is, provided a
        ' turn is active.
        If RegimeId < 3 And game.Data.Turn > -1 Then
            RegimeId = game.Data.RegimeObj(game.Data.Turn).id
        End If
        Dim regimeNr As Integer = 0
        ' regimeNr is an index into RegimeObj, not an id. Only the unit branch uses it, to compare
        ' against UnitObj.Regime. It stays 0 when RegimeId is not positive.
        If RegimeId > 0 Then
            regimeNr = game.HandyFunctionsObj.GetRegimeByID(RegimeId)
        End If
        ' With no spec passed in, the character's current job in column 7 is used. This happens
        ' only when its job category in column 6 equals the requested type; otherwise jobSpecId
        ' stays -1 and none of the ranking branches below apply.
        If jobSpecId = -1 And charId > -1 Then
            Dim JobCatId As Integer = Val(game.Data.StringListObj(stringListCharId).GetData(0, charId, 6))
            Dim jobID As Integer = Val(game.Data.StringListObj(stringListCharId).GetData(0, charId, 7))
            If JobCatId = jobTypeNr Then
                jobSpecId = jobID
            End If
        End If
        Dim prestige As Integer = 0
        If jobType = 2 Then
            prestige = 20
        End If
        If jobType = 8 Then
            prestige = 70
        End If
        If jobType = 3 Then
            prestige = 40
        End If
        If jobType = 4 Then
            prestige = 100
        End If
        If jobType = 5 Then
            prestige = 100
        End If
        If jobType = 6 Then
            prestige = 70
        End If
        If jobType = 9 Then
            prestige = 40
        End If
        If jobType = 10 Then
            prestige = 40
        End If
        ' With neither a character nor a spec there is nothing to rank, so the base score is
        ' returned without the level bonus.
        If charId = -1 And jobSpecId = -1 Then
            Return prestige
        End If

        ' Job type 10 ranks locations. Each row of list 123 whose column 8 equals the regime id
        ' adds its location (column 0), weighted by that location's "pop" plus "worker" values
        ' from list 160.
        If jobType = 10 And jobSpecId > 0 Then
            Dim stringListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
            Dim stringListIDEMP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
            Dim list As SimpleList = New SimpleList
            Dim i As Integer
            For i = 0 To game.Data.StringListObj(stringListID).Length
                Dim regimeIdEMP As Integer = Val(game.Data.StringListObj(stringListID).Data(i, 8))
                If regimeIdEMP = RegimeId Then
                    Dim locIdEMP As Integer = Val(game.Data.StringListObj(stringListID).Data(i, 0))
                    Dim pop As Integer = Val(game.Data.StringListObj(stringListIDEMP).GetData2(0, locIdEMP, 1, "pop", 2))
                    pop += CInt(Val(game.Data.StringListObj(stringListIDEMP).GetData2(0, locIdEMP, 1, "worker", 2)))
                    list.AddWeight(locIdEMP, pop, 0, 0, 0, 0, 0, True, False, False)
                End If
            Next
            If list.Counter > 0 Then
                list.PercentifyReal1000s()
                list.DivideWeight(10)
                list.SortHighSpeed()
                ' A position of -1 means the spec is not among the regime's locations, and the
                ' base score is kept.
                Dim specidpos As Integer = list.FindNr(jobSpecId, -1, -1, -1, -1, -1)
                If specidpos > -1 Then
                    ' The position becomes a percentage of the list length, and prestige becomes
                    ' base - 20 + 40% of it. With 3 entries and the spec at position 1: 100 * 1 /
                    ' 3 = 33.3 rounds to 33, 33 * 0.4 = 13.2 rounds to 13, so 40 - 20 + 13 = 33.
                    ' The result stays between 20 and just under 60.
                    Dim proc As Integer = (100 * specidpos) / list.Counter
                    prestige -= 20
                    prestige += CInt(proc * 0.4)
                End If
            End If
        End If
        ' Job type 5 ranks the rows of list 184 whose column 2 equals the regime id. Each is keyed
        ' by column 0 and weighted by column 3.
        If jobType = 5 And jobSpecId > 0 Then
            Dim stringListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 184, 0, 0))
            Dim list As SimpleList = New SimpleList
            Dim i As Integer
            For i = 0 To game.Data.StringListObj(stringListID).Length
                Dim regimeIdEMP As Integer = Val(game.Data.StringListObj(stringListID).Data(i, 2))
                If regimeIdEMP = RegimeId Then
                    Dim locIdEMP As Integer = Val(game.Data.StringListObj(stringListID).Data(i, 0))
                    Dim pop As Integer = Val(game.Data.StringListObj(stringListID).Data(i, 3))
                    list.AddWeight(locIdEMP, pop, 0, 0, 0, 0, 0, True, False, False)
                End If
            Next
            If list.Counter > 0 Then
                list.PercentifyReal1000s()
                list.DivideWeight(10)
                list.SortHighSpeed()
                Dim specidpos As Integer = list.FindNr(jobSpecId, -1, -1, -1, -1, -1)

                ' Tied weights would otherwise give equal entries different ranks. The bounds are
                ' widened by up to 11 steps in each direction across neighbours of equal weight,
                ' and the midpoint is used. For example, with minpos 3 and maxpos 4, (3 + 4) / 2 =
                ' 3.5 rounds to even, giving 4. A not-found position of -1 stays -1, because
                ' neither loop moves it.
                Dim minpos As Integer = specidpos
                Dim maxpos As Integer = specidpos
                For i = 0 To 10
                    If minpos > 0 Then
                        If list.Weight(minpos - 1) = list.Weight(minpos) Then
                            minpos -= 1
                        End If
                    End If
                Next
                For i = 0 To 10
                    If maxpos > -1 And maxpos < list.Counter Then
                        If list.Weight(maxpos + 1) = list.Weight(maxpos) Then
                            maxpos += 1
                        End If
                    End If
                Next
                If minpos <> specidpos Or maxpos <> specidpos Then
                    specidpos = (minpos + maxpos) / 2
                End If

                If specidpos > -1 Then
                    ' prestige becomes 100 - 50 + percentage, so it ranges from 50 to just under
                    ' 150. With 4 entries and the spec at position 2, the percentage is 50 and the
                    ' result is 100.
                    Dim proc As Integer = (100 * specidpos) / list.Counter
                    prestige -= 50
                    prestige += proc
                End If
            End If
        End If
        ' Job types 3 and 4 rank headquarters by troop strength. Each non-predefined unit of
        ' regimeNr that has Historical above -1 adds the strength of its subformations to its HQ.
        ' A unit that is itself an HQ adds to its own index, and units with no HQ are skipped.
        If (jobType = 3 Or jobType = 4) And jobSpecId > 0 Then
            Dim stringListIDEMP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 184, 0, 0))
            Dim list As SimpleList = New SimpleList
            Dim i As Integer
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = regimeNr Then
                    If game.Data.UnitObj(i).Historical > -1 Then
                        Dim j As Integer
                        For j = 0 To game.Data.UnitObj(i).SFCount
                            Dim SFId As Integer = game.Data.UnitObj(i).SFList(j)
                            ' Strength is Qty * SFTypeVar(34) plus Qty * Xp / 50. For example, Qty
                            ' 10, type value 3 and Xp 25 give 30 + 5 = 35.
                            Dim Number As Integer = game.Data.SFObj(SFId).Qty * game.Data.SFTypeObj(game.Data.SFObj(SFId).Type).SFTypeVar(34) + CInt(game.Data.SFObj(SFId).Qty * game.Data.SFObj(SFId).Xp / 50)
                            Dim HqId As Integer = -1
                            If game.Data.UnitObj(i).IsHQ = False And game.Data.UnitObj(i).HQ > -1 Then
                                HqId = game.Data.UnitObj(i).HQ
                            ElseIf game.Data.UnitObj(i).IsHQ = True Then
                                HqId = i
                            End If
                            If HqId > -1 Then
                                list.AddWeight(HqId, Number, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        Next
                    End If
                End If
            Next
            If list.Counter > 0 Then
                list.PercentifyReal1000s()
                list.DivideWeight(10)
                list.SortHighSpeed()
                ' jobSpecId is a historical unit id. It is turned into a historical index and then
                ' into a current unit index, so it can match the HQ unit indexes used as list
                ' keys.
                Dim MycurrentAsset As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(jobSpecId)
                MycurrentAsset = game.HandyFunctionsObj.GetUnitByHistorical(MycurrentAsset)
                If MycurrentAsset > -1 Then
                    Dim specidpos As Integer = list.FindNr(MycurrentAsset, -1, -1, -1, -1, -1)
                    If specidpos > -1 Then
                        ' Ties are not averaged here. Job 4 uses the same 100 - 50 + percentage
                        ' scale as job 5, and job 3 uses the same 40 - 20 + 40% scale as job 10.
                        Dim proc As Integer = (100 * specidpos) / list.Counter
                        If jobType = 4 Then
                            prestige -= 50
                            prestige += proc
                        End If
                        If jobType = 3 Then
                            prestige -= 20
                            prestige += CInt(proc * 0.4)
                        End If
                    End If
                End If
            End If
        End If
        ' The same 10-per-level bonus as the simple path, added after any ranking shift.
        If charId > 0 And CInt(Val(game.Data.Designer)) >= 220 Then
            Dim stringListCharId2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            Dim PolLevel As Integer = Val(game.Data.StringListObj(stringListCharId2).GetData(0, charId, 83))
            If PolLevel > 0 Then
                prestige += 10 * PolLevel
            End If
        End If
        Return prestige
    End Function

    ''' <summary>
    ''' Gives the new asset an id, then either places it on the requested hex or attaches it to the
    ''' zone's city hex. In both cases it appends a row to list 148 whose column 8 is 1, which is
    ''' what Helper_IsAssetUnderConstructionOrUpgrade tests. A separate placement may also create a
    ''' location, build a road and charge the road cost.
    ''' </summary>
    Sub Helper_StartAssetConstruction(zoneid As Integer, x As Integer, y As Integer, assetTypeId As Integer)
        Dim KingdomId As Integer
        Dim TradeScript = "SE_Data"
        Dim Hexid As Integer
        Dim DefaultName As String
        Dim LocName As String = ""
        Dim ConstructionTime As Integer
        Dim FactionId As Integer
        Dim Upkepp As Integer
        Dim LocId As Integer
        Dim stringListID_p_assets_under_construction As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeScript, 148, 0, 0))
        Dim stringListID_zoneAtlas As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeScript, 123, 0, 0))
        Dim stringListID_definition_assets As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeScript, 144, 0, 0))
        Dim stringListID_current_asset_id As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(TradeScript, 156, 0, 0))
        Dim stringListID_GrowthObj As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(TradeScript, 310, 0, 0))
        Dim stringListID_CityGrowth As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(TradeScript, 306, 0, 0))
        Dim stringListID_regimeHexName As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(TradeScript, 382, 0, 0))
        ' The zone's column 9 gives the tribe, whose column 5 in list 306 supplies the naming data
        ' passed to Helper_GetLinguisticsName.
        Dim TribeId As Integer = Val(game.Data.StringListObj(stringListID_zoneAtlas).GetData(0, zoneid, 9))
        FactionId = Val(game.Data.StringListObj(stringListID_CityGrowth).GetData(0, TribeId, 1))
        LocId = Val(game.Data.StringListObj(stringListID_CityGrowth).GetData(0, TribeId, 5))
        ' The id is one more than the larger of two values: the counter in row 10, column 2 of
        ' list 156, and the highest id in column 9 of the asset list, with negatives treated as 0.
        ' The result is written back to the counter. For example, counter 40 and highest 47 give
        ' 48. Helper_AddAsset shares this counter.
        KingdomId = Val(game.Data.StringListObj(stringListID_current_asset_id).GetData(0, 10, 2))
        Dim highest As Integer = game.Data.StringListObj(stringListID_p_assets_under_construction).GetHighestValue(9, False)
        If highest < 0 Then
            highest = 0
        End If
        If highest > KingdomId Then
            KingdomId = highest
        End If
        KingdomId += 1
        game.Data.StringListObj(stringListID_current_asset_id).SetData(0, 10, 2, KingdomId, False)
        ConstructionTime = Val(game.Data.StringListObj(stringListID_definition_assets).GetData(0, assetTypeId, 3))
        Dim LinguisticId As Integer = Val(game.Data.StringListObj(stringListID_definition_assets).GetData(0, assetTypeId, 13))
        highest = Val(game.Data.StringListObj(stringListID_definition_assets).GetData(0, assetTypeId, 10))
        Dim OverpassId As Integer = Val(game.Data.StringListObj(stringListID_definition_assets).GetData(0, assetTypeId, 19))
        ' The zone's column 6 holds a location id whose coordinates become the city hex. That hex
        ' is the road's starting point and the fallback placement. CityLocX stays -1 when there is
        ' no such location.
        Dim CurrentLocId As Integer = Val(game.Data.StringListObj(stringListID_zoneAtlas).GetData(0, zoneid, 6))
        Dim CurrentLoc As Integer = -1
        Dim CityLocX As Integer = -1
        Dim CityLocY As Integer = 0
        If CurrentLocId > 0 Then
            CurrentLoc = game.HandyFunctionsObj.GetLocationByID(CurrentLocId)
            If CurrentLoc > -1 Then
                CityLocX = game.Data.LocObj(CurrentLoc).X
                CityLocY = game.Data.LocObj(CurrentLoc).Y
            End If
        End If
        ' A positive hex-name value on the target hex picks a row in list 382. Column 2 of that
        ' row decides whether its name in column 1 is used.
        Dim hexNameVar As Integer = game.Data.FindLibVar("HexName", "SE_Data")
        Hexid = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(hexNameVar)
        Dim RegimeName As String = Nothing
        Dim RegimeKingdom As Integer = 0
        If Hexid > 0 Then
            RegimeKingdom = Val(game.Data.StringListObj(stringListID_regimeHexName).GetData(0, Hexid, 2))
            RegimeName = game.Data.StringListObj(stringListID_regimeHexName).GetData(0, Hexid, 1)
        End If
        DefaultName = game.Data.StringListObj(stringListID_definition_assets).GetData(0, assetTypeId, 1)
        Upkepp = Val(game.Data.StringListObj(stringListID_definition_assets).GetData(0, assetTypeId, 5))
        ' The asset gets its own hex when construction time is at least 1. It also does when the
        ' time is 0 and the target is a valid hex other than the city hex. Otherwise, for example
        ' time 0 with the target on the city hex, it attaches to the city.
        If ConstructionTime >= 1 Or (ConstructionTime = 0 And x > -1 And y > -1 And Not (CityLocX = x And CityLocY = y)) Then
            Dim LocNr As Integer = game.Data.MapObj(0).HexObj(x, y).Location
            ' Naming order: an existing location keeps its name. A new one takes the regime hex
            ' name when column 2 is 1 or 2, and otherwise a generated name. An empty result falls
            ' back to the definition's column 1.
            If LocNr = -1 Then
                If RegimeKingdom = 1 Or RegimeKingdom = 2 Then
                    LocName = RegimeName
                Else
                    LocName = Helper_GetLinguisticsName("SE_Linguistic", OverpassId, LocId, 0, game.Data.StringListObj(stringListID_p_assets_under_construction).ID, 10, 0)
                End If
            Else
                LocName = game.Data.LocObj(LocNr).Name
            End If
            If LocName = "" Then
                LocName = DefaultName
            End If
            If LocNr = -1 Then
                ' The new location is assumed to sit at LocCounter after AddLoc. It is given type
                ' 10 and linked to the hex, and the hex's second special sprite is set to small
                ' pic 151.
                game.Data.AddLoc(x, y, 0)
                LocNr = game.Data.LocCounter
                game.Data.LocObj(LocNr).Name = LocName
                game.Data.LocObj(LocNr).Type = 10
                game.Data.MapObj(0).HexObj(x, y).Location = LocNr
                Dim smallpicid As Integer = game.Data.FindSmallPic(151, "SE_Graphics")
                game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = smallpicid
            End If
            game.Data.StringListObj(stringListID_p_assets_under_construction).AddRowWithData(zoneid.ToString, assetTypeId.ToString, 1.ToString, x.ToString, y.ToString, 0.ToString, 0.ToString, LinguisticId.ToString, 1.ToString, KingdomId.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            ' The name is stored by finding the row whose column 9 equals the new id, so it
            ' depends on the id allocated above being unused.
            game.Data.StringListObj(stringListID_p_assets_under_construction).SetData(9, KingdomId, 10, LocName, False)
            Dim roadcost As Integer = 0
            If CityLocX > -1 Then
                ' If the trajectory helper returns a point with y above 0, the road is laid from
                ' that point's data1/data2 coordinates. Otherwise it runs straight from the city
                ' hex. Without a city hex no road is built and the cost stays 0.
                Dim roadlistpoint As Coordinate = Me.Helper_RoadTrajectoryProbableLisPoints(9, 2400, CityLocX, CityLocY, x, y, 1, True)
                If roadlistpoint.y > 0 Then
                    roadcost = Me.Helper_MakeRoad(11, 2400, roadlistpoint.data1, roadlistpoint.data2, x, y, 0)
                Else
                    roadcost = Me.Helper_MakeRoad(11, 2400, CityLocX, CityLocY, x, y, 0)
                End If
            End If
            ' 9999 is Helper_MakeRoad's unreachable result, so nothing is charged then. The charge
            ' applies only on a human regime's turn and only for positive upkeep. It is twice the
            ' road cost, for example 37 becomes 74, and is removed from item 8 of the city
            ' location's HQ unit.
            If roadcost < 9999 Then
                If Not game.Data.RegimeObj(game.Data.Turn).AI Then
                    If Upkepp > 0 Then
                        roadcost = Math.Ceiling(roadcost / 10 * 20)
                        If CurrentLoc > -1 AndAlso game.Data.LocObj(CurrentLoc).HQ > -1 Then
                            game.Data.UnitObj(game.Data.LocObj(CurrentLoc).HQ).items.list.RemoveWeight(8, roadcost, 0, 0, 0, 0, 0, True, False, True)
                        End If
                    End If
                End If
            End If
        Else
            ' The row is written at the city hex's coordinates, and the city hex gets the
            ' construction sprite only when a city location exists.
            If CityLocX = -1 Then
                MsgBox("error 688221")
            End If
            game.Data.StringListObj(stringListID_p_assets_under_construction).AddRowWithData(zoneid.ToString, assetTypeId.ToString, 1.ToString, CityLocX.ToString, CityLocY.ToString, 0.ToString, 0.ToString, LinguisticId.ToString, 1.ToString, KingdomId.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            Dim smallpicid As Integer = game.Data.FindSmallPic(151, "SE_Graphics")
            If CityLocX > -1 Then
                game.Data.MapObj(0).HexObj(CityLocX, CityLocY).SpecialSprite2 = smallpicid
            End If
        End If

    End Sub

    ''' <summary>
    ''' Finds the asset row by its id in column 9. The asset counts as busy if column 8 is positive,
    ''' which Helper_StartAssetConstruction sets to 1 and Helper_AddAsset to 0. It also counts as
    ''' busy if the definition one step higher in column 2, within the same column-14 group, already
    ''' has a row at the same coordinates.
    ''' </summary>
    Function Helper_IsAssetUnderConstructionOrUpgrade(assetId As Integer) As Boolean
        Dim TradeScript = "SE_Data"
        Dim AssetTypeId As Integer
        Dim locX As Integer
        Dim locY As Integer
        Dim ped As Integer
        Dim x As Integer
        Dim y As Integer
        Dim stringListID_p_assets_under_construction As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeScript, 148, 0, 0))
        Dim stringListID_definition_assets As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeScript, 144, 0, 0))
        AssetTypeId = Val(game.Data.StringListObj(stringListID_p_assets_under_construction).GetData(9, assetId, 1))
        locX = Val(game.Data.StringListObj(stringListID_p_assets_under_construction).GetData(9, assetId, 3))
        locY = Val(game.Data.StringListObj(stringListID_p_assets_under_construction).GetData(9, assetId, 4))
        ped = Val(game.Data.StringListObj(stringListID_p_assets_under_construction).GetData(9, assetId, 8))
        x = Val(game.Data.StringListObj(stringListID_definition_assets).GetData(0, AssetTypeId, 2))
        y = Val(game.Data.StringListObj(stringListID_definition_assets).GetData(0, AssetTypeId, 14))

        ' Looks for the definition row whose column 14 equals y and whose column 2 equals x + 1,
        ' and returns its column 0 as a type id. A value of 0 or less means no such next type
        ' exists.
        Dim cityAssetId As Integer = Val(game.Data.StringListObj(stringListID_definition_assets).GetData2(14, y, 2, x + 1, 0))

        If ped > 0 Then
            Return True
        End If

        If cityAssetId > 0 Then
            ' Looks for an asset row of that next type at this asset's locX/locY and returns its
            ' id. A positive id means the upgrade is already there.
            Dim alreadyThere As Integer = Val(game.Data.StringListObj(stringListID_p_assets_under_construction).GetData3(1, cityAssetId, 3, locX, 4, locY, 9))
            If alreadyThere > 0 Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Adds an asset row with columns 7 and 8 set to 0. No upkeep is charged. A named location and
    ''' a road are made only when definition column 3 is at least 1.
    ''' </summary>
    Sub Helper_AddAsset(zoneid As Integer, x As Integer, y As Integer, assetTypeId As Integer, Optional noRoadAllowed As Boolean = False)
        Dim TradeScript = "SE_Data"
        Dim LocName As String = ""
        Dim stringListID_p_assets As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeScript, 148, 0, 0))
        Dim stringListID_zoneAtlas As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeScript, 123, 0, 0))
        Dim stringListID_definition_assets As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeScript, 144, 0, 0))
        Dim stringListID_current_asset_id As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(TradeScript, 156, 0, 0))
        Dim stringListID_GrowthObj As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(TradeScript, 310, 0, 0))
        Dim stringListID_CityGrowth As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(TradeScript, 306, 0, 0))
        Dim stringListID_CurrentPolitics As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(TradeScript, 143, 0, 0))
        Dim CTribe As Integer = -1
        If zoneid > -1 Then
            CTribe = Val(game.Data.StringListObj(stringListID_zoneAtlas).GetData(0, zoneid, 9))
        End If
        ' A zone of 0 or less takes its tribe from column 2 of list 143 for the current regime
        ' instead. For zone 0, both lookups run and this one wins.
        If zoneid < 1 Then
            CTribe = Val(game.Data.StringListObj(stringListID_CurrentPolitics).GetData(0, game.Data.RegimeObj(game.Data.Turn).id, 2))
        End If
        Dim FactionId As Integer = Val(game.Data.StringListObj(stringListID_CityGrowth).GetData(0, CTribe, 1))
        Dim LocId As Integer = Val(game.Data.StringListObj(stringListID_CityGrowth).GetData(0, CTribe, 5))
        ' Same id allocation as Helper_StartAssetConstruction, except the highest existing id is
        ' not floored at 0.
        Dim KingdomIdAct As Integer = Val(game.Data.StringListObj(stringListID_current_asset_id).GetData(0, 10, 2))
        If game.Data.StringListObj(stringListID_p_assets).GetHighestValue(9, False) > KingdomIdAct Then
            KingdomIdAct = game.Data.StringListObj(stringListID_p_assets).GetHighestValue(9, False)
        End If
        KingdomIdAct += 1
        game.Data.StringListObj(stringListID_current_asset_id).SetData(0, 10, 2, KingdomIdAct, False)
        ' Column 3 is the same column Helper_StartAssetConstruction reads as construction time.
        ' Here a value of at least 1 selects the named-location branch.
        Dim mapPicType As Integer = Val(game.Data.StringListObj(stringListID_definition_assets).GetData(0, assetTypeId, 3))
        Dim linguisticsId As Integer = Val(game.Data.StringListObj(stringListID_definition_assets).GetData(0, assetTypeId, 13))
        Dim locationType As Integer = Val(game.Data.StringListObj(stringListID_definition_assets).GetData(0, assetTypeId, 10))
        Dim ruinType As Integer = Val(game.Data.StringListObj(stringListID_definition_assets).GetData(0, assetTypeId, 19))
        Dim CurrentLoc As Integer = -1
        If zoneid > 0 Then
            CurrentLoc = Val(game.Data.StringListObj(stringListID_zoneAtlas).GetData(0, zoneid, 6))
        End If
        Dim CityLocX As Integer = -1
        Dim CityLocY As Integer = 0
        If CurrentLoc > 0 Then
            CurrentLoc = game.HandyFunctionsObj.GetLocationByID(CurrentLoc)
            If CurrentLoc > -1 Then
                CityLocX = game.Data.LocObj(CurrentLoc).X
                CityLocY = game.Data.LocObj(CurrentLoc).Y
            End If
        End If
        ' An x of -1 means "place on the zone's city hex". If the zone has no city, nothing is
        ' written after the message.
        If x = -1 Then
            x = CityLocX
            y = CityLocY
        End If
        If x = -1 Then
            MsgBox("Error. Impossible Addition of Asset.")
            Exit Sub
        End If
        If mapPicType >= 1 Then
            ' From here on linguisticsId holds the hex's location index rather than a linguistics
            ' id. A value of -1 means the hex has no location yet.
            linguisticsId = game.Data.MapObj(0).HexObj(x, y).Location
            If linguisticsId = -1 Then
                LocName = Helper_GetLinguisticsName("SE_Linguistic", ruinType, LocId, 0, game.Data.StringListObj(stringListID_p_assets).ID, 10, 0)
            Else
                LocName = game.Data.LocObj(linguisticsId).Name
            End If
            If LocName = "" Then
                LocName = game.Data.StringListObj(stringListID_definition_assets).GetData(0, assetTypeId, 1)
            End If
            If linguisticsId = -1 Then
                game.Data.AddLoc(x, y, 0)
                linguisticsId = game.Data.LocCounter
                game.Data.LocObj(linguisticsId).Name = LocName
                game.Data.LocObj(linguisticsId).Type = locationType
                game.Data.MapObj(0).HexObj(x, y).Location = linguisticsId
            End If
            game.Data.StringListObj(stringListID_p_assets).AddRowWithData(zoneid.ToString, assetTypeId.ToString, 1.ToString, x.ToString, y.ToString, 0.ToString, 0.ToString, 0.ToString, 0.ToString, KingdomIdAct.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            game.Data.StringListObj(stringListID_p_assets).SetData(9, KingdomIdAct, 10, LocName, False)
            ' The road runs from the asset to the city with road number 0. noRoadAllowed
            ' suppresses it.
            If Not noRoadAllowed And CityLocX > -1 Then
                Me.Helper_MakeRoad(8, 400, x, y, CityLocX, CityLocY, 0)
            End If
        Else
            game.Data.StringListObj(stringListID_p_assets).AddRowWithData(zoneid.ToString, assetTypeId.ToString, 1.ToString, x.ToString, y.ToString, 0.ToString, 0.ToString, 0.ToString, 0.ToString, KingdomIdAct.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            ' Assets without a map picture get a location only for type 710 with a Designer value
            ' of at least 210, and only on an empty hex. The name is the first word of the zone's
            ' column 7, so "North Ridge" gives "North". A value of "-1" is replaced by a generated
            ' name, which is also saved back to the zone.
            If CInt(Val(game.Data.Designer)) >= 210 And assetTypeId = 710 Then
                linguisticsId = game.Data.MapObj(0).HexObj(x, y).Location
                If linguisticsId = -1 Then
                    LocName = game.Data.StringListObj(stringListID_zoneAtlas).GetData(0, zoneid, 7)
                    If InStr(LocName, " ") > 1 Then
                        LocName = Left(LocName, InStr(LocName, " ") - 1)
                    End If
                    If LocName = "-1" Then
                        LocName = Helper_GetLinguisticsName("SE_Linguistic", ruinType, LocId, 0, game.Data.StringListObj(stringListID_p_assets).ID, 10, 0)
                        game.Data.StringListObj(stringListID_zoneAtlas).SetData(0, zoneid, 7, LocName, False)
                    End If
                    game.Data.AddLoc(x, y, 0)
                    linguisticsId = game.Data.LocCounter
                    game.Data.LocObj(linguisticsId).Name = LocName
                    game.Data.LocObj(linguisticsId).Type = locationType
                    game.Data.MapObj(0).HexObj(x, y).Location = linguisticsId
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs a move prediction from (x1, y1) for the current turn, which fills EditObj.TempCameFrom
    ''' and TempValue. It then walks those grids back from (x2, y2) toward the start, marking roads
    ''' on each crossed hex edge unless justReturnCost is set. It returns the summed TempValue
    ''' differences of the counted steps, or 9999 when the start is never reached.
    ''' </summary>
    Function Helper_MakeRoad(moveType As Integer, moveAp As Integer, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer, roadnr As Integer, Optional justReturnCost As Boolean = False) As Integer
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, moveType, 0, moveAp, x1, y1, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
        Dim cost As Integer
        Dim facing As Integer
        Dim backFacing As Integer
        Dim cameFrom As Coordinate = Nothing
        cameFrom.x = x2
        cameFrom.y = y2
        cameFrom.onmap = True
        cost = 0
        Dim current As Coordinate = Nothing
        ' The walk ends when a came-from entry is off the map. current then holds the last hex
        ' reached, which is the target itself when the prediction never reached it.
        Do While cameFrom.onmap
            current = cameFrom
            cameFrom = game.EditObj.TempCameFrom(0).Value(current.x, current.y)
            If cameFrom.onmap Then
                facing = game.HandyFunctionsObj.HexFacing(current.x, current.y, 0, cameFrom.x, cameFrom.y, 0)
                ' The neighbour's matching edge faces the opposite way. Facings run 1 to 6, so 5 +
                ' 3 = 8 wraps to 2, and RoadType is indexed from 0, hence the "- 1".
                backFacing = facing + 3
                If backFacing > 6 Then
                    backFacing -= 6
                End If
                ' With road number 0, an edge whose type is 2 is counted and raised to 3 on both
                ' sides.
                If game.Data.MapObj(0).HexObj(current.x, current.y).RoadType(facing - 1) = 2 And roadnr = 0 Then
                    cost += game.EditObj.TempValue(0).Value(current.x, current.y) - game.EditObj.TempValue(0).Value(cameFrom.x, cameFrom.y)
                    If Not justReturnCost Then
                        If game.Data.MapObj(0).HexObj(current.x, current.y).RoadType(facing - 1) = 2 Then
                            game.Data.MapObj(0).HexObj(current.x, current.y).RoadType(facing - 1) = 3
                        End If
                        If game.Data.MapObj(0).HexObj(cameFrom.x, cameFrom.y).RoadType(backFacing - 1) = 2 Then
                            game.Data.MapObj(0).HexObj(cameFrom.x, cameFrom.y).RoadType(backFacing - 1) = 3
                        End If
                    End If
                ElseIf game.Data.MapObj(0).HexObj(current.x, current.y).RoadType(facing - 1) = -1 Or game.Data.MapObj(0).HexObj(cameFrom.x, cameFrom.y).RoadType(backFacing - 1) = -1 Then
                    If game.Data.MapObj(0).HexObj(current.x, current.y).RoadType(facing - 1) = -1 And game.Data.MapObj(0).HexObj(cameFrom.x, cameFrom.y).RoadType(backFacing - 1) = -1 Then
                        cost += game.EditObj.TempValue(0).Value(current.x, current.y) - game.EditObj.TempValue(0).Value(cameFrom.x, cameFrom.y)
                    End If
                    If Not justReturnCost Then
                        If game.Data.MapObj(0).HexObj(current.x, current.y).RoadType(facing - 1) < roadnr Then
                            game.Data.MapObj(0).HexObj(current.x, current.y).RoadType(facing - 1) = roadnr
                        End If
                        If game.Data.MapObj(0).HexObj(cameFrom.x, cameFrom.y).RoadType(backFacing - 1) < roadnr Then
                            game.Data.MapObj(0).HexObj(cameFrom.x, cameFrom.y).RoadType(backFacing - 1) = roadnr
                        End If
                    End If
                End If
            End If
        Loop
        ' A zero cost with a walk that stopped short of (x1, y1) is reported as 9999, which
        ' callers test for as "no route".
        If Not (current.x = x1 And current.y = y1) And cost = 0 Then
            cost = 9999
        End If
        Return cost
    End Function

End Class
