' Sets up a trade house when it is created or re-rolled: it decides whether to run, scales ships
' and stock from the house's gold, rolls personality values, up to two governance traits and a
' weighted feat, names and links a leader record, and writes starting relations with regimes and
' other houses. Every value goes into string lists resolved once at the top, keyed by the house
' id. Later steps read flags set by earlier ones: traits steer the feat weights and the regime
' relations. Player-created houses are weakened, share stock with the creating regime and pay gold
' for their ships.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass

#Region "2. Official Game Start"
#Region "Commerce"
    ''' <summary>
    ''' Builds one trade house's starting state. playerCreated ties the house to the regime whose
    ''' turn it is. A non-empty seaName replaces the looked-up sea name. shipsAlreadySet keeps the
    ''' existing ships value and trims stock. yesLateCreation lets an already listed house be
    ''' re-rolled after the opening turns.
    ''' </summary>
    Public Sub MTH_Init(ByVal tradeHouseID As Integer, Optional playerCreated As Boolean = False,
                        Optional seaName As String = "", Optional shipsAlreadySet As Boolean = False,
                        Optional yesLateCreation As Boolean = False)

        ' regID1, regID2 and regFound are reused. regID1 first holds other houses' ids in the
        ' relation loop, then all three hold the numbers written to house columns 7 to 9.
        Dim regID1 As Integer
        Dim regID2 As Integer
        Dim regFound As Integer

        Dim dataLibrary As String = "SE_Data"
        Dim tradeLibrary As String = "SE_Trade"

        ' Each list is resolved once from a library name and list number through CheckStringlistID
        ' and GetStringListByID. The resulting indexes address game.Data.StringListObj for the
        ' rest of the method.
        Dim stringlistOP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLibrary, 123, 0, 0))
        Dim stringlistStat As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLibrary, 143, 0, 0))
        Dim stringlist29 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLibrary, 308, 0, 0))
        Dim stringlist30 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLibrary, 156, 0, 0))
        Dim stringlist73 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLibrary, 160, 0, 0))
        Dim stringlist67 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLibrary, 157, 0, 0))

        Dim stringlistEld As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tradeLibrary, 251, 0, 0))
        Dim stringlistHouse As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tradeLibrary, 252, 0, 0))
        Dim stringlistHouseRel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tradeLibrary, 253, 0, 0))
        Dim stringlistHouseStats As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tradeLibrary, 254, 0, 0))
        Dim stringlistRetinueMembers As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        Dim stringlistHouseScripts As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim stringlistH As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim stringlistRandom As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))

        ' Rows 101 and 102, column 2, of the SE_Random list act as switches. Any value above zero
        ' changes aggression, feat weights and piracy further down.
        Dim randomCrueltyValueat101 As Integer = Val(game.Data.StringListObj(stringlistRandom).GetData(0, 101, 2))
        Dim randomLoyaltyValueat102 As Integer = Val(game.Data.StringListObj(stringlistRandom).GetData(0, 102, 2))

        Dim stringlist36 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0))
        Dim stringlist4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLibrary, 196, 0, 0))

        'First: init values
        Dim gold As Integer = Val(game.Data.StringListObj(stringlistHouse).GetData(0, tradeHouseID, 1))
        Dim tempX As Integer

        ' A house already in the house list is only re-rolled when it is player-created, during
        ' round 1 up to turn 2, or with yesLateCreation. Example: an existing house in round 1,
        ' turn 3 meets Turn > 2, so the method returns unless yesLateCreation is set. A house with
        ' no row (FindRow gives -1) always continues.
        If game.Data.StringListObj(stringlistHouse).FindRow(0, tradeHouseID) > -1 And Not playerCreated Then
            If game.Data.Round > 1 Or game.Data.Turn > 2 Then
                If Not yesLateCreation Then
                    Exit Sub
                End If
            End If
        End If

        ' Modifier starts at one per thousand gold plus 2, gains 1, loses 3 for player-created
        ' houses, and has a floor of 1. CInt rounds halves to even, so 2500 gold gives CInt(2.5) =
        ' 2 and a Modifier of 5.
        Dim Modifier As Integer = CInt(gold / 1000) + 2
        'For playercreated houses weaken them somewhat
        Modifier += 1
        If playerCreated = True Then
            Modifier -= 3
        End If
        If Modifier < 1 Then
            Modifier = 1
        End If
        ' Each band compresses the part above its threshold. The bands run in sequence, so one
        ' value can pass through several. Example: 50000 gold gives 53; above 10 it becomes 10 +
        ' CInt(43 * 0.75) = 42; above 20 it becomes 20 + CInt(22 * 0.62) = 34 and stops there. The
        ' final cap is 200.
        If Modifier > 10 Then
            Modifier = 10 + CInt((Modifier - 10) * 0.75)
        End If
        If Modifier > 20 Then
            Modifier = 20 + CInt((Modifier - 20) * 0.62)
        End If
        If Modifier > 40 Then
            Modifier = 40 + CInt((Modifier - 40) * 0.5)
        End If
        If Modifier > 70 Then
            Modifier = 70 + CInt((Modifier - 70) * 0.37)
        End If
        If Modifier > 110 Then
            Modifier = 110 + CInt((Modifier - 110) * 0.25)
        End If
        If Modifier > 160 Then
            Modifier = 160 + CInt((Modifier - 160) * 0.125)
        End If
        If Modifier > 200 Then
            Modifier = 200
        End If


        ' Stock is a tenth of Modifier plus a random draw, floored at 5 and then compressed in
        ' bands like Modifier. Example: Modifier 34 with a draw of 8 gives 3 + 8 = 11, below every
        ' band. Modifier 200 with a draw of 8 gives 28, then 12 + 8 = 20, then 15 + CInt(5 / 3) =
        ' 17.
        Dim currentStockAmount As Integer = CInt(Modifier / 10) + (DrawMod.RandyNumber.Next(1, 9))


        If currentStockAmount < 5 Then
            currentStockAmount = 5
        End If
        If currentStockAmount > 12 Then
            currentStockAmount = 12 + CInt((currentStockAmount - 12) / 2)
        End If
        If currentStockAmount > 15 Then
            currentStockAmount = 15 + CInt((currentStockAmount - 15) / 3)
        End If
        If currentStockAmount > 18 Then
            currentStockAmount = 18 + CInt((currentStockAmount - 18) / 4)
        End If
        If currentStockAmount > 20 Then
            currentStockAmount = 20
        End If

        ' With ships already in place, stock is cut to about two thirds and rounded up, so 11
        ' becomes Ceiling(7.26) = 8.
        If shipsAlreadySet = True Then
            currentStockAmount = Math.Ceiling(currentStockAmount * 0.66)
        End If
        ' Modifier is compressed a second time, after stock has been derived from it. This smaller
        ' value becomes the ships count and the gold charge for player houses. Example: 34 becomes
        ' 10 + CInt(24 * 0.66) = 26, then 20 + CInt(6 * 0.5) = 23.
        If Modifier > 10 Then
            Modifier = 10 + CInt((Modifier - 10) * 0.66)
        End If
        If Modifier > 20 Then
            Modifier = 20 + CInt((Modifier - 20) * 0.5)
        End If


        Dim theHouseID As Integer = tradeHouseID
        ' Per-house scalars go into stringlistH through SetData2. Each call pairs column 0 with
        ' the house id, column 1 with the key name and column 2 with the value.
        game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "roundCreated", 2, game.Data.Round, True)


        ' Aggression is a plain draw. It is redrawn from 50 upward when the loyalty switch is on,
        ' then halved when the cruelty switch is on. Under Option Strict Off the halving uses
        ' floating division and banker's rounding, so 75 becomes 38.
        Dim HouseAggression As Integer = DrawMod.RandyNumber.Next(0, 100)
        If randomLoyaltyValueat102 > 0 Then HouseAggression = DrawMod.RandyNumber.Next(50, 100)
        If randomCrueltyValueat101 > 0 Then HouseAggression /= 2

        game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "aggression", 2, HouseAggression, True)
        ' ownStock and totalStock are written again with the computed stock later in this method.
        game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "totalStock", 2, 10, True)
        game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "ownStock", 2, 10, True)

        game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "expansionist", 2, DrawMod.RandyNumber.Next(1, 100), True)
        ' Half the time greed is drawn from the lower range only, which skews it towards small
        ' values. Feat 11 can replace it again later.
        If DrawMod.RandyNumber.Next(1, 100) > 50 Then
            game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "greed", 2, DrawMod.RandyNumber.Next(1, 50), True)
        Else
            game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "greed", 2, DrawMod.RandyNumber.Next(1, 100), True)
        End If
        game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "currentElderSupport", 2, DrawMod.RandyNumber.Next(10, 80), True)
        game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "newElderSupport", 2, DrawMod.RandyNumber.Next(5, 30), True)
        game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "skill", 2, DrawMod.RandyNumber.Next(1, 100), True)


        Dim newLeaderID As Integer = 0
        ' The leader record is the row of stringlist4 whose column 14 holds 100000 plus the house
        ' id, which is the link written further down. When the lookup yields less than 1, a new id
        ' comes from checkHardcodedIF, so a re-run for the same house reuses its leader.
        tempX = Val(game.Data.StringListObj(stringlist4).GetData2(14, 100000 + tradeHouseID, 27, 1, 0))
        If tempX < 1 Then
            newLeaderID = checkHardcodedIF(WhichHardCoded.HardCoded_ModSESavedNextHardCodedStringList, -1, 0, 0, -1)
        Else
            newLeaderID = tempX
        End If
        game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "leader", 2, newLeaderID, True)


        Dim houseFlag As Integer

        Dim visibleSeas As SimpleList
        ' Player-created houses ask which seas the current turn's regime can see; other houses
        ' pass -1.
        If playerCreated Then
            visibleSeas = OceanStories_CanRegSee(game.Data.RegimeObj(game.Data.Turn).id, theHouseID, True, False)
        Else
            visibleSeas = OceanStories_CanRegSee(-1, theHouseID, True, False)
        End If

        Dim seaStringOne As String
        ' Without a seaName, the name comes from column 7 of the first visible sea's row. A dash,
        ' or a value shorter than 3 characters, falls back to column 3 of the house row.
        If seaName.Length < 1 Then
            seaStringOne = game.Data.StringListObj(stringlistOP).GetData(0, visibleSeas.Id(0), 7)
            'If sea is unknown,get from town data
            If seaStringOne = "-" Or seaStringOne.Length < 3 Then seaStringOne = game.Data.StringListObj(stringlistHouse).GetData(0, theHouseID, 3)
            ' Left(s, InStr - 2) drops the bracket and the character before it. 'Grey Sea (North)'
            ' has '(' at position 10 and becomes the 8 characters 'Grey Sea'.
            If InStr(seaStringOne, "(") > 0 Then
                seaStringOne = Left(seaStringOne, InStr(seaStringOne, "(") - 2)
            End If
        Else
            seaStringOne = seaName
        End If


        Dim tempString As String = ""
        Dim houseShipName As String = ""

        ' Sixteen naming patterns are tested in turn. The last uses >=, so any selector of 15 or
        ' more still gets a name.
        Dim seaName_NameChoicesRandomSelector As Integer = DrawMod.RandyNumber.Next(0, 16)

        If seaName_NameChoicesRandomSelector = 0 Then houseShipName = "Al " & seaStringOne
        If seaName_NameChoicesRandomSelector = 1 Then houseShipName = "of the " & seaStringOne
        If seaName_NameChoicesRandomSelector = 2 Then houseShipName = "Bin " & seaStringOne
        If seaName_NameChoicesRandomSelector = 3 Then houseShipName = "Mac " & seaStringOne
        If seaName_NameChoicesRandomSelector = 4 Then houseShipName = "Tir " & seaStringOne
        If seaName_NameChoicesRandomSelector = 5 Then houseShipName = "de la " & seaStringOne
        If seaName_NameChoicesRandomSelector = 6 Then houseShipName = "of Clan " & seaStringOne
        If seaName_NameChoicesRandomSelector = 7 Then houseShipName = "del " & seaStringOne
        If seaName_NameChoicesRandomSelector = 8 Then houseShipName = "da Crew " & seaStringOne
        If seaName_NameChoicesRandomSelector = 9 Then houseShipName = "Tribbu " & seaStringOne
        If seaName_NameChoicesRandomSelector = 10 Then houseShipName = "Secta " & seaStringOne
        If seaName_NameChoicesRandomSelector = 11 Then houseShipName = "of Gang " & seaStringOne
        If seaName_NameChoicesRandomSelector = 12 Then houseShipName = "of the " & seaStringOne & " Clan"
        If seaName_NameChoicesRandomSelector = 13 Then houseShipName = "of " & seaStringOne & " Crew"
        If seaName_NameChoicesRandomSelector = 14 Then houseShipName = "da " & seaStringOne & " Outfit"
        If seaName_NameChoicesRandomSelector >= 15 Then houseShipName = "of " & seaStringOne & " Folks"

        ' The leader row gets the house name in column 4, 1 in column 8, and the house id plus
        ' 100000 in column 14. Column 14 is the key the leader lookup above searches for.
        game.Data.StringListObj(stringlist4).SetData(0, newLeaderID, 4, houseShipName, False)
        game.Data.StringListObj(stringlist4).SetData(0, newLeaderID, 8, 1, False)
        game.Data.StringListObj(stringlist4).SetData(0, newLeaderID, 14, tradeHouseID + 100000, False)

        'Also, assign the HouseName to the Town here too
        game.Data.StringListObj(stringlistHouse).SetData(0, tradeHouseID, 3, seaStringOne, False)


        ' When ships were already set, their count is kept and Modifier only feeds the gold charge
        ' below.
        If shipsAlreadySet = False Then
            game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1, "ships", 2, Modifier, True)
        End If

        ' Stock goes to both keys, so a new house starts owning all of it. Player houses split it
        ' again further down.
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1, "ownStock", 2, currentStockAmount, True)
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1, "totalStock", 2, currentStockAmount, True)
        Dim govTrait As Integer


        ' About two times in three, the house draws two traits instead of one.
        Dim traitDrawCount As Integer = 1
        Dim featIsBasicallySet As Integer = 0
        If DrawMod.RandyNumber.Next(0, 100) < 66 Then traitDrawCount = 2
        ' All nine trait keys are cleared first, so a re-run leaves only the newly drawn traits at
        ' 1.
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1,
                                                      "democracy", 2, 0, True)
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1,
                                                      "autocracy", 2, 0, True)
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1,
                                                      "meritocracy", 2, 0, True)
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1,
                                                      "enforcement", 2, 0, True)
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1,
                                                      "commerce", 2, 0, True)
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1,
                                                      "government", 2, 0, True)
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1,
                                                      "fist", 2, 0, True)
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1,
                                                      "mind", 2, 0, True)
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1,
                                                      "heart", 2, 0, True)
        Dim foundFistGovernment As Boolean = False
        Dim foundCommerceGovernemnt As Boolean = False
        Dim foundEnforcementGovernment As Boolean = False
        Dim foundGovernmentGovernment As Boolean = False
        Dim foundDemocracyGovernement As Boolean = False
        Dim foundAutocracyGovernemnt As Boolean = False
        Dim foundMeritocracyGovernment As Boolean = False
        Dim foundMindGovernment As Boolean = False
        Dim foundHeartGovernment As Boolean = False
        Dim foundOtherGovernment As Boolean = False

        Dim leftRight As String
        ' Traits come in three groups of three: values 1-3, 4-6 and 7-9. featIsBasicallySet
        ' records the group of the last trait taken, and a draw from that same group is skipped.
        ' So a house gets at most two traits and never two from one group. Example: draws 2 then 3
        ' give autocracy only; draws 2 then 8 give autocracy and mind.
        For q = 1 To traitDrawCount
            leftRight = ""
            govTrait = DrawMod.RandyNumber.Next(1, 10)

            If govTrait = 1 And featIsBasicallySet <> 1 Then leftRight = "democracy" : featIsBasicallySet = 1 : foundDemocracyGovernement = True
            If govTrait = 2 And featIsBasicallySet <> 1 Then leftRight = "autocracy" : featIsBasicallySet = 1 : foundAutocracyGovernemnt = True
            If govTrait = 3 And featIsBasicallySet <> 1 Then leftRight = "meritocracy" : featIsBasicallySet = 1 : foundMeritocracyGovernment = True

            If govTrait = 4 And featIsBasicallySet <> 2 Then leftRight = "enforcement" : featIsBasicallySet = 2 : foundEnforcementGovernment = True
            If govTrait = 5 And featIsBasicallySet <> 2 Then leftRight = "commerce" : featIsBasicallySet = 2 : foundCommerceGovernemnt = True
            If govTrait = 6 And featIsBasicallySet <> 2 Then leftRight = "government" : featIsBasicallySet = 2 : foundGovernmentGovernment = True

            If govTrait = 7 And featIsBasicallySet <> 3 Then leftRight = "fist" : featIsBasicallySet = 3 : foundFistGovernment = True
            If govTrait = 8 And featIsBasicallySet <> 3 Then leftRight = "mind" : featIsBasicallySet = 3 : foundMindGovernment = True
            If govTrait = 9 And featIsBasicallySet <> 3 Then leftRight = "heart" : featIsBasicallySet = 3 : foundHeartGovernment = True


            ' Only a trait that was taken writes a 1. A skipped draw leaves leftRight empty and
            ' writes nothing.
            If leftRight.Length > 0 Then game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1,
                                                                                        leftRight, 2, 1, True)

        Next

        'Pick the house feat
        Dim settingValue2 As Integer = Val(game.Data.StringListObj(stringlist30).GetData(0, 2, 2))
        ' Rows 2, 3, 4 and 45 of settings list 156 gate feats 2 and 5 and sub-feat 1.
        Dim settingValue4 As Integer = Val(game.Data.StringListObj(stringlist30).GetData(0, 4, 2))
        Dim settingValue3 As Integer = Val(game.Data.StringListObj(stringlist30).GetData(0, 3, 2))
        Dim settingValue45 As Integer = Val(game.Data.StringListObj(stringlist30).GetData(0, 45, 2))
        ' Feats 1, 3, 7 and 12 always enter the weighted list, with feat 1 at double weight. The
        ' others enter only when settings, traits or the cruelty and loyalty switches allow, and
        ' the loyalty switch doubles feats 4 and 8. Example: a house with only the commerce trait,
        ' no switches, and settings that exclude 2 and 5 draws from feats 1, 3, 4, 7 and 12 with
        ' weights 200, 100, 100, 100 and 100.
        Dim featList As New SimpleList
        featList.AddWeight(1, 200, 0, 0, 0, 0, 0, True, False, False)
        If settingValue3 <= 1 Or (settingValue4 >= 0 And settingValue4 <= 1) Then
            featList.AddWeight(2, 200, 0, 0, 0, 0, 0, True, False, False)
        End If
        featList.AddWeight(3, 100, 0, 0, 0, 0, 0, True, False, False)
        If Not foundEnforcementGovernment And randomCrueltyValueat101 < 1 Then
            If randomLoyaltyValueat102 > 0 Then
                featList.AddWeight(4, 200, 0, 0, 0, 0, 0, True, False, False)
            Else
                featList.AddWeight(4, 100, 0, 0, 0, 0, 0, True, False, False)
            End If
        End If
        If settingValue45 > 0 Then
            featList.AddWeight(5, 100, 0, 0, 0, 0, 0, True, False, False)
        End If
        If foundDemocracyGovernement Or foundEnforcementGovernment Then
            featList.AddWeight(6, 100, 0, 0, 0, 0, 0, True, False, False)
        End If
        featList.AddWeight(7, 100, 0, 0, 0, 0, 0, True, False, False)
        If (foundFistGovernment Or foundAutocracyGovernemnt) AndAlso randomCrueltyValueat101 < 1 Then
            If randomLoyaltyValueat102 > 0 Then
                featList.AddWeight(8, 200, 0, 0, 0, 0, 0, True, False, False)
            Else
                featList.AddWeight(8, 100, 0, 0, 0, 0, 0, True, False, False)
            End If
        End If
        If foundMeritocracyGovernment Or foundMindGovernment Or foundGovernmentGovernment Then
            featList.AddWeight(9, 100, 0, 0, 0, 0, 0, True, False, False)
        End If
        If foundOtherGovernment Or foundGovernmentGovernment Then
            featList.AddWeight(10, 100, 0, 0, 0, 0, 0, True, False, False)
        End If
        If foundHeartGovernment Then
            featList.AddWeight(11, 100, 0, 0, 0, 0, 0, True, False, False)
        End If
        featList.AddWeight(12, 100, 0, 0, 0, 0, 0, True, False, False)
        Dim featID As Integer = featList.GetRandomIdbasedOnWeight()
        Dim subFeatID As Integer = 0
        ' Only feat 1 carries a sub-feat; every other feat stores subfeat 0. Sub-feat 1 is offered
        ' only when setting 2 is above -1 and setting 45 is above 0.
        If featID = 1 Then
            Dim subFeatList As New SimpleList
            If settingValue2 > -1 And settingValue45 > 0 Then
                subFeatList.AddWeight(1, 100, 0, 0, 0, 0, 0, True, False, False)
            End If
            subFeatList.AddWeight(2, 100, 0, 0, 0, 0, 0, True, False, False)
            subFeatList.AddWeight(3, 100, 0, 0, 0, 0, 0, True, False, False)
            subFeatList.AddWeight(4, 100, 0, 0, 0, 0, 0, True, False, False)
            subFeatID = subFeatList.GetRandomIdbasedOnWeight()
        End If
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1, "feat", 2, featID, True)
        game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1, "subfeat", 2, subFeatID, True)
        ' Feat 11 and the meritocracy trait overwrite values rolled earlier, so these writes must
        ' stay after the first greed, aggression and skill writes.
        If featID = 11 Then
            game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "greed", 2, DrawMod.RandyNumber.Next(1, 33), True)
            game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "aggression", 2, DrawMod.RandyNumber.Next(1, 33), True)
        End If
        If foundMeritocracyGovernment Then
            game.Data.StringListObj(stringlistH).SetData2(0, theHouseID, 1, "skill", 2, DrawMod.RandyNumber.Next(51, 100), True)
        End If

        'Values that will be setup for the regimes
        Dim newPiracy As Integer
        Dim newPiracyModifier As Integer

        Dim raceRegime As Integer
        ' Traits shift a shared piracy modifier and a friendliness offset once. Each regime then
        ' adds its own draw on top.
        newPiracyModifier = DrawMod.RandyNumber.Next(-20, 20)

        Dim foundFriendlyType As Integer = DrawMod.RandyNumber.Next(-10, 10)
        If foundFistGovernment = True Then
            foundFriendlyType -= 10
            newPiracyModifier += 15
        End If
        If foundCommerceGovernemnt = True Then
            foundFriendlyType += 10
        End If
        If foundEnforcementGovernment = True Then
            newPiracyModifier -= 15
        End If

        ' Only regimes whose column 1 in list 143 equals 1 get a relation and a piracy entry for
        ' this house. The entries go into the house scripts list, keyed by house id, regime id and
        ' key name. Piracy is clamped to -50..50. Example: a modifier of 18, plus 15 for fist, a
        ' draw of 10 and 10 for the loyalty switch gives 53, which is stored as 50.
        For q = 0 To game.Data.RegimeCounter
            raceRegime = Val(game.Data.StringListObj(stringlistStat).GetData(0, game.Data.RegimeObj(q).id, 1))

            newPiracy = DrawMod.RandyNumber.Next(-15, 15) + newPiracyModifier
            If randomCrueltyValueat101 > 0 Then newPiracy -= 20
            If randomLoyaltyValueat102 > 0 Then newPiracy += 10
            If newPiracy < -50 Then newPiracy = -50
            If newPiracy > 50 Then newPiracy = 50


            If raceRegime = 1 Then
                game.Data.StringListObj(stringlistHouseScripts).SetData3(0, tradeHouseID, 1, game.Data.RegimeObj(q).id, 2, "relation", 3, (-10 + DrawMod.RandyNumber.Next(0, 20) + foundFriendlyType), True)
                game.Data.StringListObj(stringlistHouseScripts).SetData3(0, tradeHouseID, 1, game.Data.RegimeObj(q).id, 2, "piracy", 3, newPiracy, True)
            End If
        Next

        'Relations with the other ship houses
        For p = 0 To game.Data.StringListObj(stringlistHouse).Length
            ' Every other row of the house list with column 2 equal to 1 gets one relation value.
            ' It is written in both directions so the two houses agree. Roughly one time in ten
            ' each, the base draw gets an extra -10 or +10, and both can apply and cancel out.
            houseFlag = Val(game.Data.StringListObj(stringlistHouse).Data(p,
                                                                       2))

            regID1 = Val(game.Data.StringListObj(stringlistHouse).Data(p, 0))
            If houseFlag = 1 And regID1 <> tradeHouseID Then
                newPiracy = -10 + DrawMod.RandyNumber.Next(0, 20)
                If DrawMod.RandyNumber.Next(0, 100) < 10 Then
                    newPiracy -= 10
                End If
                If DrawMod.RandyNumber.Next(0, 100) < 10 Then
                    newPiracy += 10
                End If
                game.Data.StringListObj(stringlist36).SetData3(0, tradeHouseID, 1, regID1, 2, "relation", 3, newPiracy, True)
                game.Data.StringListObj(stringlist36).SetData3(0, regID1, 1, tradeHouseID, 2, "relation", 3, newPiracy, True)
            End If
        Next

        ' For a player house, half the stock goes to the creating regime. The division is floating
        ' and rounds half to even, so 7 gives 4 to the regime and keeps 3, while 5 gives 2 and
        ' keeps 3. That regime also gets comm 1, relation 25 and 100 influence points, replacing
        ' any relation set in the regime loop.
        If playerCreated = True Then
            Dim currentShipCount As Integer = currentStockAmount / 2
            game.Data.StringListObj(stringlistH).SetData2(0, tradeHouseID, 1, "ownStock", 2, currentStockAmount - currentShipCount, True)
            game.Data.StringListObj(stringlistHouseScripts).SetData3(0, tradeHouseID, 1, game.Data.RegimeObj((game.Data.Turn)).id, 2, "stock", 3, currentShipCount, True)

            game.Data.StringListObj(stringlistHouseScripts).SetData3(0, tradeHouseID, 1, game.Data.RegimeObj((game.Data.Turn)).id, 2, "comm", 3, 1, True)
            game.Data.StringListObj(stringlistHouseScripts).SetData3(0, tradeHouseID, 1, game.Data.RegimeObj((game.Data.Turn)).id, 2, "relation", 3, 25, True)
            game.Data.StringListObj(stringlistHouseScripts).SetData3(0, tradeHouseID, 1, game.Data.RegimeObj((game.Data.Turn)).id, 2, "influencePoints", 3, 100, True)
            ' Example: a final Modifier of 23 costs 23 * 900 = 20700 gold, written back to column
            ' 1 of the house row.
            gold -= Modifier * 900 'We assume that startitem is 1000. 900 for the original ship than.
            game.Data.StringListObj(stringlistHouse).SetData(0, tradeHouseID, 1, gold, False)
        End If

        ' This block fills columns 5 to 9 only while column 5 of the house row is below 1. Once
        ' column 5 holds a picture id, later runs skip it.
        If CInt(game.Data.Designer) >= 151 Then
            tempX = game.Data.StringListObj(stringlistHouse).FindRow(0, tradeHouseID)
            If Val(game.Data.StringListObj(stringlistHouse).Data(tempX, 5)) < 1 Then
                ' Slots 0 to 19 start with equal weight. Each flagged house whose column 5 is
                ' already set removes its column 6 slot, so a slot is not repeated while free ones
                ' remain.
                Dim teeList As New SimpleList
                Dim chosenOneHasBeen As Integer
                For w = 0 To 19
                    teeList.Add(w, 100, 0, 0, 0, 0, 0, True, False)
                Next w
                For w = 0 To game.Data.StringListObj(stringlistHouse).Length
                    houseFlag = Val(game.Data.StringListObj(stringlistHouse).Data(w, 2))
                    If houseFlag = 1 Then
                        chosenOneHasBeen = Val(game.Data.StringListObj(stringlistHouse).Data(w, 5))
                        regID1 = Val(game.Data.StringListObj(stringlistHouse).Data(w, 6))
                        If chosenOneHasBeen > 0 Then
                            newLeaderID = teeList.FindNr(regID1, -1, -1, -1, -1, -1)
                            If newLeaderID > -1 Then
                                teeList.RemoveNr(newLeaderID)
                            End If
                        End If
                    End If
                Next w

                ' newLeaderID is reused here as the chosen slot. When Counter is -1, the plain
                ' random draw stands instead of a weighted pick.
                newLeaderID = DrawMod.RandyNumber.Next(1, 20)
                If teeList.Counter > -1 Then newLeaderID = teeList.GetRandomIdbasedOnWeight()

                tempX = game.Data.StringListObj(stringlistHouse).FindRow(0, tradeHouseID)

                ' Column 5 receives the picture id found for SE_Navy; column 6 receives the chosen
                ' slot.
                game.Data.StringListObj(stringlistHouse).Data(tempX, 5) = game.Data.FindEventPic(WhichMap.map_SmallPic, "SE_Navy").ToString
                game.Data.StringListObj(stringlistHouse).Data(tempX, 6) = newLeaderID.ToString

                ' The three numbers start from random draws offset by 120, 120 and 115. One of
                ' them is raised to at least 240, with odds of about a third for regID1, a third
                ' for regID2 and the rest for regFound. Two times in three, one of the other two
                ' is then lowered to at most 80.
                regID1 = DrawMod.RandyNumber.Next(0, 133) + 120
                regID2 = DrawMod.RandyNumber.Next(0, 133) + 120
                regFound = DrawMod.RandyNumber.Next(0, 138) + 115

                If DrawMod.RandyNumber.Next(0, 100) < 33 Then
                    regID1 = Math.Max(240, regID1)

                    If DrawMod.RandyNumber.Next(0, 100) >= 33 Then
                        If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                            regID2 = Math.Min(80, regID2)
                        Else
                            regFound = Math.Min(80, regFound)
                        End If
                    End If
                ElseIf DrawMod.RandyNumber.Next(0, 100) < 50 Then
                    regID2 = Math.Max(240, regID2)

                    If DrawMod.RandyNumber.Next(0, 100) >= 33 Then
                        If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                            regID1 = Math.Min(80, regID1)
                        Else
                            regFound = Math.Min(80, regFound)
                        End If
                    End If
                Else
                    regFound = Math.Max(240, regFound)

                    If DrawMod.RandyNumber.Next(0, 100) >= 33 Then
                        If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                            regID2 = Math.Min(80, regID2)
                        Else
                            regID1 = Math.Min(80, regID1)
                        End If
                    End If
                End If

                ' While the slot list is not empty, the random numbers are replaced by a fixed
                ' triple chosen by the house's row index tempX, not by the slot. Rows past 19 keep
                ' the random values.
                If teeList.Counter > -1 Then
                    If tempX = 0 Then
                        regID1 = 255
                        regID2 = 200
                        regFound = 200
                    End If
                    If tempX = 1 Then
                        regID1 = 200
                        regID2 = 255
                        regFound = 200
                    End If
                    If tempX = 2 Then
                        regID1 = 200
                        regID2 = 200
                        regFound = 255
                    End If
                    If tempX = 3 Then
                        regID1 = 155
                        regID2 = 200
                        regFound = 200
                    End If
                    If tempX = 4 Then
                        regID1 = 200
                        regID2 = 155
                        regFound = 200
                    End If
                    If tempX = 5 Then
                        regID1 = 200
                        regID2 = 200
                        regFound = 155
                    End If
                    If tempX = 6 Then
                        regID1 = 225
                        regID2 = 225
                        regFound = 120
                    End If
                    If tempX = 7 Then
                        regID1 = 255
                        regID2 = 120
                        regFound = 225
                    End If
                    If tempX = 8 Then
                        regID1 = 120
                        regID2 = 225
                        regFound = 225
                    End If
                    If tempX = 9 Then
                        regID1 = 215
                        regID2 = 100
                        regFound = 100
                    End If
                    If tempX = 10 Then
                        regID1 = 100
                        regID2 = 100
                        regFound = 215
                    End If
                    If tempX = 11 Then
                        regID1 = 100
                        regID2 = 215
                        regFound = 215
                    End If
                    If tempX = 12 Then
                        regID1 = 180
                        regID2 = 140
                        regFound = 120
                    End If
                    If tempX = 13 Then
                        regID1 = 120
                        regID2 = 140
                        regFound = 180
                    End If
                    If tempX = 14 Then
                        regID1 = 180
                        regID2 = 200
                        regFound = 180
                    End If
                    If tempX = 15 Then
                        regID1 = 80
                        regID2 = 200
                        regFound = 220
                    End If
                    If tempX = 16 Then
                        regID1 = 180
                        regID2 = 200
                        regFound = 220
                    End If
                    If tempX = 17 Then
                        regID1 = 140
                        regID2 = 210
                        regFound = 190
                    End If
                    If tempX = 18 Then
                        regID1 = 130
                        regID2 = 170
                        regFound = 170
                    End If
                    If tempX = 19 Then
                        regID1 = 80
                        regID2 = 130
                        regFound = 250
                    End If
                End If

                ' Columns 7, 8 and 9 of the house row take regID1, regID2 and regFound as text.
                game.Data.StringListObj(stringlistHouse).Data(tempX, 7) = regID1.ToString
                game.Data.StringListObj(stringlistHouse).Data(tempX, 8) = regID2.ToString
                game.Data.StringListObj(stringlistHouse).Data(tempX, 9) = regFound.ToString
            End If
        End If
    End Sub

#End Region

#End Region
End Class
