' Ranks this AI regime's supreme HQs into stages from 2 to 7, based on the assets in the zones
' each one commands. A first pass over the zones table collects each HQ that sits in one of the
' regime's zones and passes the ownership checks, keyed by historical ID. A second pass, for each
' collected HQ, builds the asset presentation for each of its zones and sums the values by asset
' type. The summed values then pick the stage, which is stored in Data1 and logged.
Partial Public Class Shadow_Economic_AI

    Sub GetSHQgroupsAndStages()
        Dim HistID As Integer
        Dim locID As Integer
        Dim regimeID As Integer
        Dim i As Integer
        Dim hqLoc As Integer
        Dim hqUnit As Integer
        Dim hqHistorical As Integer
        Dim ThisTitle As String = "9000_SHQgroupsAndStages"
        Dim locI As Integer
        Dim shqstage As Integer
        Dim AP As SimpleList
        Dim AP2 As SimpleList
        Dim unitOrFormer As Integer
        Dim BP As Integer
        Dim APtype As Integer
        Dim NavyAvailable As Boolean
        Dim locJ As Integer
        Dim APvalue() As Integer

        ' The log is cleared and titled here, and is only written out by WriteLog after both
        ' passes.
        ai.ClearLog()
        ai.AddLog(ThisTitle)
        If data.Turn = 5 Then
            locI = locI
        End If
        ' Read once, before the loops, because it is used only by the alternative stage-3 rule.
        NavyAvailable = DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled()
        ShqList = New SimpleList
        For i = 0 To data.StringListObj(slotZones).Length
            hqLoc = CInt(Val(data.StringListObj(slotZones).Data(i, 6)))
            regimeID = CInt(Val(data.StringListObj(slotZones).Data(i, 8)))
            If regimeID = Me.RegimeId AndAlso hqLoc > 0 Then
                locI = ai.game.HandyFunctionsObj.GetLocationByID(hqLoc)
                If locI > -1 Then
                    ' Both the hex at the HQ location and the unit found by historical must have a
                    ' regime equal to data.Turn before the HQ is listed.
                    If data.MapObj(0).HexObj(data.LocObj(locI).X, data.LocObj(locI).Y).Regime = data.Turn Then
                        hqUnit = data.LocObj(locI).HQ
                        If hqUnit > -1 Then
                            hqHistorical = data.UnitObj(hqUnit).Historical
                            If hqHistorical > -1 Then
                                unitOrFormer = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(hqHistorical)
                                If unitOrFormer > -1 Then
                                    If data.UnitObj(unitOrFormer).Regime = data.Turn Then
                                        ' Each list entry's Id is the historical unit ID, not an
                                        ' index. Its Weight is logged as the zone count.
                                        ShqList.AddWeight(data.HistoricalUnitObj(hqHistorical).ID, 1, 0, 0, 0, 0, 0, True, False, False)
                                    Else
                                        unitOrFormer = unitOrFormer
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        'determine SHQ stage
        For i = 0 To ShqList.Counter
            ' Zeroes indexes 0 to 99 for each HQ, so the sums never carry over from one HQ to the
            ' next.
            ReDim APvalue(99)
            For locJ = 0 To data.StringListObj(slotZones).Length
                HistID = CInt(Val(data.StringListObj(slotZones).Data(locJ, 0)))
                hqLoc = CInt(Val(data.StringListObj(slotZones).Data(locJ, 6)))
                regimeID = CInt(Val(data.StringListObj(slotZones).Data(locJ, 8)))
                If regimeID = Me.RegimeId AndAlso hqLoc > 0 Then
                    locID = ai.game.HandyFunctionsObj.GetLocationByID(hqLoc)
                    hqHistorical = -1
                    If locID > -1 AndAlso data.LocObj(locID).HQ > -1 Then hqHistorical = data.UnitObj(data.LocObj(locID).HQ).Historical
                    ' Skips zones whose location has no HQ, or whose HQ belongs to a different
                    ' historical ID than entry i.
                    If hqHistorical = -1 OrElse data.HistoricalUnitObj(hqHistorical).ID <> ShqList.Id(i) Then Continue For
                    AP = Nothing
                    AP2 = Nothing
                    ' Fills slotAssetPresentation for the zone ID in column 0. The loop below
                    ' reads that table straight away, so this call must come first.
                    ai.game.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", 0, -1, HistID, "", False, False, False, False, False, False, False, AP, AP2, False, False, False)
                    For BP = 0 To data.StringListObj(slotAssetPresentation).Length
                        APtype = CInt(Val(data.StringListObj(slotAssetPresentation).Data(BP, 0)))
                        If APtype > 0 Then
                            locI = CInt(Val(data.StringListObj(slotAssetPresentation).Data(BP, 4)))
                            ' Column 0 gives the asset type and column 4 its value. Values of the
                            ' same type add up across all of this HQ's zones.
                            APvalue(APtype) += locI
                        End If
                    Next
                End If
            Next

            ' Each rule is checked only from the stage before it, so stages climb in order. For
            ' example, with navy on, type 2 = 130 and type 8 = 50 reach stage 3, but stage 4 then
            ' also needs type 8 to be at least 150.
            shqstage = 2
            If shqstage = 2 And APvalue(2) >= 150 And APvalue(1) >= 80 And APvalue(8) >= 40 Then shqstage = 3
            If shqstage = 2 And NavyAvailable And APvalue(2) >= 125 And APvalue(8) >= 40 Then shqstage = 3
            If shqstage = 3 And APvalue(15) >= 100 And APvalue(3) >= 30 And APvalue(8) >= 150 Then shqstage = 4
            If shqstage = 4 And APvalue(13) > 0 Then shqstage = 5
            If shqstage = 5 And APvalue(14) > 0 Then shqstage = 6
            If shqstage = 6 And APvalue(4) > 0 Then shqstage = 7
            ShqList.Data1(i) = shqstage
            ' Turns the stored ID back into a historical index, so the name can be logged.
            HistID = ai.game.HandyFunctionsObj.GetHistoricalUnitByID(ShqList.Id(i))
            ai.AddLog("SHQ HisID = " & ShqList.Id(i).ToString & ": " & data.HistoricalUnitObj(HistID).Name & " , #zones=" & ShqList.Weight(i).ToString & ", stage=" & ShqList.Data1(i).ToString & ".")
        Next i
        ai.WriteLog(ThisTitle)
    End Sub

End Class
