' Re-types one regime's formation: every current-turn unit in formation origOobId of type
' origOobTypeId is matched to a slot of that old type's row, then each matching slot of the new
' type oobTypeId has its unit renamed, renumbered, re-tagged and re-equipped. All lookups go
' through SE_Data string lists found by numeric IDs. An SList5 row holds a type's name in column
' 1, tier in column 2, reinforcement flag in column 4 and up to ten slot tiers in columns 12 to
' 21. The column index links an old unit to its new slot. Counters in SList4 and SList12 are read,
' incremented and written back, so every call advances numbering for regId.
Option Strict Off
Option Explicit On

Imports SharpDX.Direct2D1
Imports SharpDX.Mathematics
Imports Newtonsoft.Json
Imports System.Web
Imports SharpDX.DirectWrite
Imports System.Security.Cryptography


Partial Public Class EventRelatedClass


    Sub Helper_UpgradeOrDowngradeOOB(origOobId As Integer, origOobTypeId As Integer, regId As Integer, oobTypeId As Integer)
        Dim modID As String = "SE_Data"
        Dim historicalId As Integer
        Dim valA As Integer
        Dim valB As Integer
        Dim SList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 123, 0, 0))
        Dim SList2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 160, 0, 0))
        Dim SList3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 148, 0, 0))
        Dim SList6 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 144, 0, 0))
        Dim SList8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 149, 0, 0))
        Dim SList9 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 166, 0, 0))
        Dim SList10 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 225, 0, 0))
        Dim SList11 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 228, 0, 0))
        Dim SList5 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 236, 0, 0))
        Dim SList14 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 238, 0, 0))
        Dim SList7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 237, 0, 0))
        Dim SList12 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 239, 0, 0))
        Dim SList4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 240, 0, 0))
        Dim SList13 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modID, 143, 0, 0))

        ' Veteran level for regId, from column 2 of SList13; it is only used later to size the
        ' replacement troops.
        Dim VetLevel As Integer = Val(game.Data.StringListObj(SList13).GetData(0, regId, 2))

        ' Holds one entry per qualifying old unit: the unit index i and the slot column it
        ' claimed, or 0 when no free column matched its tier.
        Dim oldUnitList As New SimpleList

        ' Only units owned by the regime whose turn it is, not predefined (PreDef = -1) and tied
        ' to a historical unit qualify; historical variables 1, 2 and 3 carry the formation type,
        ' slot tier and formation ID.
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                If game.Data.UnitObj(i).PreDef = -1 Then
                    Dim hisId As Integer = game.Data.UnitObj(i).Historical
                    If hisId > -1 Then
                        Dim typeId As Integer
                        Dim unitTlvlID As Integer
                        Dim oobID As Integer
                        typeId = game.Data.HistoricalUnitObj(hisId).GiveHisVarValue(1)
                        unitTlvlID = game.Data.HistoricalUnitObj(hisId).GiveHisVarValue(2)
                        oobID = game.Data.HistoricalUnitObj(hisId).GiveHisVarValue(3)
                        If oobID = origOobId And unitTlvlID > 0 And typeId = origOobTypeId Then
                            Dim rowID As Integer

                            rowID = 0

                            ' Scans the old type's columns 12 to 21 for the first column whose
                            ' tier equals this unit's tier and that oldUnitList does not already
                            ' return for that column index. So two units of one tier take
                            ' successive columns: with tiers 5, 5, 7 in columns 12, 13, 14, the
                            ' first tier-5 unit gets 12 and the second gets 13.
                            Dim row2 As Integer = game.Data.StringListObj(SList5).FindRow(0, typeId)

                            Dim j As Integer
                            For j = 12 To 21
                                Dim TLvlID_temp As Integer = Val(game.Data.StringListObj(SList5).Data(row2, j))
                                If TLvlID_temp > 0 Then
                                    If TLvlID_temp = unitTlvlID Then
                                        If oldUnitList.FindNr(-1, -1, -1, -1, -1, j) = -1 Then
                                            rowID = j

                                            Exit For
                                        End If
                                    End If
                                End If
                            Next

                            oldUnitList.Add(i, rowID, rowID, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            End If
        Next


        ' The new type's row supplies the tier, reinforcement flag and name used for head-slot
        ' designations and counter suffixes.
        Dim row As Integer = game.Data.StringListObj(SList5).FindRow(0, oobTypeId)

        Dim TLvlID As Integer = Val(game.Data.StringListObj(SList5).Data(row, 2))

        Dim ReinfVal As Integer = Val(game.Data.StringListObj(SList5).Data(row, 4))

        Dim oobName As String = game.Data.StringListObj(SList5).Data(row, 1)

        Dim oobIDList(30) As SimpleList

        Dim cnt2 As Integer
        Dim lastRow As Integer = -1
        Dim origOOBidTemp As Integer = origOobId
        Dim newOOBID As Integer = -1
        Dim way2 As Integer

        ' Pass 1 handles head slots (SList7 column 2 equal to 1, or every slot when ReinfVal is
        ' 1); pass 2 handles the rest. Head slots go first because they set newOOBID, which pass 2
        ' stores on the other units; without a head slot newOOBID stays -1. Flag values above 1
        ' fall into neither pass unless ReinfVal is 1.
        For way2 = 1 To 2

            For j As Integer = 12 To 21

                Dim lowerTLvlID As Integer = Val(game.Data.StringListObj(SList5).Data(row, j))

                ' For a slot tier, SList7 column 2 marks a head tier, column 1 is its designation
                ' text and column 5 a suffix used on counters.
                Dim desFlag As Integer = Val(game.Data.StringListObj(SList7).GetData(0, lowerTLvlID, 2))
                Dim desFlag2 As String = game.Data.StringListObj(SList7).GetData(0, lowerTLvlID, 1)
                Dim imgRef As String = game.Data.StringListObj(SList7).GetData(0, lowerTLvlID, 5)

                If lowerTLvlID > 0 Then


                    If (way2 = 1 And (desFlag = 1 Or ReinfVal = 1)) Or (way2 = 2 And (desFlag < 1 And ReinfVal < 1)) Then
                        Dim ID As Integer

                        Dim nationality As String = ""
                        Dim desig As String = ""

                        Dim roman As Boolean = False


                        ' Head slots take the new type's name. The counter suffix is the column-5
                        ' text when ReinfVal is 1; otherwise tier 2 adds that text, tier 3 adds it
                        ' and switches to Roman numerals, tier 4 adds "A", and other tiers add
                        ' nothing.
                        If desFlag = 1 Or ReinfVal = 1 Then
                            desig = oobName

                            If ReinfVal = 1 Then
                                nationality = imgRef
                            Else
                                If TLvlID = 2 Then
                                    nationality = imgRef
                                ElseIf TLvlID = 3 Then
                                    nationality = imgRef
                                    roman = True
                                ElseIf TLvlID = 4 Then
                                    nationality = "A"
                                End If
                            End If

                            ' origOOBidTemp equals origOobId, so a formation whose ID is 0 or more
                            ' keeps its number. Otherwise the next number comes from the SList4
                            ' counter keyed by origOobId and regId. The chosen ID is written back
                            ' either way.
                            If origOOBidTemp > -1 Then
                                ID = origOOBidTemp
                            Else
                                ID = Val(game.Data.StringListObj(SList4).GetData2(0, origOobId, 1, regId, 2))
                                ID += 1
                            End If
                            newOOBID = ID

                            game.Data.StringListObj(SList4).SetData2(0, origOobId, 1, regId, 2, ID, True)

                        Else
                            ' Non-head slots draw the next number from a per-tier, per-regime
                            ' counter in SList12: a stored 4 yields ID 5 and stores 5. The counter
                            ' advances even when no old unit fills the slot.
                            desig = desFlag2

                            ID = Val(game.Data.StringListObj(SList12).GetData2(0, lowerTLvlID, 1, regId, 2))
                            ID += 1
                            game.Data.StringListObj(SList12).SetData2(0, lowerTLvlID, 1, regId, 2, ID, True)
                            nationality = ""
                        End If

                        Dim unitName As String = Trim(Str(ID))

                        ' Ordinal suffix. Adding 10 or 100 before Mod keeps small negative IDs
                        ' from giving a negative remainder, and the Mod 100 tests keep the teens
                        ' on "th". So 1 gives 1st, 11 gives 11th, 22 gives 22nd and 113 gives
                        ' 113th.
                        If ((ID + 10) Mod 10 = 1) And (ID + 100) Mod 100 <> 11 Then
                            unitName = unitName & "st"
                        ElseIf ((ID + 10) Mod 10 = 2) And (ID + 100) Mod 100 <> 12 Then
                            unitName = unitName & "nd"
                        ElseIf ((ID + 10) Mod 10 = 3) And (ID + 100) Mod 100 <> 13 Then
                            unitName = unitName & "rd"
                        Else
                            unitName = unitName & "th"
                        End If
                        ' Roman numbering replaces the whole numeric ordinal, so the suffix just
                        ' built is dropped.
                        If roman = True Then
                            unitName = game.HandyFunctionsObj.GetRomanNumerical(ID)
                        End If
                        unitName = unitName & " " & desig

                        ' Only a slot column claimed by an old unit is rebuilt; the hit is an
                        ' index into oldUnitList, which Id turns into a unit index.
                        Dim unitId As Integer = oldUnitList.FindNr(-1, -1, -1, -1, -1, j)

                        If unitId > -1 Then
                            unitId = oldUnitList.Id(unitId)

                            historicalId = game.Data.UnitObj(unitId).Historical


                            valA = Val(game.Data.StringListObj(SList7).GetData(0, lowerTLvlID, 3))
                            valB = Val(game.Data.StringListObj(SList7).GetData(0, lowerTLvlID, 4))

                            ' Small designation codes 41, 42 and 43 are set for SList7 column-4
                            ' values 2, 3 and 4, on non-head slots only; other values leave it
                            ' unchanged.
                            If valB > 0 And desFlag < 1 Then
                                If valB = 2 Then
                                    game.Data.HistoricalUnitObj(historicalId).DesignationSmall(0) = 41
                                End If
                                If valB = 3 Then
                                    game.Data.HistoricalUnitObj(historicalId).DesignationSmall(0) = 42
                                End If
                                If valB = 4 Then
                                    game.Data.HistoricalUnitObj(historicalId).DesignationSmall(0) = 43
                                End If
                            End If


                            ' A positive SList7 column-3 value replaces the small graphic; 0 or
                            ' less keeps the existing one.
                            If valA > 0 Then
                                game.Data.HistoricalUnitObj(historicalId).SmallGfx = valA
                            End If


                            ' Head slots become OHQ historical units, all others type 1.
                            If desFlag = 1 Then
                                game.Data.HistoricalUnitObj(historicalId).Type = tHistUnitType.OHQ
                            Else
                                game.Data.HistoricalUnitObj(historicalId).Type = 1
                            End If

                            game.Data.UnitObj(unitId).Name = unitName
                            game.Data.UnitObj(unitId).Regime = game.Data.Turn

                            ' Counter is cleared and the display string set instead: the Roman
                            ' numeral, or the number followed by the nationality suffix.
                            game.Data.HistoricalUnitObj(historicalId).Counter = 0
                            If roman = True Then
                                game.Data.HistoricalUnitObj(historicalId).CounterString = game.HandyFunctionsObj.GetRomanNumerical(ID)
                            Else
                                game.Data.HistoricalUnitObj(historicalId).CounterString = ID.ToString & nationality
                            End If
                            game.Data.HistoricalUnitObj(historicalId).Name = unitName
                            game.Data.HistoricalUnitObj(historicalId).TempRegime = game.Data.Turn
                            ' Historical variables are rewritten to the new type, this slot's tier
                            ' and the head formation's ID, so a later call can find these units by
                            ' the same tests as the first loop.
                            game.Data.HistoricalUnitObj(historicalId).SetHisVarValue(1, oobTypeId)
                            game.Data.HistoricalUnitObj(historicalId).SetHisVarValue(2, lowerTLvlID)
                            game.Data.HistoricalUnitObj(historicalId).SetHisVarValue(3, newOOBID)

                            ' The unit's predefined template, resolved through GetPreDef, is
                            ' emptied: the loop removes the first subformation until SFCount
                            ' reaches -1.
                            Dim preDefId As Integer = game.Data.HistoricalUnitObj(historicalId).SubParts(0)

                            preDefId = game.HandyFunctionsObj.GetPreDef(preDefId)

                            While game.Data.UnitObj(preDefId).SFCount > -1
                                game.Data.UnitObj(preDefId).RemoveSF(game.Data.UnitObj(preDefId).SFList(0))
                            End While

                            ' Refills the template from this tier's reinforcement list: each SF
                            ' type gets a people count from Helper_GetPeople for VetLevel and
                            ' green troops, and is added with its list weight.
                            Dim reinfList As SimpleList = Helper_GetReinfListForToe(lowerTLvlID)


                            Dim SFList1 As SimpleList = Helper_GetSFtypes_ForReinfList(reinfList, True, True, True, True, regId, False, True, Nothing, False)


                            For k As Integer = 0 To SFList1.Counter

                                Dim count2 As Integer = Helper_GetPeople(VetLevel, PeopleType.Green, True, SFList1.Id(k))
                                game.HandyFunctionsObj.AddTroops3(preDefId, SFList1.Id(k), count2, SFList1.Weight(k), 0, 0, 0, 0, -1, 0, 0, 0, -1, 0, 100)
                            Next

                        End If


                    End If


                End If

            Next

        Next


    End Sub

End Class
