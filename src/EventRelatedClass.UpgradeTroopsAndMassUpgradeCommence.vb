' Converts troops from one subformation type to another and reports the result in a popup. The GUI
' handler reads its inputs from UDS keys, picks the units in scope and calls Helper_UpgradeTroops
' once per matching subformation, passing a shared SimpleList that gathers the costs. For a human
' regime the helper works out how much the paying HQ can afford to send, takes those items from it
' and shrinks the quantity to fit. The helper then swaps the troops, and the handler sums what
' each call returns into the summary text. The helper overwrites the shared map scratch layer
' EditObj.TempValue(0) and puts it back before it returns once that prediction has run.
Partial Public Class EventRelatedClass
#Region "Helper Handlers SE_Events"
    ''' <summary>
    ''' Returns how many troops of sfnr were actually turned into type CHOICE: at most curQty, and 0
    ''' when a human regime has no paying HQ or cannot afford even one. For human regimes the item
    ''' cost is added to ref_IL, so repeated calls sum the cost of a whole mass upgrade.
    ''' </summary>
    Public Function Helper_UpgradeTroops(ByVal unr As Integer, ByVal sfnr As Integer, ByVal curQty As Integer, ByVal CHOICE As Integer, ByRef ref_texty As String, ByRef ref_pop As Integer, ByRef ref_IL As SimpleList) As Integer
        Dim SE_Data As String = "SE_Data"

        ' Each handle is a string-list index resolved from an SE_Data id; only the people list is
        ' read for costs below.
        Dim game_TroopRaisingData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        Dim game_ProvinceModelDefenseRelatedData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 160, 0, 0))

        Dim game_ResourceData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 148, 0, 0))
        Dim game_CharacterData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        Dim game_PeopleData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 149, 0, 0))
        Dim game_PopupData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 166, 0, 0))
        Dim game_ProvinceModelData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 225, 0, 0))
        Dim game_ProvinceRaisingData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 228, 0, 0))
        Dim game_ProvinceRaisingData2_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 228, 0, 0))
        Dim game_GeneralUpgradeData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 236, 0, 0))
        Dim game_BudgetCreateData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 238, 0, 0))
        Dim game_ProjectData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 237, 0, 0))
        Dim game_ExpeditionData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 169, 0, 0))
        Dim game_WarData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 168, 0, 0))

        Dim REGID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        ' uHID must be a valid historical index, because GiveHisVarValue is called on it unguarded
        ' both here and in the human path.
        Dim uHID As Integer = game.Data.UnitObj(unr).Historical
        Dim sHQ As Integer = game.Data.UnitObj(unr).HQ


        Dim peoplenr As Integer = game.Data.SFObj(sfnr).People
        Dim CheckForWM As Boolean = False
        ' Historical var 11 is the same flag that the mass-upgrade loop requires to be below 1
        ' before it calls this helper.
        If game.Data.HistoricalUnitObj(uHID).GiveHisVarValue(11) > 0 Then CheckForWM = True


        ' An HQ pays for its own upgrades, so it becomes its own starting point for the paying-HQ
        ' search.
        If game.Data.UnitObj(unr).IsHQ = True Then sHQ = unr
        Dim shqhis As Integer = -1
        If sHQ > -1 Then shqhis = game.Data.UnitObj(sHQ).Historical
        Dim sHQHQ As Integer = -1
        ' The paying HQ is sHQ itself when its historical type is a faction leader, otherwise
        ' sHQ's parent. For example, a plain unit under HQ 5 that is not a leader is paid for by
        ' UnitObj(5).HQ, which may be -1 and then blocks a human upgrade.
        If shqhis > -1 Then
            If game.Data.HistoricalUnitObj(shqhis).Type = DiceUnitType.FactionLeader Then
                sHQHQ = sHQ
            Else
                sHQHQ = game.Data.UnitObj(sHQ).HQ
            End If
        End If
        Dim SFTypeFromNR As Integer = game.Data.SFObj(sfnr).Type

        Dim ClassID As Integer = 0
        ' ClassID is found through the source SF type's Id; ClassID2 and ReligionDef are then read
        ' from the row for ClassID in the same list.
        ClassID = Val(game.Data.StringListObj(game_ProvinceRaisingData_SP).GetData(5, game.Data.SFTypeObj(SFTypeFromNR).Id, 0))
        Dim ClassID2 As Integer = 0
        ClassID2 = Val(game.Data.StringListObj(game_ProvinceRaisingData_SP).GetData(0, ClassID, 1))
        Dim ReligionDef As Integer = -1
        ReligionDef = Val(game.Data.StringListObj(game_ProvinceRaisingData_SP).GetData(0, ClassID, 9))

        Dim totalweightMoney As Integer = 0


        Dim ProvinceModelType_Earth As Integer = CheckGetEventByLib("SE_Present", 580, 0, 0)
        Dim ProvinceModelType_SnowEarth As Integer = CheckGetEventByLib("SE_Present", 579, 0, 0)

        Dim CheckLockDown As Boolean = True
        ' A column-13 value below 1 in the province-model row for ClassID2 clears CheckLockDown.
        If CInt(Val(game.Data.StringListObj(game_ProvinceModelData_SP).GetData(0, ClassID2, 13))) < 1 Then CheckLockDown = False

        Dim InitX As Integer = game.Data.UnitObj(unr).X
        Dim InitY As Integer = game.Data.UnitObj(unr).y
        ' TempValue(0) is copied here because MakeMovePrediction2 fills that layer with its own
        ' results. Every exit taken after the prediction copies this snapshot back.
        Dim tempmap2stor As New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For FindMinX = 0 To game.Data.MapObj(0).MapWidth
            For FindMinY = 0 To game.Data.MapObj(0).MapHeight
                tempmap2stor.Value(FindMinX, FindMinY) = game.EditObj.TempValue(0).Value(FindMinX, FindMinY)
            Next
        Next
        Dim MaxHalfEaten As Integer = 0

        Dim ChoiceNr As Integer = CHOICE
        Dim ChoiceNrID As Integer = game.Data.SFTypeObj(ChoiceNr).Id

        Dim IL As New SimpleList
        Dim IL_cost As New SimpleList

        ' Six SFTypeVar slots (62 to 67) each map to a fixed item id; a block runs only when the
        ' target or the source type uses that slot. IL holds the per-troop item need and IL_cost
        ' holds that need times curQty.
        Dim soldiers1 As Integer = game.Data.SFTypeObj(ChoiceNr).SFTypeVar(62)
        Dim soldiers2 As Integer = game.Data.SFTypeObj(SFTypeFromNR).SFTypeVar(62)
        If (soldiers1 > 0) Or (soldiers2 > 0) Then
            ' Per-troop need is the shortfall plus a third of the target amount (at least 1),
            ' capped at the target amount. For target 9 and source 4, the need is 5 + 3 = 8. For 9
            ' and 9 it is 0 + 3 = 3. For target 0 it is 0.
            Dim soldiers As Integer = Math.Max(0, soldiers1 - soldiers2)
            If soldiers1 > 0 Then soldiers += Math.Max(1, CInt(Math.Ceiling(soldiers1 / 3)))
            If soldiers > soldiers1 Then soldiers = soldiers1
            IL.AddWeight(2, soldiers, 0, 0, 0, 0, 0, True, False, False)
            IL_cost.AddWeight(2, soldiers * curQty, 0, 0, 0, 0, 0, True, False, False)
        End If
        soldiers1 = game.Data.SFTypeObj(ChoiceNr).SFTypeVar(63)
        soldiers2 = game.Data.SFTypeObj(SFTypeFromNR).SFTypeVar(63)
        If (soldiers1 > 0) Or (soldiers2 > 0) Then
            Dim soldiers As Integer = Math.Max(0, soldiers1 - soldiers2)
            If soldiers1 > 0 Then soldiers += Math.Max(1, CInt(Math.Ceiling(soldiers1 / 3)))
            If soldiers > soldiers1 Then soldiers = soldiers1
            IL.AddWeight(8, soldiers, 0, 0, 0, 0, 0, True, False, False)
            IL_cost.AddWeight(8, soldiers * curQty, 0, 0, 0, 0, 0, True, False, False)
        End If
        soldiers1 = game.Data.SFTypeObj(ChoiceNr).SFTypeVar(64)
        soldiers2 = game.Data.SFTypeObj(SFTypeFromNR).SFTypeVar(64)
        If (soldiers1 > 0) Or (soldiers2 > 0) Then
            Dim soldiers As Integer = Math.Max(0, soldiers1 - soldiers2)
            If soldiers1 > 0 Then soldiers += Math.Max(1, CInt(Math.Ceiling(soldiers1 / 3)))
            If soldiers > soldiers1 Then soldiers = soldiers1
            IL.AddWeight(13, soldiers, 0, 0, 0, 0, 0, True, False, False)
            IL_cost.AddWeight(13, soldiers * curQty, 0, 0, 0, 0, 0, True, False, False)
        End If
        soldiers1 = game.Data.SFTypeObj(ChoiceNr).SFTypeVar(65)
        soldiers2 = game.Data.SFTypeObj(SFTypeFromNR).SFTypeVar(65)
        If (soldiers1 > 0) Or (soldiers2 > 0) Then
            Dim soldiers As Integer = Math.Max(0, soldiers1 - soldiers2)
            If soldiers1 > 0 Then soldiers += Math.Max(1, CInt(Math.Ceiling(soldiers1 / 3)))
            If soldiers > soldiers1 Then soldiers = soldiers1
            IL.AddWeight(14, soldiers, 0, 0, 0, 0, 0, True, False, False)
            IL_cost.AddWeight(14, soldiers * curQty, 0, 0, 0, 0, 0, True, False, False)
        End If
        soldiers1 = game.Data.SFTypeObj(ChoiceNr).SFTypeVar(66)
        soldiers2 = game.Data.SFTypeObj(SFTypeFromNR).SFTypeVar(66)
        If (soldiers1 > 0) Or (soldiers2 > 0) Then
            Dim soldiers As Integer = Math.Max(0, soldiers1 - soldiers2)
            If soldiers1 > 0 Then soldiers += Math.Max(1, CInt(Math.Ceiling(soldiers1 / 3)))
            If soldiers > soldiers1 Then soldiers = soldiers1
            IL.AddWeight(4, soldiers, 0, 0, 0, 0, 0, True, False, False)
            IL_cost.AddWeight(4, soldiers * curQty, 0, 0, 0, 0, 0, True, False, False)
        End If
        soldiers1 = game.Data.SFTypeObj(ChoiceNr).SFTypeVar(67)
        soldiers2 = game.Data.SFTypeObj(SFTypeFromNR).SFTypeVar(67)
        If (soldiers1 > 0) Or (soldiers2 > 0) Then
            Dim soldiers As Integer = Math.Max(0, soldiers1 - soldiers2)
            If soldiers1 > 0 Then soldiers += Math.Max(1, CInt(Math.Ceiling(soldiers1 / 3)))
            If soldiers > soldiers1 Then soldiers = soldiers1
            IL.AddWeight(3, soldiers, 0, 0, 0, 0, 0, True, False, False)
            IL_cost.AddWeight(3, soldiers * curQty, 0, 0, 0, 0, 0, True, False, False)
        End If
        ' The people list's column 3 is each item's weight. totalweightMoney is the weight of the
        ' whole order, and DenariusID (built from IL) is the weight of upgrading a single troop.
        totalweightMoney = 0
        Dim DenariusID As Integer = 0


        For ilcounter = 0 To IL_cost.Counter
            totalweightMoney += CInt(Val(game.Data.StringListObj(game_PeopleData_SP).GetData(0, IL_cost.Id(ilcounter), 3))) * IL_cost.Weight(ilcounter)
            ' IL and IL_cost were filled by identical branches, so the same index refers to the
            ' same item id in both lists.
            DenariusID += CInt(Val(game.Data.StringListObj(game_PeopleData_SP).GetData(0, IL_cost.Id(ilcounter), 3))) * IL.Weight(ilcounter)
        Next

        Dim moveto As Coordinate
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            ' Without a paying HQ nothing can be drawn, so nothing is upgraded.
            If sHQHQ = -1 Then Return 0
            Dim traj As New CoordList
            ' Historical vars 71 and 72 give the reach and the slowdown for the prediction, which
            ' is run out to twice the range.
            Dim temp_range As Integer = game.Data.HistoricalUnitObj(uHID).GiveHisVarValue(71)
            Dim temp_moveslow As Integer = game.Data.HistoricalUnitObj(uHID).GiveHisVarValue(72)
            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, temp_moveslow, 0, temp_range * 2, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, _
                                   game.Data.UnitObj(unr).Map, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
            ' The unit's own hex is always a candidate at 100 percent, even if the prediction
            ' reaches nowhere else.
            traj.AddCoord(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, 0, 100)
            For px = 0 To game.Data.MapObj(0).MapWidth
                For py = 0 To game.Data.MapObj(0).MapHeight
                    ' Every hex the prediction reached with a cost within temp_range becomes a
                    ' candidate. Because search2 is 0, totalmoves is 0 and percentvalue comes out
                    ' as 100.
                    If game.EditObj.TempValue(0).Value(px, py) > 0 Then
                        Dim search1 As Integer = game.EditObj.TempValue(0).Value(px, py)
                        Dim search2 As Integer = 0

                        Dim totalmoves As Integer = search2
                        Dim percentvalue As Integer = 0
                        If totalmoves <= temp_range Then
                            percentvalue = 100
                        ElseIf totalmoves < temp_range * 2 Then
                            percentvalue = 100 - CInt(100 * (totalmoves - temp_range) / temp_range)
                        End If
                        If search1 <= temp_range Then
                            traj.AddCoord(px, py, 0, 100, percentvalue)
                        End If
                    End If
                Next
            Next
            ' This second prediction starts from the paying HQ, and LIS_GetUnitBestCoordinate then
            ' picks the best of the candidate hexes from its result.
            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(sHQHQ).X, game.Data.UnitObj(sHQHQ).Y, game.Data.UnitObj(sHQHQ).Map, -1, False, False, False, 0, 999, False, False, False, -1)
            moveto = game.ProcessingObj.LIS_GetUnitBestCoordinate(traj, 0, False, -1, -1)
            ' When the unit stands on the paying HQ's hex, that hex is used directly instead of
            ' the chosen one.
            If InitX = game.Data.UnitObj(sHQHQ).X And InitY = game.Data.UnitObj(sHQHQ).Y Then
                moveto.X = InitX : moveto.Y = InitY : moveto.onmap = True
            End If
            ' The value returned for the route from moveto to the HQ is the most weight that can
            ' be delivered; anything below 1 counts as 0.
            If moveto.onmap = True Then MaxHalfEaten = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(moveto.X, moveto.Y, game.Data.UnitObj(sHQHQ).X, game.Data.UnitObj(sHQHQ).Y, True, 0, 1)
            If MaxHalfEaten < 1 Then MaxHalfEaten = 0
            Dim MaxPossibleNew As Integer = curQty
            ' Nothing has to be delivered when the unit is on the HQ's hex, so the per-troop
            ' weight is zeroed and no capacity limit applies.
            If InitX = game.Data.UnitObj(sHQHQ).X And InitY = game.Data.UnitObj(sHQHQ).Y Then DenariusID = 0
            ' For example, a route value of 50 and a per-troop weight of 16 give Floor(50/16) = 3
            ' troops.
            If DenariusID > 0 Then MaxPossibleNew = Math.Floor(MaxHalfEaten / DenariusID)
            ' The capacity limit only lowers curQty when the HQ and the unit are on different
            ' hexes.
            If game.Data.UnitObj(sHQHQ).X <> game.Data.UnitObj(unr).X Or game.Data.UnitObj(sHQHQ).Y <> game.Data.UnitObj(unr).Y Then
                If curQty > MaxPossibleNew Then curQty = MaxPossibleNew
            End If
            ' Returning 0 here means no items were taken and no troops were changed; the map layer
            ' is restored first because the predictions above overwrote it.
            If curQty < 1 Then
                For FindMinX = 0 To game.Data.MapObj(0).MapWidth
                    For FindMinY = 0 To game.Data.MapObj(0).MapHeight
                        game.EditObj.TempValue(0).Value(FindMinX, FindMinY) = tempmap2stor.Value(FindMinX, FindMinY)
                    Next
                Next
                Return 0
            End If
        End If
        ' The lists are rebuilt because curQty may have been lowered, which changes every IL_cost
        ' weight; the per-troop rules are the same as above.
        IL = New SimpleList
        IL_cost = New SimpleList

        soldiers1 = game.Data.SFTypeObj(ChoiceNr).SFTypeVar(62)
        soldiers2 = game.Data.SFTypeObj(SFTypeFromNR).SFTypeVar(62)
        If (soldiers1 > 0) Or (soldiers2 > 0) Then
            Dim soldiers As Integer = Math.Max(0, soldiers1 - soldiers2)
            If soldiers1 > 0 Then soldiers += Math.Max(1, CInt(Math.Ceiling(soldiers1 / 3)))
            If soldiers > soldiers1 Then soldiers = soldiers1
            IL.AddWeight(2, soldiers, 0, 0, 0, 0, 0, True, False, False)
            IL_cost.AddWeight(2, soldiers * curQty, 0, 0, 0, 0, 0, True, False, False)
        End If
        soldiers1 = game.Data.SFTypeObj(ChoiceNr).SFTypeVar(63)
        soldiers2 = game.Data.SFTypeObj(SFTypeFromNR).SFTypeVar(63)
        If (soldiers1 > 0) Or (soldiers2 > 0) Then
            Dim soldiers As Integer = Math.Max(0, soldiers1 - soldiers2)
            If soldiers1 > 0 Then soldiers += Math.Max(1, CInt(Math.Ceiling(soldiers1 / 3)))
            If soldiers > soldiers1 Then soldiers = soldiers1
            IL.AddWeight(8, soldiers, 0, 0, 0, 0, 0, True, False, False)
            IL_cost.AddWeight(8, soldiers * curQty, 0, 0, 0, 0, 0, True, False, False)
        End If
        soldiers1 = game.Data.SFTypeObj(ChoiceNr).SFTypeVar(64)
        soldiers2 = game.Data.SFTypeObj(SFTypeFromNR).SFTypeVar(64)
        If (soldiers1 > 0) Or (soldiers2 > 0) Then
            Dim soldiers As Integer = Math.Max(0, soldiers1 - soldiers2)
            If soldiers1 > 0 Then soldiers += Math.Max(1, CInt(Math.Ceiling(soldiers1 / 3)))
            If soldiers > soldiers1 Then soldiers = soldiers1
            IL.AddWeight(13, soldiers, 0, 0, 0, 0, 0, True, False, False)
            IL_cost.AddWeight(13, soldiers * curQty, 0, 0, 0, 0, 0, True, False, False)
        End If
        soldiers1 = game.Data.SFTypeObj(ChoiceNr).SFTypeVar(65)
        soldiers2 = game.Data.SFTypeObj(SFTypeFromNR).SFTypeVar(65)
        If (soldiers1 > 0) Or (soldiers2 > 0) Then
            Dim soldiers As Integer = Math.Max(0, soldiers1 - soldiers2)
            If soldiers1 > 0 Then soldiers += Math.Max(1, CInt(Math.Ceiling(soldiers1 / 3)))
            If soldiers > soldiers1 Then soldiers = soldiers1
            IL.AddWeight(14, soldiers, 0, 0, 0, 0, 0, True, False, False)
            IL_cost.AddWeight(14, soldiers * curQty, 0, 0, 0, 0, 0, True, False, False)
        End If
        soldiers1 = game.Data.SFTypeObj(ChoiceNr).SFTypeVar(66)
        soldiers2 = game.Data.SFTypeObj(SFTypeFromNR).SFTypeVar(66)
        If (soldiers1 > 0) Or (soldiers2 > 0) Then
            Dim soldiers As Integer = Math.Max(0, soldiers1 - soldiers2)
            If soldiers1 > 0 Then soldiers += Math.Max(1, CInt(Math.Ceiling(soldiers1 / 3)))
            If soldiers > soldiers1 Then soldiers = soldiers1
            IL.AddWeight(4, soldiers, 0, 0, 0, 0, 0, True, False, False)
            IL_cost.AddWeight(4, soldiers * curQty, 0, 0, 0, 0, 0, True, False, False)
        End If
        soldiers1 = game.Data.SFTypeObj(ChoiceNr).SFTypeVar(67)
        soldiers2 = game.Data.SFTypeObj(SFTypeFromNR).SFTypeVar(67)
        If (soldiers1 > 0) Or (soldiers2 > 0) Then
            Dim soldiers As Integer = Math.Max(0, soldiers1 - soldiers2)
            If soldiers1 > 0 Then soldiers += Math.Max(1, CInt(Math.Ceiling(soldiers1 / 3)))
            If soldiers > soldiers1 Then soldiers = soldiers1
            IL.AddWeight(3, soldiers, 0, 0, 0, 0, 0, True, False, False)
            IL_cost.AddWeight(3, soldiers * curQty, 0, 0, 0, 0, 0, True, False, False)
        End If
        totalweightMoney = 0
        For ilcounter = 0 To IL_cost.Counter
            totalweightMoney += CInt(Val(game.Data.StringListObj(game_PeopleData_SP).GetData(0, IL_cost.Id(ilcounter), 3))) * IL_cost.Weight(ilcounter)
        Next
        ' An upgrade on the HQ's own hex moves no goods, so no route points are charged, although
        ' the items are still removed below.
        If sHQHQ > -1 Then
            If InitX = game.Data.UnitObj(sHQHQ).X And InitY = game.Data.UnitObj(sHQHQ).Y Then
                totalweightMoney = 0
            End If
        End If

        ' AI regimes pay nothing and report nothing into ref_IL; only human regimes have items
        ' taken from the paying HQ.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            game.Data.UnitObj(sHQHQ).items.list.RemoveWeight(IL_cost)
            ref_IL.AddWeight(IL_cost)
        End If

        ' The new troops copy experience, readiness, morale, entrenchment, modifiers and move type
        ' from the source subformation, and these are read before RemoveTroops takes curQty away
        ' from it.
        game.HandyFunctionsObj.AddTroops3(unr, ChoiceNr, peoplenr, curQty, game.Data.SFObj(sfnr).Xp, game.Data.SFObj(sfnr).Rdn, 0, _
                                          game.Data.SFObj(sfnr).Mor, -1, game.Data.SFObj(sfnr).CurrentEntrench, game.Data.SFObj(sfnr).OffMod, game.Data.SFObj(sfnr).DefMod, game.Data.SFObj(sfnr).MoveType, 0, 100)
        game.HandyFunctionsObj.RemoveTroops(unr, SFTypeFromNR, peoplenr, curQty, game.Data.SFObj(sfnr).MoveType)
        ' Route points are charged from moveto only when goods actually had to travel, and only
        ' for human regimes, whose moveto was set above.
        If sHQHQ > -1 AndAlso (game.Data.UnitObj(sHQHQ).X <> game.Data.UnitObj(unr).X Or game.Data.UnitObj(sHQHQ).Y <> game.Data.UnitObj(unr).Y) Then
            If game.Data.RegimeObj(game.Data.Turn).AI = False Then game.ProcessingObj.LIS_RemovePointsFromTrajectory(moveto.X, moveto.Y, totalweightMoney, -1, 1, 1)
        End If
        ' This puts back the scratch layer copied at the start, so callers see TempValue(0) as it
        ' was before the call.
        For FindMinX = 0 To game.Data.MapObj(0).MapWidth
            For FindMinY = 0 To game.Data.MapObj(0).MapHeight
                game.EditObj.TempValue(0).Value(FindMinX, FindMinY) = tempmap2stor.Value(FindMinX, FindMinY)
            Next
        Next

        ' curQty may now be smaller than the value passed in; the caller subtracts it from its
        ' remaining budget.
        Return curQty
    End Function
    ''' <summary>
    ''' Runs a mass upgrade whose scope and quantity come from UDS keys and shows a popup with the
    ''' result. The feedback parameter is not read.
    ''' </summary>
    Public Sub Hardcoded_Gui_MassUpgrade_Commence(ByVal feedback As Integer)
        Dim SE_Data As String = "SE_Data"

        Dim SE_IO_ID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim SE_Present_ID As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim SE_Present_SP As Integer = game.HandyFunctionsObj.GetStringListByID(SE_Present_ID)

        Dim game_TroopRaisingData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        Dim game_ProvinceModelDefenseRelatedData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 160, 0, 0))

        Dim game_ResourceData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 148, 0, 0))
        Dim game_CharacterData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        Dim game_PeopleData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 149, 0, 0))
        Dim game_PopupData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 166, 0, 0))
        Dim game_ProvinceModelData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 225, 0, 0))
        Dim game_ProvinceRaisingData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 228, 0, 0))
        Dim game_ProvinceRaisingData2_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 228, 0, 0))
        Dim game_GeneralUpgradeData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 236, 0, 0))
        Dim game_BudgetCreateData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 238, 0, 0))
        Dim game_ProjectData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 237, 0, 0))
        Dim game_ExpeditionData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 169, 0, 0))
        Dim game_WarData_SP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 168, 0, 0))

        Dim REGID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        ' Writes the current regime id under two keys, plus the current round, into the expedition
        ' data list with SetData.
        game.Data.StringListObj(game_ExpeditionData_SP).SetData(0, "REGID", 1, REGID, True)
        game.Data.StringListObj(game_ExpeditionData_SP).SetData(0, "REGIMEID", 1, REGID, True)
        game.Data.StringListObj(game_ExpeditionData_SP).SetData(0, "ROUND", 1, game.Data.Round, True)

        ' SFNR, UNR, QTY, CHOICE, MASSKEY and PREVCHOICE are read as text and converted with Val,
        ' so a missing key becomes 0.
        Dim Local_SFID As Integer = Val(CheckUDSKey("SFNR", "", 0, 0))

        Dim UNitNR As Integer = Val(CheckUDSKey("UNR", "", 0, 0))
        Dim chosenqty As Integer = Val(CheckUDSKey("QTY", "", 0, 0))
        Dim CHOICE As Integer = Val(CheckUDSKey("CHOICE", "", 0, 0))
        Dim MASSKEY As Integer = Val(CheckUDSKey("MASSKEY", "", 0, 0))
        Dim PRECHOICE As Integer = Val(CheckUDSKey("PREVCHOICE", "", 0, 0))


        ' When no target type was picked, the previous choice is reused if there is one.
        If CHOICE < 1 And PRECHOICE > 0 Then
            CHOICE = PRECHOICE
        End If

        SetUDSKey("POPUP", 1)

        IO_AddClear()


        ' GetOHQ and GetSHQ give the two HQ levels that MASSKEY 2 and MASSKEY 3 widen the scope
        ' to.
        Dim hqnew As Integer = GetOHQ(UNitNR)
        Dim hqshqnew As Integer = GetSHQ(UNitNR)
        Dim counter As Integer
        Dim IL As New SimpleList
        Dim listofsfs As New SimpleList
        Dim ILcost As New SimpleList
        Dim texty As String = ""
        Dim pop_tot As Integer = 0
        Dim pop_ref As Integer
        Dim pop_count As Integer = 0
        Dim SFfromID As Integer = Local_SFID
        Dim SFfromType As Integer = game.Data.SFObj(SFfromID).Type
        Dim curGathered As Integer = chosenqty

        Dim GatheredQty As Integer = 0
        ' Units are walked from the highest index down, so the QTY budget goes first to later
        ' units and, within each unit, to its last subformations.
        For counter = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(counter).Historical > -1 Then
                ' Only units of the regime whose turn it is, with historical var 11 below 1, are
                ' considered.
                If game.Data.UnitObj(counter).Regime = game.Data.Turn And game.Data.HistoricalUnitObj(game.Data.UnitObj(counter).Historical).GiveHisVarValue(11) < 1 Then
                    Dim UnitIsValid As Boolean = False
                    ' The MASSKEY tiers add up. A value of 1 covers only the chosen unit, 2 adds
                    ' the direct HQ and every unit under it, and 3 adds the senior HQ, its direct
                    ' units and units one HQ level further down.
                    If MASSKEY >= 1 Then
                        If counter = UNitNR Then
                            UnitIsValid = True
                        End If
                    End If
                    If MASSKEY >= 2 And hqnew > -1 Then
                        If game.Data.UnitObj(counter).HQ = hqnew Or counter = hqnew Then UnitIsValid = True
                    End If
                    If MASSKEY >= 3 And hqshqnew > -1 Then
                        If game.Data.UnitObj(counter).HQ = hqshqnew Or counter = hqshqnew Then UnitIsValid = True
                        If game.Data.UnitObj(counter).HQ > -1 Then
                            If game.Data.UnitObj(game.Data.UnitObj(counter).HQ).HQ = hqshqnew Then UnitIsValid = True
                        End If
                    End If

                    ' SFCount is used as the last index, and the loop runs down to 0 so every
                    ' subformation of the unit is seen.
                    For sct = game.Data.UnitObj(counter).SFCount To 0 Step -1
                        Dim SFNR As Integer = game.Data.UnitObj(counter).SFList(sct)
                        Dim SFfromType2 As Integer = game.Data.SFObj(SFNR).Type
                        ' A subformation qualifies when it has the same type as the one the player
                        ' chose, is in scope, budget is left, and its people's tv1 is below 11.
                        If SFfromType2 = SFfromType And UnitIsValid = True And curGathered > 0 And game.Data.PeopleObj(game.Data.SFObj(SFNR).People).tv1 < 11 Then
                            Dim curGathered2 As Integer = game.Data.SFObj(SFNR).Qty
                            ' Each call is capped at the remaining budget. For QTY 10, a first
                            ' subformation of 6 asks for 6; if only 4 are done, the next one asks
                            ' for at most 6.
                            If curGathered2 > curGathered Then
                                curGathered2 = curGathered
                            End If
                            ' IL is passed as ref_IL, so after the loop it holds the summed item
                            ' cost of every call.
                            curGathered2 = Helper_UpgradeTroops(counter, SFNR, curGathered2, CHOICE, texty, pop_ref, IL)

                            GatheredQty += curGathered2
                            listofsfs.AddWeight(SFNR, curGathered2, 0, 0, 0, 0, 0, True, False, False)
                            ' ILcost here is keyed by unit rather than by item, and is used only
                            ' to count how many units took part.
                            ILcost.AddWeight(counter, curGathered2, 0, 0, 0, 0, 0, True, False, False)
                            curGathered = curGathered - curGathered2
                            pop_tot += curGathered2
                        End If
                    Next
                End If
            End If
        Next
        ' Units whose call returned 0 are dropped, and Counter + 1 then gives the unit count shown
        ' in the message.
        ILcost.removeWeight0orLower()
        pop_count = ILcost.Counter + 1

        Dim GeneralIDMob As Integer = -1
        If hqshqnew > -1 Then
            ' The character for the popup comes from the senior HQ's historical ID where there is
            ' one; mode 8 is the fallback when that lookup gives -1.
            GeneralIDMob = Helper_GetCharacterId(REGID, 4, game.Data.HistoricalUnitObj(game.Data.UnitObj(hqshqnew).Historical).ID, -1, -1)
        End If
        If GeneralIDMob = -1 Then GeneralIDMob = Helper_GetCharacterId(REGID, 8, -1, -1, -1)

        ' The shown number is GatheredQty times the source type's Ratio. For example, 12 gathered
        ' at ratio 10 reads "We upgraded 120 ...".
        Dim TroopTextGathered As String = "We upgraded " & GatheredQty * game.Data.SFTypeObj(SFfromType).Ratio & " " & game.Data.SFTypeObj(SFfromType).Name & " to " & game.Data.SFTypeObj(CHOICE).Name & " in " & pop_count & " Units." & vbCrLf

        'costs

        IL.removeWeight0orLower()
        ' The cost sentence is left out when nothing was charged, which is always the case for AI
        ' regimes because their calls add nothing to IL.
        If IL.Counter > -1 Then
            TroopTextGathered += "This cost us: "
            For counter = 0 To IL.Counter
                Dim resource_name As String = game.Data.StringListObj(game_PeopleData_SP).GetData(0, IL.Id(counter), 1)
                ' Separators join the items as "a", "a and b" or "a, b and c": the last item after
                ' the first gets " and ", and every middle one gets ", ".
                If IL.Counter = counter And counter > 0 Then
                    TroopTextGathered += " and "
                End If
                If IL.Counter <> counter And counter > 0 Then
                    TroopTextGathered += ", "
                End If
                TroopTextGathered += IL.Weight(counter).ToString & " " & resource_name
            Next
            TroopTextGathered += "." & vbCrLf
        End If

        'end costs

        IO_AddHidden("CLOSEPOPUP", 1)
        ' The voice cue, the video call, its text and its buttons are set up in this order, and
        ' all four take False as their second argument.
        Helper_PlayWav_Acknowledged(GeneralIDMob, False)
        Helper_Vidcom_Setup(GeneralIDMob, False)
        Helper_Vidcom_Text(TroopTextGathered, False)
        Helper_vidcom_buttons(Nothing, False)
        Return

    End Sub


#End Region
End Class
