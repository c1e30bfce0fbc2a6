' Creates and divides MTH records and opens auctions for them, working only through global string
' lists looked up with CheckStringlistID and GetStringListByID. A new MTH id is one more than the
' highest id in column 0 of the SE_Trade 252 list. That list holds each MTH's credits and, in
' column 3, its name. The 550 list holds its ship count under the key "ships", the 254 list its
' goods rows, and the 253 list maps each sea zone id to its owning MTH id. Founding and splitting
' both add the 252 row and the zone mapping before calling MTH_Init, and a split then adjusts
' ships, goods and the name afterwards. The auction start prices a bid from MonetaryTotal and an
' MTH's share of sea zones, then appends it to the SE_Navy 556 list.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Moves the sea zone seaZoneId from its current MTH to a new MTH, which also takes a random
    ''' cut of the old one's credits and ships, a share of each of its goods rows, and a name no
    ''' other MTH uses; the second parameter is never read.
    ''' </summary>
    Public Sub Helper_Split_MTH(seaZoneId As Integer, unused As Integer)

        Dim temp, temp2 As Integer

        'Data strings
        Dim stringList_SeaZones As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

        'Trade strings
        Dim stringList_MTHs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim stringList_MTHs_AC As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim stringList_MTHs_Found As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim stringList_MTH_Battles As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0))


        'Navy strings
        Dim stringList_Battles As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 556, 0, 0))
        Dim stringList_BattleGroups As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 557, 0, 0))
        Dim stringList_BattleGroups_AC As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 559, 0, 0))

        Dim stringList_MTH_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))

        Dim city_ExitsRemaining As Integer

        ' Finds the 253 row whose column 0 is seaZoneId and reads column 1, so city_ExitsRemaining
        ' holds the id of the MTH that owns the zone for the rest of the method.
        city_ExitsRemaining = Val(game.Data.StringListObj(stringList_MTH_Data).GetData(0, seaZoneId, 1))
        ' An owner id below 1 stops the split before any list is changed.
        If city_ExitsRemaining < 1 Then Exit Sub


        ' One more than the largest id in column 0 of the 252 list, so the new id cannot match any
        ' id already stored there.
        Dim mthNewMaxRow = game.Data.StringListObj(stringList_MTHs_Found).GetHighestValue(0, False) + 1
        Dim shipsOnSplit As Integer
        Dim shipsAfterSplit As Integer
        Dim shipsRemainInOrig As Integer

        'Reduce the money in the original MTH
        temp = Val(game.Data.StringListObj(stringList_MTHs_Found).GetData(0, city_ExitsRemaining, 1))
        ' temp above holds the original's credits from column 1 of the 252 list; GetData2 finds
        ' the 550 row whose column 0 is the MTH id and column 1 is "ships", and returns its column
        ' 2 as the ship count.
        temp2 = Val(game.Data.StringListObj(stringList_MTHs_AC).GetData2(0, city_ExitsRemaining, 1, "ships", 2))

        ' A percentage from Next(20, 40) of the original credits is split off and rounded; 1000
        ' credits with a draw of 30 gives 300.
        shipsOnSplit = Math.Round(temp * RandyNumber.Next(20, 40) / 100)
        ' The new MTH starts with the split amount plus a bonus from Next(100, 1000), so with 300
        ' split and a bonus of 500 it begins at 800; column 2 is 1 and the rest are blank, the
        ' same layout Helper_Found_MTH writes.
        game.Data.StringListObj(stringList_MTHs_Found).AddRowWithData(mthNewMaxRow.ToString, (shipsOnSplit + RandyNumber.Next(100, 1000)).ToString, 1.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

        temp = temp - shipsOnSplit
        ' Only the split amount, not the bonus, is taken from the original, so 1000 drops to 700
        ' in the example; the zone is then remapped to the new id and MTH_Init runs for it.
        game.Data.StringListObj(stringList_MTHs_Found).SetData(0, city_ExitsRemaining, 1, temp, False)

        'Change the city
        game.Data.StringListObj(stringList_MTH_Data).SetData(0, seaZoneId, 1, mthNewMaxRow, False)

        'Fill in the rest of the new MTH-data
        MTH_Init(mthNewMaxRow, False, "", False, True)

        'Now put the rest of the ships in. The ones we split off.
        shipsAfterSplit = Val(game.Data.StringListObj(stringList_MTHs_AC).GetData2(0, mthNewMaxRow, 1, "ships", 2))
        ' This value goes to the new MTH: a percentage from Next(20, 40) of the original ships,
        ' converted to Integer on assignment, so 50 ships with a draw of 30 gives 15.
        shipsRemainInOrig = temp2 * RandyNumber.Next(20, 40) / 100
        ' At least one ship moves, even out of a fleet of 0 or 1.
        If shipsRemainInOrig < 1 Then shipsRemainInOrig = 1
        temp2 = temp2 - shipsRemainInOrig
        ' The original keeps the rest, 35 in the example, with the same minimum of 1, so for a
        ' single ship both MTHs end up with 1.
        If temp2 < 1 Then temp2 = 1

        'Set the ships
        game.Data.StringListObj(stringList_MTHs_AC).SetData2(0, city_ExitsRemaining, 1, "ships", 2, temp2, False)
        game.Data.StringListObj(stringList_MTHs_AC).SetData2(0, mthNewMaxRow, 1, "ships", 2, shipsRemainInOrig, False)


        'Divide goods...
        Dim temp3, temp4, tempInt5, tempMod1 As Integer
        Dim sourceZonesStringList As SimpleList


        'Now transfer the goods
        Dim stringList_MTH_Found_Goods As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 254, 0, 0))

        Dim tempNumOfSeaZones = 0
        For DaCounter = 0 To game.Data.StringListObj(stringList_MTH_Data).Length
            If CInt(Val(game.Data.StringListObj(stringList_MTH_Data).Data(DaCounter, 1))) = city_ExitsRemaining Then
                tempNumOfSeaZones = tempNumOfSeaZones + 1
            End If
        Next

        sourceZonesStringList = New SimpleList

        ' One percentage from Next(10, 30) is used for every good, so all goods of the original
        ' move in the same proportion.
        tempMod1 = RandyNumber.Next(10, 30)

        ' Walks the 254 goods list from its last index down; rows added for the new MTH carry the
        ' new id in column 0 and so never pass the test on the original id below.
        For DaCounter = game.Data.StringListObj(stringList_MTH_Found_Goods).Length To 0 Step -1
            Dim moh As Integer = 0
            temp = Val(game.Data.StringListObj(stringList_MTH_Found_Goods).Data(DaCounter, 0))
            If temp = city_ExitsRemaining Then
                'This is a good found in the city our MTH splits from
                temp2 = Val(game.Data.StringListObj(stringList_MTH_Found_Goods).Data(DaCounter, 1))
                ' temp2 above is the good id from column 1; temp3 and temp4 are the two amounts in
                ' columns 2 and 3 that the comment below calls supply and demand.
                temp3 = Val(game.Data.StringListObj(stringList_MTH_Found_Goods).Data(DaCounter, 2))
                temp4 = Val(game.Data.StringListObj(stringList_MTH_Found_Goods).Data(DaCounter, 3))

                'Ok, lets just find out how many goods we have, both supply and demand
                moh = temp3 + temp4
                ' The moved total is the percentage of both amounts together, rounded down; 60 and
                ' 40 at 20 percent gives 20.
                tempInt5 = Math.Floor(moh * tempMod1 / 100)


                Dim newGoodsToAdd As Integer
                ' Eighty percent of the moved total goes to column 2 of the new row and the
                ' remainder to column 3, so 20 splits into 16 and 4.
                newGoodsToAdd = Math.Round(tempInt5 * 0.8)

                tempInt5 = tempInt5 - newGoodsToAdd

                'In the new city

                If game.Data.StringListObj(stringList_MTH_Found_Goods).FindRow2(0, mthNewMaxRow, 1, temp2) = -1 Then game.Data.StringListObj(stringList_MTH_Found_Goods).AddRowWithData(mthNewMaxRow.ToString, temp2.ToString, newGoodsToAdd.ToString, tempInt5.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                ' A row keyed by the new MTH id and this good is appended only when FindRow2
                ' returns -1; these calls then write the good id and both shares into the row
                ' matched on those two keys.
                game.Data.StringListObj(stringList_MTH_Found_Goods).SetData2(0, mthNewMaxRow, 1, temp2, 1, temp2, True)

                game.Data.StringListObj(stringList_MTH_Found_Goods).SetData2(0, mthNewMaxRow, 1, temp2, 2, newGoodsToAdd, True)
                game.Data.StringListObj(stringList_MTH_Found_Goods).SetData2(0, mthNewMaxRow, 1, temp2, 3, tempInt5, True)

                ' The original pays the column 2 share from column 2 where it can; whatever column
                ' 2 cannot cover is added to tempInt5 and taken from column 3, so the original
                ' still loses the full moved total when it holds enough. With 10 and 90 at 20
                ' percent, 16 and 4 move, column 2 drops to 0 and the missing 6 raises the column
                ' 3 cut to 10, leaving 80.
                If newGoodsToAdd > temp3 Then
                    ' tempInt5 was already written to the new row, so this increase only changes
                    ' what the original loses.
                    tempInt5 = tempInt5 + (newGoodsToAdd - temp3)
                    temp3 = 0
                Else
                    temp3 = temp3 - newGoodsToAdd
                End If
                ' In the first example column 2 drops from 60 to 44 and column 3 from 40 to 36.
                temp4 = temp4 - tempInt5

                If temp3 < 0 Then temp3 = 0
                ' Both amounts are clamped at 0 and then written back into row DaCounter of the
                ' original.
                If temp4 < 0 Then temp4 = 0

                'Edit the original numbers
                game.Data.StringListObj(stringList_MTH_Found_Goods).Data(DaCounter, 2) = temp3.ToString
                game.Data.StringListObj(stringList_MTH_Found_Goods).Data(DaCounter, 3) = temp4.ToString
            End If
        Next


        'We need a name for the new MTH
        Dim tempString As String
        Dim nameList As SimpleStringList
        Dim tempString2 As String
        Dim rndNumber As Integer
        Dim rndNumber2 As Integer

        ' Candidate names for the new MTH; the loop below drops every candidate that an existing
        ' MTH already uses.
        nameList = New SimpleStringList

        nameList.Add("Azure", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Crabs", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Islander", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Faraway", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Seabound", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Blowfish", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Iron Marines", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Wavehold", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Seafall", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Boot", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Lost Boys", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Whalonia", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Fishnight", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Marine Realm", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Crypton", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Farshelf", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Boatfolk", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Floaters", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Omega", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Blacknight", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Blue Star", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Waterdown", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Wrathland", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Grayline", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Metal Anchor", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Salting", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Bartertown", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Fringers", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Slooper", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Tollmen", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Deepfolk", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Blotter", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Blue Moon", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Oceanus", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Bulkhaul", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Cargosh", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Trans Maritime", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Blue Hansa", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Minoli Boys", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Crimson Tide", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Sandy Beach", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Lost Atol", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Gray Team", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Captain's Crew", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Sharrock Clan", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Das Cargo", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Battle Mode", 100, 0, 0, 0, 0, 0, True, False)
        nameList.Add("Shiptide", 100, 0, 0, 0, 0, 0, True, False)

        ' Reads column 3 of each MTH row, the column this method writes the name into; blank names
        ' skip the check.
        For DaCounter = 0 To game.Data.StringListObj(stringList_MTHs_Found).Length
            tempString = game.Data.StringListObj(stringList_MTHs_Found).Data(DaCounter, 3)
            If tempString.Length > 0 Then

                ' The loop walks backward so RemoveNr does not shift entries still to be checked.
                ' Names compare case-insensitively, with or without an affix, so a stored
                ' "Nova Azure" removes "Azure" from the pool.
                For tempCounter = nameList.Counter To 0 Step -1
                    Dim baseName As String = nameList.Id(tempCounter).ToLower
                    Dim storedName As String = tempString.ToLower
                    If storedName = baseName OrElse storedName = "nova " & baseName OrElse storedName = baseName & " company" OrElse storedName = baseName & " ltd." OrElse storedName = "new " & baseName Then nameList.RemoveNr(tempCounter)
                Next
            End If
        Next

        'Name by random
        rndNumber = RandyNumber.Next(0, nameList.Counter + 1)
        ' rndNumber above comes from Next(0, nameList.Counter + 1), treating Counter as the last
        ' index just as the removal loop does, so any remaining candidate can be picked.
        tempString = nameList.Id(rndNumber)


        'Random prefix or suffix
        rndNumber2 = RandyNumber.Next(0, 100)
        tempString2 = ""

        ' Draws below 33 keep the bare name, 33 to 49 add the prefix Nova, 50 to 64 the suffix
        ' Company, 65 to 79 the suffix Ltd., and the rest the prefix New. These are the same forms
        ' the removal check matches, so a name in any form blocks its reuse; Azure with a draw of
        ' 70 becomes Azure Ltd.
        If rndNumber2 >= 33 Then
            If rndNumber2 < 50 Then
                tempString = "Nova " & tempString
            ElseIf rndNumber2 < 65 Then
                tempString = tempString & " Company"
            ElseIf rndNumber2 < 80 Then
                tempString = tempString & " Ltd."
            Else
                tempString = "New " & tempString
            End If
        End If

        ' Stores the name in column 3 of the new MTH row, where later splits check it.
        game.Data.StringListObj(stringList_MTHs_Found).SetData(0, mthNewMaxRow, 3, tempString, False)

    End Sub


    ''' <summary>
    ''' Creates an MTH holding the given credits, gives it seaZoneId and every connected zone that
    ''' qualifies, and only then initialises it with MTH_Init.
    ''' </summary>
    Public Sub Helper_Found_MTH(seaZoneId As Integer, credits As Integer)

        Dim udTemp2, udTemp3, udTemp4, udTemp5, udTemp6 As Integer
        Dim udCheck1 As Boolean

        'Data strings
        Dim stringList_SeaZones As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

        'Trade strings
        Dim stringList_MTHs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim stringList_MTHs_AC As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim stringList_MTHs_Found As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim stringList_MTH_Battles As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0))


        'Navy strings
        Dim stringList_Battles As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 556, 0, 0))
        Dim stringList_BattleGroups As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 557, 0, 0))
        Dim stringList_BattleGroups_AC As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 559, 0, 0))

        Dim stringList_MTH_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))

        'Create the new mthId
        Dim newMthId As Integer
        ' Same id rule as a split, one more than the highest id in column 0 of the 252 list; the
        ' starting zone row added below stores regime 1's id in column 2.
        newMthId = game.Data.StringListObj(stringList_MTHs_Found).GetHighestValue(0, False) + 1

        'Create the new MTH
        game.Data.StringListObj(stringList_MTHs_Found).AddRowWithData(newMthId.ToString(), credits.ToString(), 1.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "",
                        "", "", "", "", "", "", "", "", "", "", "", "", "", "")


        'Add it to the seaZoneTable. This will make it known to the MTH.
        game.Data.StringListObj(stringList_MTH_Data).AddRowWithData(seaZoneId.ToString(), newMthId.ToString(), game.Data.RegimeObj(1).id.ToString)


        ' Flood fill from the zones owned by the new MTH. Each pass scans the whole 253 list, and
        ' any claim sets udCheck1 so another pass runs. The For bound is fixed per pass, so zone
        ' rows appended during a pass are expanded in the next one. The loop ends after a pass
        ' that claims nothing, and a claimed zone now has an owner id above 0, so no zone is
        ' claimed twice.
        udCheck1 = True
        While udCheck1 = True
            udCheck1 = False
            For udLoop1 = 0 To game.Data.StringListObj(stringList_MTH_Data).Length
                udTemp2 = Val(game.Data.StringListObj(stringList_MTH_Data).Data(udLoop1, 0))
                udTemp3 = Val(game.Data.StringListObj(stringList_MTH_Data).Data(udLoop1, 1))
                If udTemp3 = newMthId Then
                    ' The returned ids index rows of the 123 sea zone list, whose column 0 is the
                    ' neighbour's zone id and column 1 a value that must equal 2 for the zone to
                    ' be claimed.
                    Dim tempX As SimpleList = helper_GetZoneNeighbourSlots(udTemp2)
                    For udLoop4 = 0 To tempX.Counter
                        udTemp4 = Val(game.Data.StringListObj(stringList_SeaZones).Data(tempX.Id(udLoop4), 0))
                        udTemp5 = Val(game.Data.StringListObj(stringList_SeaZones).Data(tempX.Id(udLoop4), 1))
                        If udTemp5 = 2 Then
                            udTemp6 = Val(game.Data.StringListObj(stringList_MTH_Data).GetData(0, udTemp4, 1))
                            ' An owner id of 0 or less counts as free, so zones held by another
                            ' MTH stop the fill.
                            If udTemp6 <= 0 Then
                                ' If the 253 list already has a row for the zone, its owner column
                                ' is overwritten; otherwise a row is appended with regime 1's id,
                                ' like the starting zone.
                                If game.Data.StringListObj(stringList_MTH_Data).GetData(0, udTemp4, 0) = udTemp4.ToString Then
                                    game.Data.StringListObj(stringList_MTH_Data).SetData(0, udTemp4, 1, newMthId, False)
                                Else
                                    game.Data.StringListObj(stringList_MTH_Data).AddRowWithData(udTemp4.ToString, newMthId.ToString, game.Data.RegimeObj(1).id.ToString)
                                End If
                                udCheck1 = True
                            End If
                        End If
                    Next
                End If
            Next
        End While


        ' Runs after the fill, once every zone of the new MTH is recorded in the 253 list.
        MTH_Init(newMthId, True, "", False, False)

    End Sub


    ''' <summary>
    ''' Appends an auction row for MTH tradeId started by regimeId, priced from MonetaryTotal and
    ''' the share of sea zones that MTH holds.
    ''' </summary>
    Public Sub Helper_MTH_AuctionStart(tradeId As Integer, regimeId As Integer)

        'Get the ID of the global stringlists we use in here
        Dim stringList_SeaZones As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        Dim stringList_MTHs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim stringList_MTHs_AC As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim stringList_MTH_Battles As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0))
        Dim stringList_Movements As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 556, 0, 0))
        Dim stringList_BattleGroups As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 557, 0, 0))
        Dim stringList_BattleGroups_AC As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 559, 0, 0))
        Dim stringList_MTH_Data = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim udTemp, udAuctionId As Integer
        Dim udLoop1 As Integer
        Dim udAverageSD As Integer


        udTemp = tradeId
        ' Packs round, regime and trade into decimal fields, so round 12, regime 3 and trade 7
        ' give 12030007; the fields stay apart only while tradeId is below 10000 and regimeId
        ' below 100.
        udAuctionId = game.Data.Round * 1000000 + regimeId * 10000 + udTemp
        udAverageSD = 1

        'We want an average price
        Dim udTempMoney As Integer

        udTempMoney = MonetaryTotal()
        Dim udTempCount1 = game.Data.StringListObj(stringList_SeaZones).Length
        ' udTempCount1 is the Length of the sea zone list, and udTempCount2 counts the 253 rows
        ' whose column 1 is tradeId, the zones that MTH holds.
        Dim udTempCount2 = game.Data.StringListObj(stringList_MTH_Data).GetDataCount(1, udTemp)
        udLoop1 = 1
        If udTempCount2 > 0 And udTempCount1 > 0 And udTempMoney > 0 Then
            ' The / operator divides as Double, so the zone share stays fractional rather than
            ' truncating to 0; 60000 with 10 of 100 zones gives 6000, then 1000 after dividing by
            ' 6.
            udAverageSD = udTempMoney * (udTempCount2 / udTempCount1)
            udAverageSD = CInt(udAverageSD / 6)

            ' Each threshold above 800 halves the excess in turn and 1400 caps the result: 1000
            ' becomes 900, while 2400 becomes 1600, then 1300, then 1250.
            If udAverageSD > 800 Then udAverageSD = 800 + ((udAverageSD - 800) * 0.5)
            If udAverageSD > 1000 Then udAverageSD = 1000 + ((udAverageSD - 1000) * 0.5)
            If udAverageSD > 1200 Then udAverageSD = 1200 + ((udAverageSD - 1200) * 0.5)
            If udAverageSD > 1400 Then udAverageSD = 1400
        Else
            udAverageSD = 250
        End If
        ' A zero count or zero money falls back to 250, and 250 is also the floor for small
        ' computed prices.
        If udAverageSD < 250 Then udAverageSD = 250

        ' udLoop1 is set to 1 above, so the row is added on every call and carries 1 in column 5.
        If udLoop1 > 0 Then
            ' Row layout: auction id, the constant 2, regime, MTH id, price, 1, current round and
            ' 1, with the remaining columns blank.
            game.Data.StringListObj(stringList_Movements).AddRowWithData(udAuctionId.ToString(), 2.ToString(), regimeId.ToString(), udTemp.ToString(), udAverageSD.ToString(), udLoop1.ToString(), game.Data.Round.ToString(), 1.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

    End Sub

End Class
