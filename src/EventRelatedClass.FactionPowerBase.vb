' Rates how much power one faction holds inside the current turn's regime, in three categories,
' and returns the ratings as a list. It first works out the faction's expected percentage share
' from two things: an equal split among the regime's factions and the faction's share of regime
' unit rows. Four tier limits are placed around that expectation. Each category then measures an
' actual percentage share, maps it onto a tier from 0 to 5, and scales a modifier by two faction
' scores. All inputs are string lists from SE_Data, looked up by ID.
Imports System.Math
Partial Public Class EventRelatedClass


''' <summary>
''' Returns one entry per category, with id 1 to 3, weight set to the modifier, first data value set
''' to the tier and second set to the score sum. If facId matches no faction of the current regime,
''' nothing is added and the list comes back empty.
''' </summary>
Public Function Helper_GetFactionPowerBase(ByVal facId As Integer) As SimpleList
    Dim stringListName As String = "SE_Data"
    Dim i As Integer
    Dim row As Integer

    Dim regId As Integer
    Dim spawnChanceq As Integer
    Dim listUnitsByTerrain, currUnitIDStringPos As Integer
    Dim unitRegId As Integer
    Dim regimeId As Integer
    Dim settlementCount As Integer
    Dim settlementCountPos As Integer
    Dim regCount As Integer
    Dim currReg As Integer
    Dim settResId As Integer
    Dim minSettlementCount As Integer
    Dim regContainer As SimpleList
    Dim regSettCount As Integer
    Dim unitCreator As Integer
    Dim unitID As Integer
    Dim unitPos As Integer
    ' Every filter below compares rows against this regime id of the current turn.
    regimeId = game.Data.RegimeObj(game.Data.Turn).id

    Dim regimeTitleList, regimePowerBoniList, facScoreList As Integer
    regimeTitleList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 200, 0, 0))
    regimePowerBoniList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 201, 0, 0))
    facScoreList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 202, 0, 0))
    Dim settlementList, powerFactorList, unitList As Integer
    settlementList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 123, 0, 0))
    powerFactorList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 160, 0, 0))
    unitList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0))
    Dim unitIDPos, settlementResIDPos As Integer
    settlementResIDPos = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 184, 0, 0))

    Dim facTitleCat As New SimpleList

    ' Number of factions whose column 3 names the regime; this is the basis of the equal-share
    ' percentage.
    regCount = game.Data.StringListObj(regimeTitleList).GetDataCount(3, regimeId)
    settlementCountPos = 0

    ' Counts regime unit rows, leaving out column-6 type 12 and rows whose column 26 equals the
    ' regime id. The result is the denominator of the faction's row share.
    For i = 0 To game.Data.StringListObj(unitList).Length
        unitRegId = Val(game.Data.StringListObj(unitList).data(i, 5))
        listUnitsByTerrain = Val(game.Data.StringListObj(unitList).data(i, 6))
        currUnitIDStringPos = Val(game.Data.StringListObj(unitList).data(i, 26))
        If unitRegId = regimeId And listUnitsByTerrain <> 12 And currUnitIDStringPos <> regimeId Then settlementCountPos += 1
    Next
    regContainer = New SimpleList
    ' Collects each faction of the regime, weighted by the number of regime unit rows whose column
    ' 13 names that faction.
    For currReg = 0 To game.Data.StringListObj(regimeTitleList).Length
        regId = Val(game.Data.StringListObj(regimeTitleList).data(currReg, 0))
        unitRegId = Val(game.Data.StringListObj(regimeTitleList).data(currReg, 3))
        If unitRegId = regimeId Then
            regSettCount = game.Data.StringListObj(unitList).GetData2Count(5, regimeId, 13, regId)
            regContainer.Add(regId, regSettCount, 0, 0, 0, 0, 0, True, False)
        End If
    Next
    regContainer.Sort()


    ' Only the entry equal to facId produces output, so the three categories come from that match
    ' alone.
    For currReg = 0 To regContainer.Counter
        If facId = regContainer.Id(currReg) Then
            ' Equal share in percent, so 4 factions give 25.
            regSettCount = Val(100 / regCount)
            minSettlementCount = 0
            If settlementCountPos > 0 Then minSettlementCount = 100 * regContainer.Weight(currReg) / settlementCountPos
            ' Expected share is the average of the equal share and the row share. With 4 factions
            ' and 10 of 40 counted rows, both are 25, so it is 25.
            spawnChanceq = (regSettCount + minSettlementCount) / 2

            ' Assigning a Double to Integer rounds halves to even. For an expected share of 25
            ' this gives tier1 8 (from 8.25), tier2 16 (from 16.5), tier3 25+25=50 and tier4
            ' 25+50=75 (49.5 rounds to 50).
            Dim tier1Limit As Integer = spawnChanceq * 0.33
            Dim tier2Limit As Integer = spawnChanceq * 0.66
            Dim tier3Limit As Integer
            Dim tier4Limit As Integer
            tier3Limit = spawnChanceq + CInt((100 - spawnChanceq) * 0.33)
            tier4Limit = spawnChanceq + CInt((100 - spawnChanceq) * 0.66)

            '[governed land]
            Dim facPart As Integer
            Dim totalPart As Integer

            facPart = 0
            totalPart = 0
            ' For each settlement owned by the regime (column 8), finds the unit row of type 10 at
            ' that settlement (column 7) and reads its faction from column 13.
            For row = 0 To game.Data.StringListObj(settlementList).Length

                regId = Val(game.Data.StringListObj(settlementList).data(row, 0))
                settResId = Val(game.Data.StringListObj(settlementList).data(row, 8))
                If settResId = regimeId Then
                    unitCreator = Val(game.Data.StringListObj(unitList).GetData2(6, 10, 7, regId, 13))

                    ' A settlement weighs pop plus worker from the power factor list. The
                    ' faction's part of the regime total becomes its actual percentage.
                    regSettCount = Val(game.Data.StringListObj(powerFactorList).GetData2(0, regId, 1, "pop", 2))
                    regSettCount += CInt(Val(game.Data.StringListObj(powerFactorList).GetData2(0, regId, 1, "worker", 2)))
                    totalPart += regSettCount
                    If unitCreator = facId Then
                        facPart += regSettCount
                    End If
                End If
            Next

            spawnChanceq = 0
            ' The percentage is rounded to an integer. It stays 0 when no population is counted,
            ' which falls into tier 0.
            If totalPart > 0 Then spawnChanceq = 100 * facPart / totalPart


            ' Score 3 is neutral, and a zero score adds nothing instead of -3. For example, heart
            ' 5 with commerce 0 gives a scoreMod of 2.
            regSettCount = Val(game.Data.StringListObj(facScoreList).GetData2(0, facId, 1, "heart", 2))
            minSettlementCount = Val(game.Data.StringListObj(facScoreList).GetData2(0, facId, 1, "commerce", 2))
            settlementCount = 0
            If regSettCount <> 0 Then settlementCount += regSettCount - 3
            If minSettlementCount <> 0 Then settlementCount += minSettlementCount - 3
            Dim scoreMod As Integer = settlementCount

            facPart = 0
            totalPart = 0
            ' Compares the actual share with the limits. The modifier is (scoreMod+1) times -2,
            ' -1, 0, 2, 4 or 6 by tier. With limits 8/16/50/75, a share of 60 gives tier 4 and,
            ' with scoreMod 2, a modifier of 12.
            If spawnChanceq < 1 Then
                facPart = 0
                totalPart = -2 * (scoreMod + 1)
            ElseIf spawnChanceq < tier1Limit Then
                facPart = 1
                totalPart = -1 * (scoreMod + 1)
            ElseIf spawnChanceq < tier2Limit Then
                facPart = 2
            ElseIf spawnChanceq < tier3Limit Then
                facPart = 3
                totalPart = 2 * (scoreMod + 1)
            ElseIf spawnChanceq < tier4Limit Then
                facPart = 4
                totalPart = 4 * (scoreMod + 1)
            Else
                facPart = 5
                totalPart = 6 * (scoreMod + 1)
            End If
            ' A negative score sum zeroes the modifier, whether penalty or bonus, while the tier
            ' is still stored.
            If scoreMod < 0 Then totalPart = 0
            facTitleCat.Add(1, totalPart, facPart, scoreMod, 0, 0, 0, False, False)


            '[height of settlements]
            facPart = 0
            totalPart = 0
            ' Counts regime unit rows of type 5 or 6, one per row, and credits the faction named
            ' in column 13.
            For row = 0 To game.Data.StringListObj(unitList).Length
                unitRegId = Val(game.Data.StringListObj(unitList).data(row, 5))
                listUnitsByTerrain = Val(game.Data.StringListObj(unitList).data(row, 6))
                If unitRegId = regimeId And (listUnitsByTerrain = 5 Or listUnitsByTerrain = 6) Then

                    i = Val(game.Data.StringListObj(unitList).data(row, 13))
                    totalPart += 1
                    If i = facId Then
                        facPart = facPart + 1
                    End If
                End If
            Next
            spawnChanceq = 0
            If totalPart > 0 Then spawnChanceq = 100 * facPart / totalPart

            ' Same score rule as above, using government and mind.
            regSettCount = Val(game.Data.StringListObj(facScoreList).GetData2(0, facId, 1, "government", 2))
            minSettlementCount = Val(game.Data.StringListObj(facScoreList).GetData2(0, facId, 1, "mind", 2))
            settlementCount = 0
            If regSettCount <> 0 Then settlementCount = settlementCount + (regSettCount - 3)
            If minSettlementCount <> 0 Then settlementCount = settlementCount + (minSettlementCount - 3)
            scoreMod = settlementCount

            facPart = 0
            totalPart = 0
            ' Same tier table and the same limits, derived from the expected share.
            If spawnChanceq < 1 Then
                facPart = 0
                totalPart = -2 * (scoreMod + 1)
            ElseIf spawnChanceq < tier1Limit Then
                facPart = 1
                totalPart = -1 * (scoreMod + 1)
            ElseIf spawnChanceq < tier2Limit Then
                facPart = 2
            ElseIf spawnChanceq < tier3Limit Then
                facPart = 3
                totalPart = 2 * (scoreMod + 1)
            ElseIf spawnChanceq < tier4Limit Then
                facPart = 4
                totalPart = 4 * (scoreMod + 1)
            Else
                facPart = 5
                totalPart = 6 * (scoreMod + 1)
            End If
            If scoreMod < 0 Then totalPart = 0
            facTitleCat.Add(2, totalPart, facPart, scoreMod, 0, 0, 0, False, False)

            '[military control over castles]
            Dim facPower As Integer = 0
            Dim totalPower As Integer = 0
            ' For rows of type 3 or 4, column 7 resolves to a historical unit and then to a live
            ' unit. A lookup returning -1 skips the row, so it counts toward neither total.
            For row = 0 To game.Data.StringListObj(unitList).Length
                unitRegId = Val(game.Data.StringListObj(unitList).data(row, 5))
                listUnitsByTerrain = Val(game.Data.StringListObj(unitList).data(row, 6))
                If unitRegId = regimeId And (listUnitsByTerrain = 3 Or listUnitsByTerrain = 4) Then
                    regSettCount = Val(game.Data.StringListObj(unitList).data(row, 13))
                    unitIDPos = Val(game.Data.StringListObj(unitList).data(row, 7))
                    unitID = game.HandyFunctionsObj.GetHistoricalUnitByID(unitIDPos)
                    If unitID > -1 Then
                        unitPos = game.HandyFunctionsObj.GetUnitByHistorical(unitID)
                        If unitPos > -1 Then
                            ' Weights each row by the power points of its unit's whole chain of
                            ' command instead of by row count.
                            settlementCount = game.HandyFunctionsObj.GetPowerPtsAbsoluteForWholeChainOfCommand(unitPos, False, True)
                            totalPower += settlementCount
                            If regSettCount = facId Then
                                facPower += settlementCount
                            End If
                        End If
                    End If
                End If
            Next

            spawnChanceq = 0
            ' Stays 0 when no power was found, which gives tier 0.
            If totalPower > 0 Then spawnChanceq = 100 * facPower / totalPower


            ' Score rule again, using enforcement and fist.
            regSettCount = Val(game.Data.StringListObj(facScoreList).GetData2(0, facId, 1, "enforcement", 2))
            minSettlementCount = Val(game.Data.StringListObj(facScoreList).GetData2(0, facId, 1, "fist", 2))
            settlementCount = 0
            If regSettCount <> 0 Then settlementCount = settlementCount + (regSettCount - 3)
            If minSettlementCount <> 0 Then settlementCount = settlementCount + (minSettlementCount - 3)
            scoreMod = settlementCount

            facPart = 0
            totalPart = 0
            ' Same tier mapping, applied to the share of military power.
            If spawnChanceq < 1 Then
                facPart = 0
                totalPart = -2 * (scoreMod + 1)
            ElseIf spawnChanceq < tier1Limit Then
                facPart = 1
                totalPart = -1 * (scoreMod + 1)
            ElseIf spawnChanceq < tier2Limit Then
                facPart = 2
            ElseIf spawnChanceq < tier3Limit Then
                facPart = 3
                totalPart = 2 * (scoreMod + 1)
            ElseIf spawnChanceq < tier4Limit Then
                facPart = 4
                totalPart = 4 * (scoreMod + 1)
            Else
                facPart = 5
                totalPart = 6 * (scoreMod + 1)
            End If
            If scoreMod < 0 Then totalPart = 0
            ' Stored as category 3, after governed land (1) and settlement rows (2).
            facTitleCat.Add(3, totalPart, facPart, scoreMod, 0, 0, 0, False, False)

        End If

    Next
    ' Holds three entries when facId belongs to the regime, otherwise none.
    Return facTitleCat


End Function


End Class
