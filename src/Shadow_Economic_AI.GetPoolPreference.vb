' Picks a preferred target for each pool index from 1 to poolCounter and logs it. Most pools rank
' asset types and store the top one in poolPreferedAssetType; pool 7 ranks unit types and fills
' the Oob, Toe, quality and upgrade arrays instead. The log is cleared first and written once,
' after every pool has been processed.
Partial Public Class Shadow_Economic_AI

    Public Sub GetPoolPreference(logAddition As String)
        Dim c As String
        Dim c2 As String
        c = "9020_" + logAddition + "_PoolAssetPreference"

        ai.ClearLog()
        ai.AddLog(c)
        ai.AddLog("")

        ai.AddLog("SHQ: " + shqName)

        Dim a As Integer

        Dim k As SimpleList
        Dim k2 As SimpleList
        For i = 1 To poolCounter
            ' Fresh empty lists each pass mean an index with no matching call, such as 8 or 9,
            ' logs "None" and leaves its preference arrays as they were.
            k = New SimpleList
            k2 = New SimpleList
            If i = 1 Then k = GetPoolAssetPreference_FoodPool()
            If i = 2 Then k = GetPoolAssetPreference_MetalPool()
            If i = 3 Then k = GetPoolAssetPreference_IndustryPointsPool()

            If i = 6 Then k = GetPoolAssetPreference_WaterPool()
            If i = 7 Then k2 = GetPoolAssetPreference_oobPool(logAddition, False)
            If i = 4 Then k = GetPoolAssetPreference_OilPool()
            If i = 5 Then k = GetPoolAssetPreference_BPPool()
            If i = 10 Then k = GetPoolAssetPreference_EnergyPool()
            If i = 11 Then k = GetPoolAssetPreference_RarePool()
            If i = 12 Then k = GetPoolAssetPreference_MachinePool()
            If i = 13 Then k = GetPoolAssetPreference_HiTechPool()
            If i = 14 Then k = GetPoolAssetPreference_AtomicsPool()

            ' ReverseSort puts the highest-ranked entry at index 0, which becomes the preference;
            ' k2 is not sorted here, so its first entry is used in returned order.
            k.ReverseSort()
            If k.Counter > -1 Then
                poolPreferedAssetType(i) = k.Id(0)
                c2 = data.StringListObj(slotAssetTypes).GetData(0, k.Id(0), 1)
                a = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, k.Id(0), 2)))
                ' The level is shown only when column 2 parses above zero; for example, "2"
                ' appends " level 2".
                If a > 0 Then c2 += " level " + a.ToString
            Else
                If k2.Counter > -1 Then
                    poolPreferedOob(i) = k2.Id(0)
                    poolPreferedToe(i) = k2.Data4(0)
                    poolPreferedQuality(i) = k2.Data5(0)
                    ' This resets to -1 so an earlier upgrade id does not carry over when no
                    ' historical unit is found below.
                    poolPreferedOobUpgradeHisId(i) = -1
                    c2 = data.StringListObj(slotOobTypes).GetData(0, k2.Id(0), 1)

                    If k2.Data3(0) > 0 Then
                        Dim h As Integer = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(k2.Data3(0))
                        If h > -1 Then
                            ' A positive Data4, also stored as poolPreferedToe, marks a missing
                            ' unit to add rather than an upgrade.
                            If k2.Data4(0) > 0 Then
                                c2 += " (add missing unit to: " + data.HistoricalUnitObj(h).Name + ")"
                            Else
                                c2 += " (upgrade: " + data.HistoricalUnitObj(h).Name + ")"
                            End If
                            poolPreferedOobUpgradeHisId(i) = k2.Data3(0)
                        End If
                    End If

                    If k2.Data5(0) > 0 Then c2 += " <Max Quality=" + k2.Data5(0).ToString + ">"
                Else
                    c2 = "None"
                End If
            End If
            ai.AddLog("Pool: " + poolName(i) + ", Target: " + c2)
        Next

        ai.WriteLog(c)
    End Sub

End Class
