' Builds the first popup screen for ordering replacement troops, either for every unit in an HQ
' chain (SHQNR set) or for one unit (UNR set), with its inputs read from UDS keys. It first
' collects the reinforcement types the units want and works out the supplying HQ. When a single
' unit stands away from that HQ, it runs two movement predictions to pick a pickup hex and to
' measure the logistical points and air-bridge limits. The selected row of a data string list
' fixes the troop type, and that type's per-step item costs are checked against the HQ inventory
' to cap the quantity. The screen then shows these limits, a cost table, a quantity slider and
' Produce/Back buttons, and writes hidden fields back under the keys it read.
Partial Public Class EventRelatedClass

    Public Sub Hardcoded_Gui_ReplacementTroops_Step1(ByVal feedback As Integer)
        Dim SEData As String = "SE_Data"
        Dim tmpQty As Integer
        Dim tmpQty2 As Integer
        Dim tmpQty3 As Integer
        Dim tmpStr As String
        Dim i As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer
        Dim i6 As Integer
        Dim i7 As Integer
        Dim i8 As Integer
        Dim arraycount As Integer
        Dim itemslist3 As SimpleList

        Dim tmpString As Integer
        Dim tmpString2 As Integer
        Dim tmpString3 As Integer
        Dim tmpString4 As Integer
        Dim tmpString5 As Integer
        Dim tmpString6 As Integer
        Dim tmpString7 As Integer
        Dim tmpString8 As Integer
        Dim tmpString9 As Integer
        Dim tmpString10 As Integer
        Dim tmpString11 As Integer

        ' The list behind SE_Present entry 165 supplies the X and Y values that are compared with
        ' the supplying HQ's hex further down.
        Dim tmpString50 As Integer = CheckStringlistID("SE_IO", 158)
        Dim tmpString51 As Integer = CheckStringlistID("SE_Present", 165)
        Dim tmpString52 As Integer = game.HandyFunctionsObj.GetStringListByID(tmpString51)

        ' Each lookup turns a library string-list reference into a list index. tmpString7 holds
        ' the rows keyed by CHOICE, and tmpString6 maps column 1 of such a row to a value in its
        ' column 9.
        tmpString = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEData, 123))
        tmpString9 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEData, 160))
        tmpString2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEData, 148))
        tmpString3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEData, 144))
        tmpString4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEData, 149))
        tmpString5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEData, 166))
        tmpString6 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEData, 225))
        tmpString7 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEData, 228))

        Dim PRegID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        ' Val yields 0 for a non-numeric key value, so CHOICE and SLIDER1 fall back to zero.
        Dim SelectedChoice As Integer = Val(CheckUDSKey("CHOICE"))
        Dim tmpSliderValue As Integer = Val(CheckUDSKey("SLIDER1"))

        Dim tmpAirBridgeMode As Integer = Val(CheckUDSKey("AIRBRIDGE_MODE"))
        ' Negative modes are clamped to 0. Only mode 1 switches on the air-bridge flag of the
        ' HQ-side move prediction below.
        If tmpAirBridgeMode < 0 Then tmpAirBridgeMode = 0
        '0=no use
        '1=use in 1 move 

        Dim SHQNr As Integer = Val(CheckUDSKey("SHQNR"))
        Dim UNR As Integer = Val(CheckUDSKey("UNR"))
        Dim itemlist As New SimpleList
        Dim itemslist As New SimpleList
        Dim itemslist2 As New SimpleList
        ' SHQ mode. The wanted list takes tempRequestItems from each unit of the current regime
        ' that has PreDef -1, lies in the HQ chain of SHQNr and has historical var 11 below 1.
        ' LIS_UnitAutoReinforceSetTempLists is run for SHQNr before these lists are read.
        If SHQNr > -1 Then
            'MAKE LIST WANTED ITEMS
            Call game.ProcessingObj.LIS_UnitAutoReinforceSetTempLists(SHQNr, False)
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                    If game.HandyFunctionsObj.IsUnitInHQChain(i, SHQNr) = True Then
                        i2 = game.Data.UnitObj(i).Historical
                        If game.Data.HistoricalUnitObj(i2).GiveHisVarValue(11) < 1 Then
                            itemlist.AddWeight(game.Data.UnitObj(i).tempRequestItems)
                        End If
                    End If
                End If
            Next
            'MAKE LIST AVAILABLE ITEMS
            For i = 0 To game.Data.UnitObj(SHQNr).SFCount
                ' Only subformations whose type has a reinforcement type and whose quantity is
                ' positive add to the available list, keyed by that reinforcement type.
                i2 = game.Data.UnitObj(SHQNr).SFList(i)
                i3 = game.Data.SFObj(i2).Type
                i7 = game.Data.SFTypeObj(i3).ReinforcementType
                i6 = game.Data.SFObj(i2).Qty
                If i7 > -1 And i6 > 0 Then
                    itemslist.AddWeight(i7, i6)
                End If
            Next
        Else
            ' Single-unit mode is reached only when SHQNr is negative, and the wanted list is that
            ' unit's own request list.
            If UNR > -1 Then
                '1 Unit 1 TYPE RECRUITMENT
                'MAKE LIST WANTED ITEMS
                Call game.ProcessingObj.LIS_UnitAutoReinforceSetTempLists(UNR, False)
                itemlist.AddWeight(game.Data.UnitObj(UNR).tempRequestItems)
                'MAKE LIST AVAILABLE ITEMS
                For i = 0 To game.Data.UnitObj(UNR).SFCount
                    i2 = game.Data.UnitObj(UNR).SFList(i)
                    i3 = game.Data.SFObj(i2).Type
                    i7 = game.Data.SFTypeObj(i3).ReinforcementType
                    i6 = game.Data.SFObj(i2).Qty
                    If i7 > -1 And i6 > 0 Then
                        itemslist2.AddWeight(i7, i6)
                    End If
                Next
            End If
        End If

        'in case of UNR the SHQ is the HQ (or its HQ) of the Unit, else it is SHQNR
        Dim SHQ As Integer = -1
        ' The supplying HQ is the unit's HQ's own HQ when one exists, otherwise its direct HQ, so
        ' at most two levels are climbed. Without UNR, SHQ is simply SHQNr.
        If UNR > -1 Then
            If game.Data.UnitObj(UNR).HQ > -1 Then
                SHQ = game.Data.UnitObj(UNR).HQ
                If game.Data.UnitObj(SHQ).HQ > -1 Then
                    SHQ = game.Data.UnitObj(SHQ).HQ
                End If
            End If
        Else
            SHQ = SHQNr
        End If

        Dim SHQCurLoc As Integer = -1
        ' Row 0 of that list gives X and Y; they only matter when they equal the supplying HQ's
        ' current hex.
        Dim SHQNewX As Integer = Val(game.Data.StringListObj(tmpString52).GetData(0, "X", 1))
        Dim SHQNewY As Integer = Val(game.Data.StringListObj(tmpString52).GetData(0, "Y", 1))
        Dim AdditionalLogiPoints As Integer = 0
        Dim SHQMove As Boolean = False

        Dim tmpAirBridgeMaxTransportSize As Integer = 0 'used when Unit and SHQ are not in the same Hex for air transport
        Dim tmpAirBridgeRisk As Integer = 0 'used when Unit and SHQ are not in the same Hex for air transport 

        Dim tmpTemp As Integer
        Dim tmpValueBonus As Integer
        Dim tmpResult As Integer

        Dim tmpCoord As Coordinate

        If UNR > -1 Then
            ' The unit and the supplying HQ are in different hexes. The shared EditObj
            ' TempValue/TempCameFrom matrices of map 0 are copied aside first because both
            ' predictions below overwrite them, and they are copied back at the end of this block.
            If game.Data.UnitObj(UNR).X <> game.Data.UnitObj(SHQ).X Or game.Data.UnitObj(UNR).Y <> game.Data.UnitObj(SHQ).Y Then
                'most likely due to air bridge
                SHQMove = True
                Dim tmpTempValue As New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                Dim tmpCameFrom As New MapMatrix2Coordinate(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                For i = 0 To game.Data.MapObj(0).MapWidth
                    For i2 = 0 To game.Data.MapObj(0).MapHeight
                        tmpTempValue.Value(i, i2) = game.EditObj.TempValue(0).Value(i, i2)
                        tmpCameFrom.Value(i, i2) = game.EditObj.TempCameFrom(0).Value(i, i2)
                    Next
                Next

                ' Historical vars 71 and 72 drive the unit-side prediction: i6 is passed right
                ' after the turn and i5*2 as the fourth argument, and i5 is also the value limit
                ' for candidate pickup hexes.
                i2 = game.Data.UnitObj(UNR).Historical
                Dim tmpList As New CoordList
                i5 = game.Data.HistoricalUnitObj(i2).GiveHisVarValue(71)
                i6 = game.Data.HistoricalUnitObj(i2).GiveHisVarValue(72)

                Call game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, i6, 0, i5 * 2, game.Data.UnitObj(UNR).X, game.Data.UnitObj(UNR).Y, game.Data.UnitObj(UNR).Map, False, True, False, True, False, True, True, False, False, False)
                ' The unit's own hex is always a candidate, with value 100.
                tmpList.AddCoord(game.Data.UnitObj(UNR).X, game.Data.UnitObj(UNR).Y, 0, 0, 100)
                For i6 = 0 To game.Data.MapObj(0).MapWidth
                    For i7 = 0 To game.Data.MapObj(0).MapHeight
                        ' Each hex with a positive predicted value no higher than i5 becomes a
                        ' candidate. Because tmpResult comes from i, which is 0 here, the bonus is
                        ' 100 whenever i5 is not negative. The other branch scales linearly
                        ' between i5 and 2*i5; for example, i5 = 10 and a result of 15 gives 100 -
                        ' 50 = 50.
                        If game.EditObj.TempValue(0).Value(i6, i7) > 0 Then
                            tmpTemp = game.EditObj.TempValue(0).Value(i6, i7)
                            i = 0
                            tmpResult = i
                            tmpValueBonus = 0
                            If tmpResult <= i5 Then
                                tmpValueBonus = 100
                            Else
                                If tmpResult < i5 * 2 Then
                                    tmpValueBonus = 100 - CInt((100 * (tmpResult - i5)) / i5)
                                End If
                            End If
                            If tmpTemp <= i5 Then
                                tmpList.AddCoord(i6, i7, 0, 100, tmpValueBonus)
                            End If
                        End If
                    Next
                Next

                ' The second prediction starts at the supplying HQ with range 999. Air movement is
                ' requested only when the air helper is enabled, and the air-bridge flag is set
                ' only for mode 1. Its results remain in the EditObj matrices for the reads below.
                If game.EventRelatedObj.Helper_AirEnabled() = True Then
                    Call game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(SHQ).X, game.Data.UnitObj(SHQ).Y, game.Data.UnitObj(SHQ).Map, -1, False, False, True, 0, 999, tmpAirBridgeMode = 1, False, False, -1)
                Else
                    Call game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(SHQ).X, game.Data.UnitObj(SHQ).Y, game.Data.UnitObj(SHQ).Map, -1, False, False, False, 0, 999, False, False, False, -1)
                End If

                ' LIS_GetUnitBestCoordinate picks a hex from the candidates. If the stored X/Y
                ' equals the HQ's current hex, the pickup is forced onto that hex instead.
                tmpCoord = game.ProcessingObj.LIS_GetUnitBestCoordinate(tmpList, 0)
                If SHQNewX = game.Data.UnitObj(SHQ).X And SHQNewY = game.Data.UnitObj(SHQ).Y Then
                    tmpCoord.x = SHQNewX
                    tmpCoord.y = SHQNewY
                    tmpCoord.onmap = True
                End If

                AdditionalLogiPoints = 0
                If tmpCoord.onmap = True Then
                    ' The logistical points are the lowest value on the trajectory from the pickup
                    ' hex to the HQ, and anything below 1 counts as none.
                    AdditionalLogiPoints = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(tmpCoord.x, tmpCoord.y, game.Data.UnitObj(SHQ).X, game.Data.UnitObj(SHQ).Y, True)
                End If
                If AdditionalLogiPoints < 1 Then AdditionalLogiPoints = 0

                If game.EventRelatedObj.Helper_AirEnabled() = True Or game.EventRelatedObj.Helper_NavyEnabled() = True Then
                    ' The unit's hex in the HQ-side came-from matrix supplies data2 as the largest
                    ' transportable troop size and penalty as the damage percentage. These reads
                    ' must happen before the matrices are restored.
                    tmpAirBridgeMaxTransportSize = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(UNR).X, game.Data.UnitObj(UNR).Y).data2 'use temp values of Unit to SHQ path predition
                    tmpAirBridgeRisk = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(UNR).X, game.Data.UnitObj(UNR).Y).penalty
                End If

                'change back to original
                For i = 0 To game.Data.MapObj(0).MapWidth
                    For i2 = 0 To game.Data.MapObj(0).MapHeight
                        game.EditObj.TempValue(0).Value(i, i2) = tmpTempValue.Value(i, i2)
                        game.EditObj.TempCameFrom(0).Value(i, i2) = tmpCameFrom.Value(i, i2)
                    Next
                Next
            End If
        End If

        Dim tmpTroopSize As Integer = 0

        ' The CHOICE value locates its row through column 0, so tmpVal1 repeats the choice for the
        ' Produce button. Column 3 is the display text and column 5 the SF type ID. Column 1 is
        ' looked up in tmpString6, and its column 9 becomes tmpVal3, which then indexes ReinfRatio
        ' and the wanted list.
        Dim tmpIndex As Integer = game.Data.StringListObj(tmpString7).FindRow(0, SelectedChoice)
        Dim tmpVal1 As Integer = Val(game.Data.StringListObj(tmpString7).Data(tmpIndex, 0))
        Dim tmpVal2 As Integer = Val(game.Data.StringListObj(tmpString7).Data(tmpIndex, 1))
        Dim tmpVal3 As Integer = Val(game.Data.StringListObj(tmpString6).GetData(0, tmpVal2, 9))
        Dim tmpText As String = game.Data.StringListObj(tmpString7).Data(tmpIndex, 3)
        Dim tmpTempVal1 As Integer = Val(game.Data.StringListObj(tmpString7).Data(tmpIndex, 2))
        Dim tmpTempVal2 As Integer = Val(game.Data.StringListObj(tmpString7).Data(tmpIndex, 4))
        Dim tmpTempVal3 As Integer = Val(game.Data.StringListObj(tmpString7).Data(tmpIndex, 5))

        i8 = game.HandyFunctionsObj.GetSFTypeByID(tmpTempVal3)
        ' Theater 2 types take tmpVal3 from the SF type's own reinforcement type instead of the
        ' table. SFTypeVar 22 becomes the troop size that is compared with the air-bridge limit.
        If game.Data.SFTypeObj(i8).Theater = 2 Then
            tmpVal3 = game.Data.SFTypeObj(i8).ReinforcementType
        End If
        If game.Data.SFTypeObj(i8).SFTypeVar(22) > tmpTroopSize Then
            tmpTroopSize = game.Data.SFTypeObj(i8).SFTypeVar(22)
        End If

        ' The SF type's per-step item costs (vars 61-67) are stored under the fixed item IDs 9, 2,
        ' 8, 13, 14, 4 and 3, with data5 equal to the ID so that the later sort orders the rows by
        ' item ID.
        Dim tmpOrigBW As Integer = game.Data.SFTypeObj(i8).SFTypeVar(61)
        Dim tmpTankPositiveSize As Integer = game.Data.SFTypeObj(i8).SFTypeVar(62)
        Dim tmpTankNegativeSize As Integer = game.Data.SFTypeObj(i8).SFTypeVar(63)
        Dim tmpSoftAttackPositiveSize As Integer = game.Data.SFTypeObj(i8).SFTypeVar(64)
        Dim tmpSoftAttackNegativeSize As Integer = game.Data.SFTypeObj(i8).SFTypeVar(65)
        Dim tmpHardAttackPositiveSize As Integer = game.Data.SFTypeObj(i8).SFTypeVar(66)
        Dim tmpHardAttackNegativeSize As Integer = game.Data.SFTypeObj(i8).SFTypeVar(67)

        itemslist3 = New SimpleList
        itemslist3.AddWeight(9, tmpOrigBW, 0, 0, 0, 0, 9)
        itemslist3.AddWeight(2, tmpTankPositiveSize, 0, 0, 0, 0, 2)
        itemslist3.AddWeight(8, tmpTankNegativeSize, 0, 0, 0, 0, 8)
        itemslist3.AddWeight(13, tmpSoftAttackPositiveSize, 0, 0, 0, 0, 13)
        itemslist3.AddWeight(14, tmpSoftAttackNegativeSize, 0, 0, 0, 0, 14)
        itemslist3.AddWeight(4, tmpHardAttackPositiveSize, 0, 0, 0, 0, 4)
        itemslist3.AddWeight(3, tmpHardAttackNegativeSize, 0, 0, 0, 0, 3)

        ' SHQ can differ from SHQNr only when UNR is set. In that case three more item/quantity
        ' pairs (vars 45/52, 47/53 and 50/54) are charged, each only when its quantity is
        ' positive. These are the reserve charges that the SHQ-mode note below says are skipped.
        If SHQ <> SHQNr Then
            i2 = game.Data.SFTypeObj(i8).SFTypeVar(45)
            i3 = game.Data.SFTypeObj(i8).SFTypeVar(52)
            If i3 > 0 Then
                itemslist3.Add(i2, i3, 0, 0, 0, 0, i2)
            End If
            i2 = game.Data.SFTypeObj(i8).SFTypeVar(47)
            i3 = game.Data.SFTypeObj(i8).SFTypeVar(53)
            If i3 > 0 Then
                itemslist3.Add(i2, i3, 0, 0, 0, 0, i2)
            End If
            i2 = game.Data.SFTypeObj(i8).SFTypeVar(50)
            i3 = game.Data.SFTypeObj(i8).SFTypeVar(54)
            If i3 > 0 Then
                itemslist3.Add(i2, i3, 0, 0, 0, 0, i2)
            End If
        End If

        ' Rows with zero or negative cost are dropped, so the cap and the table only see real
        ' costs.
        itemslist3.removeWeight0orLower()
        itemslist3.SortOnData5()

        ' The cap is the smallest number of whole steps that the HQ inventory can pay for; for
        ' example, 250 of item 2 at 20 per step gives 12. With no cost rows the cap stays at 9999.
        Dim tmpSizeMax As Integer = 9999
        For i = 0 To itemslist3.Counter
            If itemslist3.Weight(i) > 0 Then
                i2 = game.Data.UnitObj(SHQ).items.list.FindWeight(itemslist3.Id(i))
                i3 = Math.Floor(i2 / itemslist3.Weight(i))
                If tmpSizeMax > i3 Then tmpSizeMax = i3
            End If
        Next

        Dim mX1 As Integer = 50
        Dim mY1 As Integer = 0
        Dim mX2 As Integer = 1100

        ' The popup is cleared and rebuilt on every pass. The hidden fields are written back under
        ' the same keys that are read at the top of this method.
        Call SetUDSKey("BACKUPSKIP", 1)
        Call SetUDSKey("POPUP", 1)
        Call IO_AddClear()

        Call IO_AddHidden("SHQNR", SHQNr)
        Call IO_AddHidden("UNR", UNR)
        Call IO_AddHidden("CHOICE", SelectedChoice)
        Call IO_AddHidden("AIRBRIDGE_MODE", tmpAirBridgeMode)

        mY1 += 35
        Call IO_AddText("Produce: " & tmpText, mX1 - 5, mY1, mX2, IO_ColNr.Black, IO_FontNr.SmallHeader)
        mY1 += 40

        Dim tmpDescription As String = game.Data.SFTypeObj(i8).Description

        ' Each block advances mY1 by its returned height plus a gap, so long text pushes the later
        ' rows down.
        i = IO_AddTextAndReturnHeight(tmpDescription, mX1, mY1, mX2, IO_ColNr.Black, IO_FontNr.Regular)
        mY1 += i + 10

        If AdditionalLogiPoints < 0 Then AdditionalLogiPoints = 0
        If UNR > -1 Then

            ' Single-unit mode also caps production at the number of steps of this reinforcement
            ' type that the unit wants. Steps count in ReinfRatio units, so 5 steps with a ratio
            ' of 10 display as 50.
            i = itemlist.FindWeight(tmpVal3)
            If i < tmpSizeMax Then
                tmpSizeMax = i
                mY1 = mY1 + IO_AddTextAndReturnHeight("Maximum production is " & (i * game.Data.ReinfRatio(tmpVal3)).ToString & " due to Size and Type restrictions of " & game.Data.UnitObj(UNR).Name & ".", mX1, mY1, mX2, IO_ColNr.Black, IO_FontNr.Regular)
                mY1 += 10
            End If

            ' When troops must travel, each step costs Weight2 logistical points; for example, 35
            ' points at a Weight2 of 10 caps the slider at 3. The points are never negative here,
            ' so a Weight2 of 0 never passes the test and never reaches the division.
            If tmpSizeMax * game.Data.SFTypeObj(i8).Weight2 > AdditionalLogiPoints And SHQMove = True Then
                tmpSizeMax = Math.Floor(AdditionalLogiPoints / game.Data.SFTypeObj(i8).Weight2)
                If tmpSizeMax < 0 Then tmpSizeMax = 0
                mY1 = mY1 + IO_AddTextAndReturnHeight("Maximum production is " & (tmpSizeMax * game.Data.ReinfRatio(tmpVal3)).ToString & " due to limited amount of " & AdditionalLogiPoints.ToString & " Logistical Points available.", mX1, mY1, mX2, IO_ColNr.Black, IO_FontNr.Regular)
                mY1 += 10
            End If

            If SHQMove = True Then
                ' The displayed usage follows the slider value passed in, not the newly computed
                ' cap.
                mY1 = mY1 + IO_AddTextAndReturnHeight("Current quantity will use " & (tmpSliderValue * game.Data.SFTypeObj(i8).Weight2).ToString & " Logistical Points of the " & AdditionalLogiPoints.ToString & " available. Logistical Cost per " & game.Data.ReinfRatio(tmpVal3).ToString & " is " & game.Data.SFTypeObj(i8).Weight2.ToString & ".", mX1, mY1, mX2, IO_ColNr.Black, IO_FontNr.Regular)
                mY1 += 10
                ' Air-bridge lines appear only when the HQ-side prediction reported a positive
                ' size limit or a positive risk.
                If tmpAirBridgeMaxTransportSize > 0 Then
                    If tmpTroopSize > tmpAirBridgeMaxTransportSize Then
                        tmpStr = " Air Bridge involved has a problem! It can maximum transport Size " & tmpAirBridgeMaxTransportSize.ToString & " troops (Where our troops have " & tmpTroopSize.ToString & " Size)."
                    Else
                        tmpStr = " Air Bridge involved can transport " & tmpTroopSize.ToString & " Size troops without a problem."
                    End If
                    mY1 += IO_AddTextAndReturnHeight(tmpStr, mX1, mY1, mX2, IO_ColNr.Black, IO_FontNr.Regular)
                    mY1 += 10
                End If
                If tmpAirBridgeRisk > 0 Then
                    tmpStr = tmpAirBridgeRisk.ToString & "% of Damage for these Replacement Troops is to be expected."
                    mY1 += IO_AddTextAndReturnHeight(tmpStr, mX1, mY1, mX2, IO_ColNr.Black, IO_FontNr.Regular)
                    mY1 += 10
                End If

            Else
                ' Reached when UNR is set and the unit shares a hex with its supplying HQ.
                mY1 = mY1 + IO_AddTextAndReturnHeight("No Logistical Point cost for transfer since Unit and SHQ are in same Hex.", mX1, mY1, mX2, IO_ColNr.Black, IO_FontNr.Regular)
                mY1 += 10
            End If

            ' tmpCoord is only assigned inside the travel branch above.
            If tmpCoord.onmap = True Then
                mY1 = mY1 + IO_AddTextAndReturnHeight("Pickup Hex is: " & tmpCoord.x.ToString & "," & tmpCoord.y.ToString & ".", mX1, mY1, mX2, IO_ColNr.Black, IO_FontNr.Regular)
                mY1 += 10
            End If

        End If

        Call IO_AddText("SHQ providing Inventory is " & game.Data.UnitObj(SHQ).Name & ".", mX1, mY1, mX2, IO_ColNr.Black, IO_FontNr.Regular)
        mY1 += 30
        ' The table shows one row per cost item: the cost per step, the cost for the current
        ' slider value and the HQ's stock, with the header drawn before the first row.
        For i = 0 To itemslist3.Counter
            If i = 0 Then
                Call IO_AddText("COST PER " & game.Data.ReinfRatio(tmpVal3).ToString, mX1, mY1, 150, IO_ColNr.Black, IO_FontNr.RegularBold)
                Call IO_AddText("TOTAL COST", mX1 + 200, mY1, 150, IO_ColNr.Black, IO_FontNr.RegularBold)
                Call IO_AddText("SHQ INVENTORY", mX1 + 400, mY1, 150, IO_ColNr.Black, IO_FontNr.RegularBold)
                mY1 += 25
            End If

            i3 = game.EventRelatedObj.GetEventPicSlotFor(itemslist3.Id(i), "", "")
            i4 = itemslist3.Weight(i)
            i5 = itemslist3.Weight(i) * tmpSliderValue

            i6 = game.Data.UnitObj(SHQ).items.list.FindWeight(itemslist3.Id(i))

            ' Item 9 is shown multiplied by 100 in all three columns, while the cap above was
            ' computed from the unscaled values.
            If itemslist3.Id(i) = 9 Then
                i4 = i4 * 100
                i5 = i5 * 100
                i6 = i6 * 100
            End If

            If i4 > 0 Then
                Call IO_AddEventPic(mX1, mY1 + 4, 32, i3)
                Call IO_AddText(i4.ToString, mX1 + 30, mY1, 150, IO_ColNr.Black, IO_FontNr.Regular)

                Call IO_AddEventPic(mX1 + 200, mY1 + 4, 32, i3)
                Call IO_AddText(i5.ToString, mX1 + 230, mY1, 150, IO_ColNr.Black, IO_FontNr.Regular)

                Call IO_AddEventPic(mX1 + 400, mY1 + 4, 32, i3)
                Call IO_AddText(i6.ToString, mX1 + 430, mY1, 150, IO_ColNr.Black, IO_FontNr.Regular)
                mY1 += 25
            End If
        Next

        mY1 += 20
        i = CheckGetEventByLib("SE_Present", 519)
        ' The slider appears only when at least one step can be paid for. Its range runs from 0 to
        ' the cap, and it starts at the value passed in.
        If tmpSizeMax > 0 Then
            Call IO_AddSlider("Recruit <value> x" & game.Data.ReinfRatio(tmpVal3).ToString & " " & tmpText, "SLIDER1", tmpSliderValue, 0, tmpSizeMax, mX1, mY1, 500, IO_ColNr.Black, IO_FontNr.Regular, i)
            mY1 += 55
        End If

        ' This note is shown only when producing inside the SHQ given by SHQNR, where the extra
        ' reserve charges above were not added.
        If SHQNr = SHQ Then
            tmpStr = "Note that with producing Troops inside your SHQ the Troops' supply reserves (food,ammo) will not be charged."
            Call IO_AddText(tmpStr, mX1, mY1, mX2, IO_ColNr.Black, IO_FontNr.Regular)
            mY1 += 30
        End If

        mY1 += 20
        i = CheckGetEventByLib("SE_Present", 520)
        ' Produce sends tmpVal1 through CHOICE. When the slider is at zero, the button is built
        ' with flag 1 and a tooltip that asks for a non-zero quantity.
        If tmpSliderValue > 0 Then
            Call IO_AddButton("Produce", mX1, mY1, 260, "CHOICE", tmpVal1, 0, "Order " & (tmpSliderValue * game.Data.ReinfRatio(tmpVal3)).ToString & " " & tmpText & " produced", i, 4)
        Else
            Call IO_AddButton("Produce", mX1, mY1, 260, "CHOICE", tmpVal1, 1, "You must move the slider to a non-zero number to allow a production order", i, 4)
        End If
        mY1 += 40
        i = CheckGetEventByLib("SE_Present", 518)
        ' Back sets CHOICE to 0.
        Call IO_AddButton("Back", mX1, mY1, 120, "CHOICE", 0, 0, "Cancel because not enough items to produce", i, 0)

    End Sub

End Class
