' These two handlers commit the player's order-of-battle choices, read from UDS input keys, to the
' game data of the regime whose turn it is. The first raises units at the selected hex: a
' blueprint purchase, a staff HQ, an air HQ, or units derived from an existing unit. It deducts
' resource points and links each new unit to an HQ, falling back to the HQ of the zone's location.
' The second changes the unit selected in the editor: it can reattach it with readiness penalties,
' upgrade or downgrade it, clear or fill replacement percentages, or remove a unit. Both reset
' UDSinputCounter to -1 at the end so the consumed inputs are not read again, and the first
' restores the TempValue(0) layer that it saves before running a move prediction.
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Each positive choice key runs its own block, and several can run in one call in this order:
    ''' purchase, staff HQ, air HQ, fortress upgrade, HQ move, forward HQ, high command.
    ''' </summary>
    Public Sub Hardcoded_Gui_ProduceOob_Commence(feedback As Integer, Optional maxQualityLevel As Integer = 5)
        Dim temp As String = "SE_Data"
        Dim choice As Integer
        Dim choice2 As Integer
        Dim choice3 As Integer
        Dim choice3b As Integer
        Dim choice4 As Integer
        Dim choice5 As Integer
        Dim choice4b As Integer

        Dim stringlistid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim id As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        ' The list index of the SE_Present list, whose "ZONE" row gives the zone that the new
        ' units are raised for.
        Dim listpn As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        Dim locid As Integer
        Dim stringlist As Integer
        Dim stringlist67 As Integer
        Dim stringlist2 As Integer
        Dim stringlist3 As Integer
        Dim stringlist4 As Integer
        Dim stringlist9 As Integer
        Dim stringlist10 As Integer
        Dim stringlist11 As Integer
        Dim stringlist12 As Integer
        Dim stringlist13 As Integer
        Dim stringlist14 As Integer
        Dim stringlist15 As Integer
        Dim stringlist16 As Integer
        Dim stringlist17 As Integer

        ' GetStringListByID turns each stable list ID into an index into StringListObj. In this
        ' method only stringlist (location ID for the zone) and stringlist11 (unit cost) are read
        ' below.
        stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 123, 0, 0)) ' SE_Locations.csv ' this is the complete setting 
        stringlist14 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 160, 0, 0)) ' SE_History_Level_3.csv
        stringlist2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 148, 0, 0)) ' SG_Gui.csv
        stringlist3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 144, 0, 0)) ' SE_Technology_types.csv
        stringlist4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 149, 0, 0)) ' SG_Unit_Types.csv
        stringlist67 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 166, 0, 0)) ' SE_Present_Basic.csv
        stringlist9 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 225, 0, 0)) ' SE_History_UnitDescriptions.csv
        stringlist12 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 228, 0, 0))
        stringlist11 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 236, 0, 0)) ' SE_UnitBlueprints.csv
        stringlist13 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 238, 0, 0)) ' SE_array_SO_values_for_Big_oob.csv
        stringlist16 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 237, 0, 0)) ' SE_array_base_values_unittypes.csv
        stringlist10 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 239, 0, 0)) ' SE_array_base_values_combined_Units.csv
        stringlist15 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 240, 0, 0)) ' SE_Array_Stats_Names.csv

        Dim regimeid As Integer
        regimeid = game.Data.RegimeObj(game.Data.Turn).id
        ' Val turns an empty or non-numeric value into 0, so a key that is not set leaves its
        ' block below skipped, since every block is gated on a value greater than 0.
        choice = Val(CheckUDSKey("CHOICE", "", 0, 0))
        choice2 = Val(CheckUDSKey("CHOICE2", "", 0, 0))
        choice3 = Val(CheckUDSKey("CHOICE3", "", 0, 0))
        choice3b = Val(CheckUDSKey("CHOICE3B", "", 0, 0))
        choice4 = Val(CheckUDSKey("CHOICE4", "", 0, 0))
        choice5 = Val(CheckUDSKey("CHOICE5", "", 0, 0))
        choice4b = Val(CheckUDSKey("CHOICE4B", "", 0, 0))

        ' The zone number is later used as the row key into the location list.
        Dim zone As Integer = Val(game.Data.StringListObj(listpn).GetData(0, "ZONE", 1))
        Dim templist As Integer
        Dim selectX As Integer
        Dim selectY As Integer
        ' New units from every block are raised at this selected hex.
        selectX = game.SelectX
        selectY = game.SelectY

        Dim ShqPercentageMod As Integer
        Dim percentInShq As Integer
        Dim temppercentage As Integer
        Dim Qual2 As Integer
        Dim Qual3 As Integer
        Dim Qual4 As Integer
        Dim Qual5 As Integer
        ' ShqPercentageMod is clamped to be non-negative. percentInShq and temppercentage only
        ' matter in the scaling step of the purchase block.
        ShqPercentageMod = Val(CheckUDSKey("TABSHQPERCENTAGE", "", 0, 0))
        percentInShq = Val(CheckUDSKey("PERCENTINSHQ", "", 0, 0))
        temppercentage = Val(CheckUDSKey("ITEMPERCENT", "", 0, 0))
        If ShqPercentageMod < 0 Then ShqPercentageMod = 0

        ' Only whether each quality tab is zero matters below. A zero tab makes the purchase block
        ' force the matching value to 10.
        Qual2 = Val(CheckUDSKey("TABQUALITY2", "", 0, 0))
        If Qual2 < 0 Then Qual2 = 0
        Qual3 = Val(CheckUDSKey("TABQUALITY3", "", 0, 0))
        If Qual3 < 0 Then Qual3 = 0
        Qual4 = Val(CheckUDSKey("TABQUALITY4", "", 0, 0))
        If Qual4 < 0 Then Qual4 = 0
        Qual5 = Val(CheckUDSKey("TABQUALITY5", "", 0, 0))
        If Qual5 < 0 Then Qual5 = 0

        ' VB array bounds are inclusive, so each array has counter + 1 slots, indexed 0 to
        ' counter.
        Dim Tqualities(game.Data.SFTypeCounter) As Integer
        Dim replacementqualities(game.Data.SFTypeCounter) As Integer
        Dim peoplequals(game.Data.PeopleCounter) As Integer
        Dim possibleSOFupgradeattl As New SimpleList
        Dim possibleSOFupgradeRep As New SimpleList
        Dim possibleSOFupgradePeople As New SimpleList

#Region "Filling variables"

        Dim tempcounter As Integer = 0
        ' Scans every pending UDS input. A key can fill more than one of the three tables if it
        ' contains more than one of the searched words.
        For cP As Integer = 0 To game.EditObj.UDSinputCounter
            ' The index is the text after the six-letter prefix. For example, key "CONSTR12" with
            ' value "3" sets Tqualities(12) = 3 and adds 12 to the attl upgrade list. Values of
            ' zero or below are ignored.
            If InStr(game.EditObj.UDSinputKey(cP), "CONSTR") > 0 And CInt(Val(game.EditObj.UDSinputValue(cP))) > 0 Then
                tempcounter = Val(Mid(game.EditObj.UDSinputKey(cP), 7))
                Tqualities(tempcounter) = Val(game.EditObj.UDSinputValue(cP))
                possibleSOFupgradeattl.Add(tempcounter, 1, 0, 0, 0, 0, 0, True, False)
            End If
            ' The prefix here has four letters, so Mid starts at 5. For example, "REPL7" with
            ' value "2" gives replacementqualities(7) = 2 and adds 7 to the Rep list.
            If InStr(game.EditObj.UDSinputKey(cP), "REPL") > 0 And CInt(Val(game.EditObj.UDSinputValue(cP))) > 0 Then
                tempcounter = Val(Mid(game.EditObj.UDSinputKey(cP), 5))
                replacementqualities(tempcounter) = Val(game.EditObj.UDSinputValue(cP))
                possibleSOFupgradeRep.Add(tempcounter, 1, 0, 0, 0, 0, 0, True, False)
            End If

            ' Like CONSTR, the prefix has six letters: "PEOPLE3" with value "1" gives
            ' peoplequals(3) = 1.
            If InStr(game.EditObj.UDSinputKey(cP), "PEOPLE") > 0 And CInt(Val(game.EditObj.UDSinputValue(cP))) > 0 Then
                tempcounter = Val(Mid(game.EditObj.UDSinputKey(cP), 7))
                peoplequals(tempcounter) = Val(game.EditObj.UDSinputValue(cP))
                possibleSOFupgradePeople.Add(tempcounter, 1, 0, 0, 0, 0, 0, True, False)
            End If

        Next
#End Region
        IO_AddClear()
        ' Column 6 of the zone's row in the location list holds a location ID, which
        ' GetLocationByID converts to a LocObj index. That location's HQ is the fallback parent
        ' for the air HQ, forward HQ and high command units.
        Dim tzone As Integer = Val(game.Data.StringListObj(stringlist).GetData(0, zone, 6))
        Dim tzone2 As Integer = Val(game.Data.StringListObj(stringlist).GetData(0, zone, 8))
        locid = game.HandyFunctionsObj.GetLocationByID(tzone)
        Dim unit As Integer = game.Data.LocObj(locid).HQ

#Region "Battle Check: Is the target hex part of the movement radius of the friendly HQ"
        ' Copies TempValue(0) before the prediction. The loop at the end of the method writes this
        ' copy back, so the layer leaves this method as it came in.
        Dim tempmap As New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                tempmap.Value(x, y) = game.EditObj.TempValue(0).Value(x, y)
            Next
        Next
        ' The prediction runs from the position and map of the zone HQ unit, before any unit is
        ' raised.
        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y, game.Data.UnitObj(unit).Map, -1, False, False, False, 0, 999, False, False, False, -1)
#End Region

#Region "Actual part of OOB purchase"
        Dim NeededSR As Integer
        Dim tempunitcost As Integer
        If choice > 0 Then
            ' The cost is column 8 of the blueprint row keyed by choice, and it is deducted before
            ' the units are raised.
            tempunitcost = Val(game.Data.StringListObj(stringlist11).GetData(0, choice, 8))
            game.Data.RegimeObj(game.Data.Turn).ResPts -= tempunitcost

            ' Records the historical unit count before raising, so the loop below visits only
            ' entries created by this purchase. For example, 50 before and 53 after visits 51 to
            ' 53.
            NeededSR = game.Data.HistoricalUnitCounter
            ' Scales the SHQ percentage by the item percentage. For example, 40 with ITEMPERCENT
            ' 50 gives Floor(2000 / 100) = 20. At 100 or more, or when PERCENTINSHQ is not
            ' positive, the value stays as it is.
            If percentInShq > 0 AndAlso temppercentage < 100 Then ShqPercentageMod = Math.Floor((ShqPercentageMod * temppercentage) / 100)
            Helper_RaiseOOB(choice, regimeid, zone, selectX, selectY, False, -1, -1, -1, False, possibleSOFupgradeRep, possibleSOFupgradeattl, possibleSOFupgradePeople, ShqPercentageMod, 5, 0)
            For nmb As Integer = NeededSR + 1 To game.Data.HistoricalUnitCounter
                If game.Data.HistoricalUnitObj(nmb).Model = False Then ' only benefit from the quality bonus when adding a historical unit and not a model
                    templist += game.HandyFunctionsObj.GetUnitWeight(game.HandyFunctionsObj.GetUnitByHistorical(nmb), False, False)
                    ' Each quality tab left at zero sets its matching value, 42 to 45, to 10. A
                    ' non-zero tab keeps whatever Helper_RaiseOOB assigned.
                    If Qual2 = 0 Then game.Data.HistoricalUnitObj(nmb).SetHisVarValue(42, 10)
                    If Qual3 = 0 Then game.Data.HistoricalUnitObj(nmb).SetHisVarValue(43, 10)
                    If Qual4 = 0 Then game.Data.HistoricalUnitObj(nmb).SetHisVarValue(44, 10)
                    If Qual5 = 0 Then game.Data.HistoricalUnitObj(nmb).SetHisVarValue(45, 10)
                End If

            Next


        End If

        ' The choice value itself is the resource cost deducted.
        If choice2 > 0 Then
            Helper_AddShq(Game.Data.Turn, selectX, selectY)
            game.Data.RegimeObj(game.Data.Turn).ResPts -= choice2

        End If

        ' As with the staff HQ, the choice value is the cost.
        If choice5 > 0 Then
            Helper_AddAirOHQ(game.Data.Turn, selectX, selectY)
            game.Data.RegimeObj(game.Data.Turn).ResPts -= choice5
            ' Treats the unit at index UnitCounter, the last unit, as the new air HQ and puts it
            ' under the zone's HQ.
            game.Data.UnitObj(game.Data.UnitCounter).HQ = unit
        End If
#End Region


#Region "Fortress upgrade"
        If choice3 > 0 Then
            Dim x, y As Integer
            ' The choice packs two numbers as x * 10000 + y. For example, 120045 gives x =
            ' Int(12.0045) = 12, which is a unit index, and y = 120045 - 120000 = 45, which is
            ' passed as the seventh argument of Helper_RaiseOOB.
            x = Int((choice3) / 10000)
            y = choice3 - x * 10000
            Dim cX, cY As Integer
            cX = x
            cY = y
            Dim temptype As Integer = game.Data.UnitObj(cX).Historical
            ' Values 1 and 3 of the source unit's historical entry give the ID and base type to
            ' raise.
            Dim newId As Integer = game.Data.HistoricalUnitObj(temptype).GiveHisVarValue(1)
            Dim baseType As Integer = game.Data.HistoricalUnitObj(temptype).GiveHisVarValue(3)

            Helper_RaiseOOB(newId, regimeid, zone, selectX, selectY, False, cY, baseType, -1, False, Nothing, Nothing, Nothing, 100, 5, 0)

            Dim tempsavedhq As Integer
            ' Scans from the highest index down and changes only the first unit found with PreDef
            ' -1. That unit goes under the source unit cX and takes cX's values 42 to 45.
            For n As Integer = game.Data.UnitCounter To 0 Step -1
                If game.Data.UnitObj(n).PreDef = -1 Then
                    game.Data.UnitObj(n).HQ = cX
                    tempsavedhq = game.Data.UnitObj(cX).Historical
                    For eb As Integer = 42 To 45
                        game.Data.HistoricalUnitObj(game.Data.UnitObj(n).Historical).SetHisVarValue(eb, game.Data.HistoricalUnitObj(tempsavedhq).GiveHisVarValue(eb))
                    Next
                    n = -999
                    Exit For
                End If
            Next

        End If
#End Region

#Region "HQ Move"
        ' This follows the fortress upgrade path, but passes fresh empty lists and a percentage of
        ' 0 instead of Nothing and 100.
        If choice3b > 0 Then
            Dim x, y As Integer
            x = Int((choice3b) / 10000)
            y = choice3b - x * 10000
            Dim cX, cY As Integer
            cX = x
            cY = y
            Dim temptype As Integer = game.Data.UnitObj(cX).Historical
            Dim newId As Integer = game.Data.HistoricalUnitObj(temptype).GiveHisVarValue(1)
            Dim baseType As Integer = game.Data.HistoricalUnitObj(temptype).GiveHisVarValue(3)

            Dim possibleSOFupgradeattl2 As New SimpleList
            Dim possibleSOFupgradeRep2 As New SimpleList
            Dim possibleSOFupgradePeople2 As New SimpleList
            Helper_RaiseOOB(newId, regimeid, zone, selectX, selectY, False, cY, baseType, -1, False, possibleSOFupgradeattl2, possibleSOFupgradeRep2, possibleSOFupgradePeople2, 0, 5, 0)

            Dim tempsavedhq As Integer
            ' The same backward scan: the highest-indexed unit with PreDef -1 is placed under cX
            ' and takes cX's values 42 to 45.
            For n As Integer = game.Data.UnitCounter To 0 Step -1
                If game.Data.UnitObj(n).PreDef = -1 Then
                    game.Data.UnitObj(n).HQ = cX
                    tempsavedhq = game.Data.UnitObj(cX).Historical
                    For eb As Integer = 42 To 45
                        game.Data.HistoricalUnitObj(game.Data.UnitObj(n).Historical).SetHisVarValue(eb, game.Data.HistoricalUnitObj(tempsavedhq).GiveHisVarValue(eb))
                    Next
                    n = -999
                    Exit For
                End If
            Next

        End If
#End Region


#Region "Forward HQ context"
        If choice4 > 0 Then 'Adding forward HQ
            Dim x, y As Integer
            x = Int((choice4) / 10000)
            y = choice4 - x * 10000
            Dim cX, cY As Integer
            cX = x
            cY = y
            Dim temptype As Integer = game.Data.UnitObj(cX).Historical
            Dim newId As Integer = game.Data.HistoricalUnitObj(temptype).GiveHisVarValue(1)
            Dim baseType As Integer = game.Data.HistoricalUnitObj(temptype).GiveHisVarValue(3)

            Helper_RaiseOOB(newId, regimeid, zone, selectX, selectY, False, cY, baseType, -1, False, Nothing, Nothing, Nothing, 100, 5, 0)

            ' Takes the unit at UnitCounter - 1 as the new HQ. An HQ of -1 marks it as not yet
            ' linked, so the loop can give it the HQ of the first matching unit it finds.
            game.Data.UnitObj(game.Data.UnitCounter - 1).HQ = -1 'will receive unit

            For n As Integer = 0 To game.Data.UnitCounter
                ' Matches non-HQ, PreDef -1 units of the current regime whose values 1 and 3 equal
                ' those of the source. Every match is moved under the new HQ and copies its values
                ' 42 to 45 onto it, so the last match's values remain.
                If game.Data.UnitObj(n).Regime = game.Data.Turn AndAlso (game.Data.UnitObj(n).IsHQ = False And game.Data.UnitObj(n).PreDef = -1) Then
                    Dim nOldType As Integer = game.Data.UnitObj(n).Historical
                    Dim nId As Integer = game.Data.HistoricalUnitObj(nOldType).GiveHisVarValue(1)
                    Dim nBaseType As Integer = game.Data.HistoricalUnitObj(nOldType).GiveHisVarValue(3)
                    If nId = newId And nBaseType = baseType Then
                        If game.Data.UnitObj(n).HQ > -1 AndAlso game.Data.UnitObj(game.Data.UnitCounter - 1).HQ = -1 Then game.Data.UnitObj(game.Data.UnitCounter - 1).HQ = game.Data.UnitObj(n).HQ
                        Dim nHistorical As Integer = game.Data.UnitObj(n).Historical
                        For eb As Integer = 42 To 45
                            game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitCounter - 1).Historical).SetHisVarValue(eb, game.Data.HistoricalUnitObj(nHistorical).GiveHisVarValue(eb))
                        Next
                        game.Data.UnitObj(n).HQ = game.Data.UnitCounter - 1
                    End If
                End If
            Next

            ' If no match had an HQ, the new HQ falls back to the zone HQ.
            If game.Data.UnitObj(game.Data.UnitCounter - 1).HQ = -1 Then game.Data.UnitObj(game.Data.UnitCounter - 1).HQ = unit

        End If
#End Region


#Region "High Command context"
        ' This repeats the forward HQ logic, but the raise call gets fresh empty lists and a
        ' percentage of 0.
        If choice4b > 0 Then 'Adding High Command HQ
            Dim x, y As Integer
            x = Int((choice4b) / 10000)
            y = choice4b - x * 10000
            Dim cX, cY As Integer
            cX = x
            cY = y
            Dim temptype As Integer = game.Data.UnitObj(cX).Historical
            Dim newId As Integer = game.Data.HistoricalUnitObj(temptype).GiveHisVarValue(1)
            Dim baseType As Integer = game.Data.HistoricalUnitObj(temptype).GiveHisVarValue(3)

            Dim possibleSOFupgradeattl2 As New SimpleList
            Dim possibleSOFupgradeRep2 As New SimpleList
            Dim possibleSOFupgradePeople2 As New SimpleList
            Helper_RaiseOOB(newId, regimeid, zone, selectX, selectY, False, cY, baseType, -1, False, possibleSOFupgradeattl2, possibleSOFupgradeRep2, possibleSOFupgradePeople2, 0, 5, 0)

            ' The same -1 marker as in the forward HQ block, filled by the first match that has an
            ' HQ.
            game.Data.UnitObj(game.Data.UnitCounter - 1).HQ = -1 'will receive unit

            For n As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(n).Regime = game.Data.Turn AndAlso (game.Data.UnitObj(n).IsHQ = False And game.Data.UnitObj(n).PreDef = -1) Then
                    Dim nOldType As Integer = game.Data.UnitObj(n).Historical
                    Dim nId As Integer = game.Data.HistoricalUnitObj(nOldType).GiveHisVarValue(1)
                    Dim nBaseType As Integer = game.Data.HistoricalUnitObj(nOldType).GiveHisVarValue(3)
                    If nId = newId And nBaseType = baseType Then
                        If game.Data.UnitObj(n).HQ > -1 AndAlso game.Data.UnitObj(game.Data.UnitCounter - 1).HQ = -1 Then game.Data.UnitObj(game.Data.UnitCounter - 1).HQ = game.Data.UnitObj(n).HQ
                        Dim nHistorical As Integer = game.Data.UnitObj(n).Historical
                        For eb As Integer = 42 To 45
                            game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitCounter - 1).Historical).SetHisVarValue(eb, game.Data.HistoricalUnitObj(nHistorical).GiveHisVarValue(eb))
                        Next
                        game.Data.UnitObj(n).HQ = game.Data.UnitCounter - 1
                    End If
                End If
            Next

            ' Without a matching unit that has an HQ, the new unit goes under the zone HQ.
            If game.Data.UnitObj(game.Data.UnitCounter - 1).HQ = -1 Then game.Data.UnitObj(game.Data.UnitCounter - 1).HQ = unit

        End If
#End Region

        ' Marks all UDS inputs as consumed, so a later commit does not reapply these choices.
        game.EditObj.UDSinputCounter = -1


        ' Restores the TempValue(0) layer saved before the move prediction.
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                game.EditObj.TempValue(0).Value(x, y) = tempmap.Value(x, y)
            Next
        Next

    End Sub
    ''' <summary>
    ''' Works on game.EditObj.UnitSelected. Each positive key among CHOICE to CHOICE5 runs its own
    ''' block, and ALLINZONE widens the reattach step to the whole zone.
    ''' </summary>
    Public Sub Hardcoded_Gui_OobDetail_Commence(feedback As Integer)
        Dim temp As String = "SE_Data"
        Dim choice As Integer
        Dim choice2 As Integer
        Dim choice3 As Integer
        Dim choice4 As Integer
        Dim choice5 As Integer
        Dim choicegoverall As Integer

        Dim stringlistid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim id As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim listpn As Integer = game.HandyFunctionsObj.GetStringListByID(id)

        Dim stringlist As Integer
        Dim stringlist67 As Integer
        Dim stringlist2 As Integer
        Dim stringlist3 As Integer
        Dim stringlist4 As Integer
        Dim stringlist9 As Integer
        Dim stringlist10 As Integer
        Dim stringlist11 As Integer
        Dim stringlist12 As Integer
        Dim stringlist13 As Integer
        Dim stringlist14 As Integer
        Dim stringlist15 As Integer
        Dim stringlist16 As Integer

        ' Of these lists, only stringlist (location ID by zone) and stringlist11 (unit cost) are
        ' read in this method.
        stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 123, 0, 0)) ' SE_Locations.csv ' this is the complete setting 
        stringlist14 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 160, 0, 0)) ' SE_History_Level_3.csv
        stringlist2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 148, 0, 0)) ' SG_Gui.csv
        stringlist3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 144, 0, 0)) ' SE_Technology_types.csv
        stringlist4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 149, 0, 0)) ' SG_Unit_Types.csv
        stringlist67 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 166, 0, 0)) ' SE_Present_Basic.csv
        stringlist9 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 225, 0, 0)) ' SE_History_UnitDescriptions.csv
        stringlist12 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 228, 0, 0))
        stringlist11 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 236, 0, 0)) ' SE_UnitBlueprints.csv
        stringlist13 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 238, 0, 0))
        stringlist16 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 237, 0, 0))
        stringlist10 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 239, 0, 0))
        stringlist15 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 240, 0, 0))

        Dim regimeid As Integer
        regimeid = game.Data.RegimeObj(game.Data.Turn).id
        choice = Val(CheckUDSKey("CHOICE", "", 0, 0))
        choice2 = Val(CheckUDSKey("CHOICE2", "", 0, 0))
        choice3 = Val(CheckUDSKey("CHOICE3", "", 0, 0))
        choice4 = Val(CheckUDSKey("CHOICE4", "", 0, 0))
        choice5 = Val(CheckUDSKey("CHOICE5", "", 0, 0))
        choicegoverall = Val(CheckUDSKey("ALLINZONE", "", 0, 0))

        Dim zone As Integer = Val(game.Data.StringListObj(listpn).GetData(0, "ZONE", 1))
        Dim zoneX As Integer = Val(game.Data.StringListObj(listpn).GetData(0, "X", 1))
        Dim zoneY As Integer = Val(game.Data.StringListObj(listpn).GetData(0, "Y", 1))

        IO_AddClear()

        'This part is to handle existing unit upgrades

        Dim unit As Integer = game.EditObj.UnitSelected
        Dim bldrx As Integer
        Dim newId As Integer
        Dim baseType As Integer
        Dim backwards As Boolean = False

        ' The selected unit must be a valid index with a historical entry, because its Historical
        ' is looked up directly.
        Dim oldType As Integer = game.Data.UnitObj(unit).Historical
        baseType = game.Data.HistoricalUnitObj(oldType).GiveHisVarValue(3)
        newId = game.Data.HistoricalUnitObj(oldType).GiveHisVarValue(1)
        ' A positive value 11 sets backwards, which together with ALLINZONE enables the zone-wide
        ' reattach below.
        bldrx = game.Data.HistoricalUnitObj(oldType).GiveHisVarValue(11)
        If bldrx > 0 Then backwards = True

        newId = game.Data.HistoricalUnitObj(oldType).GiveHisVarValue(1)

        Dim childunit As Integer 'This part is to handle attachment of hq
        Dim result As Integer
        ' The choice is the index of the new parent HQ, and the selected unit is attached to it
        ' first.
        If choice > 0 Then
            childunit = choice
            game.Data.UnitObj(unit).HQ = childunit
            Dim oldbaseType As Integer = game.Data.UnitObj(unit).Historical
            Dim cbaseType As Integer = game.Data.UnitObj(childunit).Historical
            ' If the selected unit is an OHQ, it and each unit whose HQ is the selected unit lose
            ' 15% readiness on every subformation. For example, 80 becomes 68.
            If game.Data.HistoricalUnitObj(oldbaseType).Type = tHistUnitType.OHQ Then
                For x As Integer = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(x).HQ = unit Or x = unit Then
                        For n As Integer = 0 To game.Data.UnitObj(x).SFCount
                            Dim sf5 As Integer = game.Data.UnitObj(x).SFList(n)
                            game.Data.SFObj(sf5).Rdn = game.Data.SFObj(sf5).Rdn * 0.85
                        Next
                    End If
                Next
            ElseIf game.Data.HistoricalUnitObj(oldbaseType).Type < tHistUnitType.OHQ Then
                For n As Integer = 0 To game.Data.UnitObj(unit).SFCount
                    Dim sf5 As Integer = game.Data.UnitObj(unit).SFList(n)
                    game.Data.SFObj(sf5).Rdn = game.Data.SFObj(sf5).Rdn * 0.7
                Next

                If backwards And choicegoverall > 0 Then
                    Dim thex As Integer
                    ' The "Zones" library variable gives the zone number stored on each hex. zone5
                    ' is the zone of the selected unit's hex.
                    Dim zoneName As Integer = game.Data.FindLibVar("Zones", temp)
                    Dim zone5 As Integer = game.Data.MapObj(0).HexObj(game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y).GetHexLibVarValue(zoneName)
                    For u As Integer = 0 To game.Data.UnitCounter
                        ' Candidates have a historical entry, belong to the current regime and are
                        ' not already under childunit. The selected unit itself is excluded
                        ' because its HQ was set to childunit above.
                        If game.Data.UnitObj(u).Historical > -1 And game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).HQ <> childunit Then
                            Dim tempID As Integer = game.Data.UnitObj(u).Historical
                            Dim tempbldrx As Integer = game.Data.HistoricalUnitObj(tempID).GiveHisVarValue(11)
                            If tempbldrx > 0 Then
                                thex = game.Data.MapObj(0).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).GetHexLibVarValue(zoneName)
                                If thex = zone5 Then
                                    Dim correctunittomove As Boolean = False
                                    ' A candidate moves only if both units have at least one
                                    ' subformation and the people of their first subformations
                                    ' share the same tv0.
                                    If game.Data.UnitObj(u).SFCount > -1 And game.Data.UnitObj(unit).SFCount > -1 Then
                                        Dim sf5 As Integer = game.Data.UnitObj(u).SFList(0)
                                        Dim sfunit As Integer = game.Data.UnitObj(unit).SFList(0)
                                        Dim sfpeople As Integer = game.Data.SFObj(sf5).People
                                        Dim unitpeople As Integer = game.Data.SFObj(sfunit).People
                                        If game.Data.PeopleObj(sfpeople).tv0 = game.Data.PeopleObj(unitpeople).tv0 Then
                                            correctunittomove = True
                                        End If
                                    End If

                                    If correctunittomove Then
                                        game.Data.UnitObj(u).HQ = childunit
                                        For n As Integer = 0 To game.Data.UnitObj(u).SFCount
                                            Dim sf5 As Integer = game.Data.UnitObj(u).SFList(n)
                                            ' Each moved unit takes the same 15% readiness loss as
                                            ' subordinates of an OHQ.
                                            game.Data.SFObj(sf5).Rdn = game.Data.SFObj(sf5).Rdn * 0.85
                                        Next
                                    End If
                                End If

                            End If
                        End If
                    Next
                End If

            End If
        End If


        If choice2 > 0 Then
            childunit = choice2

            ' Both upgrade choices pass the selected unit's ID and base type along with the chosen
            ' blueprint row.
            Helper_UpgradeOrDowngradeOOB(baseType, newId, regimeid, childunit)

            result = Val(game.Data.StringListObj(stringlist11).GetData(0, childunit, 8))
            ' This option costs half the blueprint cost, rounded up. For example, 7 becomes
            ' Ceiling(3.5) = 4.
            result = Math.Ceiling(result / 2)
            game.Data.RegimeObj(game.Data.Turn).ResPts -= result
        End If


        If choice3 > 0 Then
            childunit = choice3

            Helper_UpgradeOrDowngradeOOB(baseType, newId, regimeid, childunit)

            result = Val(game.Data.StringListObj(stringlist11).GetData(0, childunit, 8))
            ' This option costs a third, rounded up. For example, 7 becomes Ceiling(2.33) = 3.
            result = Math.Ceiling(result / 3)
            game.Data.RegimeObj(game.Data.Turn).ResPts -= result
        End If


        If choice4 > 0 Then 'Delete SOF

            ' Sets the replacement percentage to 0 for every unit under choice4 and for choice4
            ' itself.
            For n As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(n).HQ = choice4 Then game.Data.UnitObj(n).SOReplacementPercent = 0
            Next

            game.Data.UnitObj(choice4).SOReplacementPercent = 0

            ' Removal depends on the selected unit's historical type, not on the type of choice4.
            If game.Data.HistoricalUnitObj(oldType).Type = tHistUnitType.SHQ Then

                Dim characterID2 As Integer = Helper_GetCharacterId(game.Data.RegimeObj(game.Data.Turn).id, 4, game.Data.HistoricalUnitObj(oldType).ID, -1, -1)
                If characterID2 > 0 Then
                    Dim prestigestringlist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 196, 0, 0))
                    Dim characterPrestige As Integer = Helper_Get_Job_Prestige(4, characterID2, -1)
                    ' Column 20 is read before the other writes and written back with the same
                    ' value. Column 21 is stamped with the current round.
                    Dim currentprestige As Integer = Val(game.Data.StringListObj(prestigestringlist).GetData(0, characterID2, 20))
                    game.Data.StringListObj(prestigestringlist).SetData(0, characterID2, 6, 1, False)
                    game.Data.StringListObj(prestigestringlist).SetData(0, characterID2, 7, 0, False)
                    game.Data.StringListObj(prestigestringlist).SetData(0, characterID2, 10, characterPrestige, False)
                    game.Data.StringListObj(prestigestringlist).SetData(0, characterID2, 11, 1, False)
                    game.Data.StringListObj(prestigestringlist).SetData(0, characterID2, 30, characterPrestige, False)

                    game.Data.StringListObj(prestigestringlist).SetData(0, characterID2, 21, game.Data.Round, False)
                    game.Data.StringListObj(prestigestringlist).SetData(0, characterID2, 20, currentprestige, False)
                End If
                Dim zoneVarId As Integer
                zoneVarId = game.Data.FindLibVar("Zones", "SE_Data")
                ' The zone of the hex holding choice4 gives a location ID from column 6 of the
                ' location list. A value of -1 or below skips the transfer of items.
                Dim thiszone As Integer = game.Data.MapObj(0).HexObj(game.Data.UnitObj(choice4).X, game.Data.UnitObj(choice4).Y).GetHexLibVarValue(zoneVarId)
                Dim locationID As Integer = Val(game.Data.StringListObj(stringlist).GetData(0, thiszone, 6))
                If locationID > -1 Then
                    Dim cLoc As Integer = game.HandyFunctionsObj.GetLocationByID(locationID)
                    ' Adds the unit's items to the location while choice4 still indexes the unit,
                    ' before RemoveUnit runs.
                    game.Data.LocObj(cLoc).items.list.AddWeight(game.Data.UnitObj(choice4).items.list)
                End If
                game.Data.RemoveUnit(choice4, Nothing, False)
                ' Clears editor references that could still point at the removed index.
                If choice4 = game.EditObj.OldUnit Then
                    game.EditObj.OldUnit = -1
                End If
                game.EditObj.UnitSelected = -1
                game.EditObj.OrderUnit = -1
            End If

        End If


        If choice5 > 0 Then 'Replace SOF
            ' Sets the replacement percentage to 100 for every unit under choice5 and for choice5
            ' itself, the opposite of the choice4 block.
            For n As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(n).HQ = choice5 Then game.Data.UnitObj(n).SOReplacementPercent = 100
            Next
            game.Data.UnitObj(choice5).SOReplacementPercent = 100
        End If


        ' Marks the inputs as consumed, as the purchase handler does.
        game.EditObj.UDSinputCounter = -1
        game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
    End Sub

End Class
