' Builds two near-identical decision screens in which a maritime trade house offers the current
' regime a paid exploration or recon contract for a naval zone. Each method resolves string-list
' ids, then reads the house name, the targeted zone and the house leader for the house key passed
' as instance1id. It also reads the regime's credits and picks a base (site type 1, else site type
' 32) for the intro and outro text. It then lays out four priced offers and a postpone button from
' top to bottom, advancing the vertical cursor intY. The story id, house key, each offer's cost
' and the mission type are stored as hidden values, and every button is tied to the same
' SE_Present event. Prices scale one shared modifier taken from the house's port and liquidity
' state, and offers the regime cannot afford are shown disabled.
Partial Public Class EventRelatedClass

#Region "Battlefleet: Explore"
    ''' <summary>
    ''' Explore variant with base prices of 50, 80, 125 and 210 credits for 1, 2, 4 and 16 rounds,
    ''' so the base cost per round falls from 50 to about 13.
    ''' </summary>
    Public Sub ExecHardcodedStory_TradeContractMaritime_Explore(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        'get ids from stringlists
        Dim strStringListId = "SE_Data"
        Dim intStringListEventsStorysLevel = CheckStringlistID("SE_IO", 158, 0, 0)
        ' The id of the regime whose turn it is keys the mission lookup, the credits lookup and
        ' the capital search below.
        Dim intActualPlayer = game.Data.RegimeObj(game.Data.Turn).id
        ' Each list id is resolved in two steps: CheckStringlistID maps a library name and number
        ' to an id, and GetStringListByID turns that id into the index used with StringListObj.
        Dim intStringListCharId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 191, 0, 0)) 'CharId in CharacterList
        Dim intStringListCharMainRegimeId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 196, 0, 0)) 'IsRulerOf
        Dim intStringListCultureCharsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 204, 0, 0)) 'Culture_Characters
        intStringListCharId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 191, 0, 0)) 'CharId in CharList
        intStringListCharMainRegimeId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 196, 0, 0)) 'IsRulerOf
        Dim intStringListZoneId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 123, 0, 0))
        Dim intStringListRegimeId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 148, 0, 0))
        Dim intStringListProvId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 144, 0, 0)) 'ProvID 
        Dim intStringListCultureId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 184, 0, 0))
        Dim intStringListCultureId2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 185, 0, 0)) 'CultureId
        Dim intStringListZoneEnvironment = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 189, 0, 0)) 'Environment
        Dim intStringListZoneId2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 188, 0, 0)) 'ZoneID   
        Dim intStringListBaseId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 187, 0, 0)) 'BaseID
        Dim intStringListBaseZoneId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 190, 0, 0)) 'ZONEID
        intStringListBaseId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 187, 0, 0)) 'BaseID
        intStringListBaseZoneId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 190, 0, 0)) 'ZONEID
        Dim intStringListSubRegimeId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 236, 0, 0))
        Dim intStringListSubRegimeSubject = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 238, 0, 0))
        Dim intStringListRegimeOverlordId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 169, 0, 0))
        Dim intStringListRegimeSubjectsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 168, 0, 0))
        Dim intStringListTradeCreditsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 210, 0, 0))
        ' The SE_Trade lists are keyed by house: 252 holds the house names, 550 per-house trade
        ' data such as the leader, and 549 the per-house mission rows.
        Dim intStringListTradeId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim intStringListHouseID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim intStringListHouseTradeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim intStringListHouseMissionID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim intStringListNavyCountChosenId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))

        'get global variables
        Dim strName As String
        Dim strName2 As String
        Dim strZoneDetails As String
        Dim strDescription As String

        ' instance1id is the house key used in column 0 of every house lookup below, so the screen
        ' always describes the house the story instance was raised for.
        Dim intMTH As Integer = instance1id 'will give us the right House_ID for that case
        ' Following the lookup pattern described in the comments below, this reads column 3 of the
        ' row whose column 0 matches the house key, which is shown as the house name.
        Dim strHouseName As String = game.Data.StringListObj(intStringListHouseID).GetData(0, intMTH, 3)

        ' Matches column 0 to the house, column 1 to the current regime and column 2 to
        ' "exploreMeeting", then returns column 3 as a zone key. Val turns non-numeric text into
        ' 0, so a missing match gives zone key 0 rather than an error.
        Dim intIndex As Integer = CInt(Val(game.Data.StringListObj(intStringListHouseMissionID).GetData3(
            0, intMTH, 1, intActualPlayer, 2, "exploreMeeting", 3))) 'Search for explore data and Regime, based on the actual selected house id
        ' Column 7 of the zone row is the zone label used both in the window title and in the
        ' closing sentence of the intro.
        strZoneDetails = game.Data.StringListObj(intStringListZoneId).GetData(0, intIndex, 7)

        ' intIndex is reused here and now holds the character id stored under the "leader" key of
        ' this house's trade data. Helper_GetCharacterName turns that id into the elder's name.
        intIndex = CInt(Val(game.Data.StringListObj(intStringListHouseTradeID).GetData2(0, intMTH, 1, "leader", 2)))
        strName = Helper_GetCharacterName(intIndex)

        ' Credits are read only to decide which offers can be clicked; nothing is deducted on this
        ' screen.
        Dim intCredit1 As Integer = CInt(Val(game.Data.StringListObj(intStringListTradeCreditsId).GetData2(0, intActualPlayer, 1, "credits", 2)))
        Dim intBase1Id As Integer = -1
        Dim intBase2Id As Integer = 1

        'Find Capitol of Actual Player
        intBase1Id = CInt(Val(game.Data.StringListObj(intStringListCultureId).GetData2(1, 1, 2, intActualPlayer, 0))) 'BaseID where SiteType=1 and Regime=intActualPlayer
        ' Val yields 0 when no capital row matches, and any value below 1 falls through to the
        ' harbor search, so intBase1Id stays 0 or negative only if neither search matches.
        If intBase1Id < 1 Then
            intBase1Id = CInt(Val(game.Data.StringListObj(intStringListCultureId).GetData2(1, 32, 2, intActualPlayer, 0))) 'BaseID where SiteType=32[SiteTypeSpaceHarbor] and Regime=intActualPlayer (if no Capitol aviable)
        End If
        strName2 = game.Data.StringListObj(intStringListZoneId2).GetData(0, intBase2Id, 1)

        '------Found missions in storypack SE Data Mission Contract here--------
        'Missions:
        'Explore: 1
        'Recon  : 4

        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)

        ' Helper_TextIntro draws the header for this base and returns the y position where the
        ' body starts, which seeds the running cursor intY.
        Dim intY = Helper_TextIntro(strZoneDetails & " Exploration Contract with MTH", 7, intBase1Id, 0)
        strDescription = "Sir," & ControlChars.CrLf & ControlChars.CrLf
        strDescription = strDescription & "We have started negotiations with" & ControlChars.CrLf & strHouseName & " Maritime Trade House (MTH)." & ControlChars.CrLf
        strDescription = strDescription & "Their Clan Elder's name is " & strName & "." & ControlChars.CrLf
        strDescription &= "The more rounds we hire their services the lower the price will be." & ControlChars.CrLf
        strDescription = strDescription & "The following offers are on the table to explore naval Zone '" & strZoneDetails & "':"

        ' A 20-pixel gap surrounds the body text, and the measured text height is added between
        ' the two gaps so the offers start below however many lines the text wraps to.
        intY += 20
        intY += IO_AddTextAndReturnHeight(strDescription, 0, intY, 800, IO_ColNr.Black, IO_FontNr.Regular)
        intY += 20

        Dim intEventLib As Integer
        Dim fltSupplyPriceMod As Single

        Dim intPrice As Integer
        Dim intRound As Integer

        Dim intIsDisabled As Integer
        Dim strTooltip As String


        ' All five buttons share this event. They are told apart only by their action keys
        ' (EXPLORE1 to EXPLORE16, LATERPLEASE), so those strings must stay in step with whatever
        ' reads the choice.
        intEventLib = CheckGetEventByLib("SE_Present", 517, 0, 0)
        intPrice = 50
        intRound = 1

        intIsDisabled = 0
        ' The modifier is computed once for this house and multiplies every base price below. For
        ' example, a port factor of 1.5 and a liquidity factor of 1.0 give 1.5.
        fltSupplyPriceMod = Maritime_Ports_PriceMod(intMTH, -1, False) * Martime_Liquidity_PriceMod(intMTH) 'Liquidity will only effect the prices of the own capital

        ' The flag is set only here, before the first offer, and is never cleared between offers.
        ' Because the base prices rise, a positive modifier means that once one offer is
        ' unaffordable every later offer is too, so it also stays disabled.
        intIsDisabled = 0

        ' CInt rounds to the nearest integer, with halves going to the even number. With a
        ' modifier of 1.5 this gives 75 credits.
        intPrice = CInt(50.0F * fltSupplyPriceMod)
        intRound = 1
        strTooltip = "Click to sign contract for " & intRound.ToString & " rounds for " & intPrice.ToString & " Credits."
        ' With 100 credits and a modifier of 1.5, the 1-round offer at 75 stays enabled, while the
        ' 2-round offer at 120 and every later offer are disabled with the "Not enough Credits"
        ' tooltip.
        If intCredit1 < intPrice Then
            intIsDisabled = 1
            strTooltip = "Not enough Credits"
        End If
        strDescription = "Pay " & intPrice.ToString & " Credits to explore for " & intRound.ToString & " round."
        ' The button is 200 wide at x 0, and its action key is "EXPLORE" followed by the round
        ' count, which matches the COST hidden key written next.
        IO_AddButton("Explore " & intRound.ToString & " rnd", 0, intY, 200, "EXPLORE" & intRound.ToString, 1, intIsDisabled, strTooltip, intEventLib, 0)
        ' The price shown on the button is also stored under COST plus the round count, so the
        ' stored cost always equals the displayed one.
        IO_AddHidden("COST1", intPrice)
        ' The description sits at x 204, just right of the button and 3 pixels lower. The returned
        ' value plus a fixed 45 moves the cursor to the next offer row.
        intY += IO_AddText(strDescription, 204, intY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        intY += 45

        ' Base price 80 gives 40 credits per round; with a modifier of 1.5 the charge is 120.
        intPrice = CInt(80.0F * fltSupplyPriceMod)
        intRound = 2
        strTooltip = "Click to sign contract for " & intRound.ToString & " rounds for " & intPrice.ToString & " Credits."
        If intCredit1 < intPrice Then
            intIsDisabled = 1
            strTooltip = "Not enough Credits"
        End If
        strDescription = "Pay " & intPrice.ToString & " Credits to explore for " & intRound.ToString & " round."
        IO_AddButton("Explore " & intRound.ToString & " rnd", 0, intY, 200, "EXPLORE" & intRound.ToString, 1, intIsDisabled, strTooltip, intEventLib, 0)
        IO_AddHidden("COST2", intPrice)
        intY += IO_AddText(strDescription, 204, intY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        intY += 45

        ' Base price 125 times 1.5 is 187.5, which CInt rounds to the even number 188.
        intPrice = CInt(125.0F * fltSupplyPriceMod)
        intRound = 4
        strTooltip = "Click to sign contract for " & intRound.ToString & " rounds for " & intPrice.ToString & " Credits."
        If intCredit1 < intPrice Then
            intIsDisabled = 1
            strTooltip = "Not enough Credits"
        End If
        strDescription = "Pay " & intPrice.ToString & " Credits to explore for " & intRound.ToString & " round."
        IO_AddButton("Explore " & intRound.ToString & " rnd", 0, intY, 200, "EXPLORE" & intRound.ToString, 1, intIsDisabled, strTooltip, intEventLib, 0)
        IO_AddHidden("COST4", intPrice)
        intY += IO_AddText(strDescription, 204, intY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        intY += 45

        ' Base price 210 times 1.5 is 315 credits for 16 rounds, about 19.7 per round against 75
        ' for a single round.
        intPrice = CInt(210.0F * fltSupplyPriceMod)
        intRound = 16
        strTooltip = "Click to sign contract for " & intRound.ToString & " rounds for " & intPrice.ToString & " Credits."
        If intCredit1 < intPrice Then
            intIsDisabled = 1
            strTooltip = "Not enough Credits"
        End If
        strDescription = "Pay " & intPrice.ToString & " Credits to explore for " & intRound.ToString & " round."
        IO_AddButton("Explore " & intRound.ToString & " rnd", 0, intY, 200, "EXPLORE" & intRound.ToString, 1, intIsDisabled, strTooltip, intEventLib, 0)
        IO_AddHidden("COST16", intPrice)
        intY += IO_AddText(strDescription, 204, intY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        intY += 45

        ' Mission type 1 marks this screen as an explore contract, so the shared button keys can
        ' be read in the right context.
        IO_AddHidden("DECISION_TYPE", 1)
        ' The postpone button is always enabled, so the regime can leave the screen even when no
        ' offer is affordable.
        IO_AddButton("POSTPONE", 0, intY, 160, "LATERPLEASE", 1, 0, "Tell them we have no interest right now.", intEventLib, 0)
        intY += IO_AddText("Let's cancel this negotiations for now and get back to them at a later time.", 164, intY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        intY += 50

        ' Helper_TextExtro builds the closing text for the same base used in the intro, and that
        ' text is drawn at full width below the postpone row.
        strDescription = Helper_TextExtro(1, intBase1Id)
        ' This is the last element, so intY is not advanced after it.
        IO_AddText(strDescription, 0, intY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub
#End Region

#Region "Battlefleet: Recon"
    ''' <summary>
    ''' Recon variant with the same flow as the explore screen but with base prices of 150, 270, 540
    ''' and 1610 credits for 1, 2, 4 and 16 rounds. Its button keys start with "RECON", it looks up
    ''' the "reconMeeting" mission row, and it records mission type 4.
    ''' </summary>
    Public Sub ExecHardcodedStory_TradeContractMaritime_Recon(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        'get ids from stringlists
        Dim strStringListId = "SE_Data"
        Dim intStringListEventsStorysLevel = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim intActualPlayer = game.Data.RegimeObj(game.Data.Turn).id
        Dim intStringListCharId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 191, 0, 0)) 'CharId in CharacterList
        Dim intStringListCharMainRegimeId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 196, 0, 0)) 'IsRulerOf
        Dim intStringListCultureCharsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 204, 0, 0)) 'Culture_Characters
        intStringListCharId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 191, 0, 0)) 'CharId in CharList
        intStringListCharMainRegimeId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 196, 0, 0)) 'IsRulerOf
        Dim intStringListZoneId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 123, 0, 0))
        Dim intStringListRegimeId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 148, 0, 0))
        Dim intStringListProvId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 144, 0, 0)) 'ProvID 
        Dim intStringListCultureId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 184, 0, 0))
        Dim intStringListCultureId2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 185, 0, 0)) 'CultureId
        Dim intStringListZoneEnvironment = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 189, 0, 0)) 'Environment
        Dim intStringListZoneId2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 188, 0, 0)) 'ZoneID   
        Dim intStringListBaseId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 187, 0, 0)) 'BaseID
        Dim intStringListBaseZoneId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 190, 0, 0)) 'ZONEID
        intStringListBaseId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 187, 0, 0)) 'BaseID
        intStringListBaseZoneId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 190, 0, 0)) 'ZONEID
        Dim intStringListSubRegimeId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 236, 0, 0))
        Dim intStringListSubRegimeSubject = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 238, 0, 0))
        Dim intStringListRegimeOverlordId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 169, 0, 0))
        Dim intStringListRegimeSubjectsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 168, 0, 0))
        Dim intStringListTradeCreditsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strStringListId, 210, 0, 0))
        Dim intStringListTradeId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim intStringListHouseID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim intStringListHouseTradeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim intStringListHouseMissionID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim intStringListNavyCountChosenId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))

        'get global variables
        Dim strName As String
        Dim strName2 As String
        Dim strZoneDetails As String
        Dim strDescription As String

        Dim intMTH As Integer = instance1id 'will give us the right House_ID for that case
        Dim strHouseName As String = game.Data.StringListObj(intStringListHouseID).GetData(0, intMTH, 3)

        ' The mission row must carry "reconMeeting" in column 2. An explore row for the same house
        ' and regime is not matched, so the zone key becomes 0 if only an explore row exists.
        Dim intIndex As Integer = CInt(Val(game.Data.StringListObj(intStringListHouseMissionID).GetData3(
            0, intMTH, 1, intActualPlayer, 2, "reconMeeting", 3))) 'Search for recon data and Regime, based on the actual selected house id
        strZoneDetails = game.Data.StringListObj(intStringListZoneId).GetData(0, intIndex, 7)

        intIndex = CInt(Val(game.Data.StringListObj(intStringListHouseTradeID).GetData2(0, intMTH, 1, "leader", 2)))
        strName = Helper_GetCharacterName(intIndex)

        ' As in the explore screen, credits only gate the buttons and are not spent here.
        Dim intCredit1 As Integer = CInt(Val(game.Data.StringListObj(intStringListTradeCreditsId).GetData2(0, intActualPlayer, 1, "credits", 2)))
        Dim intBase1Id As Integer = -1
        Dim intBase2Id As Integer = 1

        'Find Capitol of Actual Player
        intBase1Id = CInt(Val(game.Data.StringListObj(intStringListCultureId).GetData2(1, 1, 2, intActualPlayer, 0))) 'BaseID where SiteType=1 and Regime=intActualPlayer
        ' If no site type 1 base matches, the search falls back to site type 32 for the intro and
        ' outro base.
        If intBase1Id < 1 Then
            intBase1Id = CInt(Val(game.Data.StringListObj(intStringListCultureId).GetData2(1, 32, 2, intActualPlayer, 0))) 'BaseID where SiteType=32[SiteTypeSpaceHarbor] and Regime=intActualPlayer (if no Capitol aviable)
        End If
        strName2 = game.Data.StringListObj(intStringListZoneId2).GetData(0, intBase2Id, 1)

        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)

        Dim intY = Helper_TextIntro(strZoneDetails & " Recon Contract with MTH", 7, intBase1Id, 0)
        strDescription = "Sir," & ControlChars.CrLf & ControlChars.CrLf
        strDescription = strDescription & "We have started negotiations with" & ControlChars.CrLf & strHouseName & " Maritime Trade House (MTH)." & ControlChars.CrLf
        strDescription = strDescription & "Their Clan Elder's name is " & strName & "." & ControlChars.CrLf
        strDescription &= "The more rounds we hire their services the lower the price will be." & ControlChars.CrLf
        strDescription = strDescription & "The following offers are on the table to do recon around naval Zone '" & strZoneDetails & "':"

        intY += 20
        intY += IO_AddTextAndReturnHeight(strDescription, 0, intY, 800, IO_ColNr.Black, IO_FontNr.Regular)
        intY += 20

        Dim intEventLib As Integer

        Dim fltSupplyPriceMod As Single

        Dim intPrice As Integer
        Dim intRound As Integer

        Dim intIsDisabled As Integer
        Dim strTooltip As String

        intEventLib = CheckGetEventByLib("SE_Present", 517, 0, 0)
        intPrice = 50
        intRound = 1

        intIsDisabled = 0
        ' The same port and liquidity modifier as for explore is applied, so both contract types
        ' move together when a house's market changes.
        fltSupplyPriceMod = Maritime_Ports_PriceMod(intMTH, -1, False) * Martime_Liquidity_PriceMod(intMTH) 'Liquidity will only effect the prices of the own capital

        ' The disabled flag is not reset per offer, so once one offer is disabled every later,
        ' higher-priced offer stays disabled as well.
        intIsDisabled = 0


        ' With a modifier of 1.5, one round of recon costs 225 credits, three times the 1-round
        ' explore price of 75.
        intPrice = CInt(150.0F * fltSupplyPriceMod)
        intRound = 1
        strTooltip = "Click to sign contract for " & intRound.ToString & " rounds for " & intPrice.ToString & " Credits."
        If intCredit1 < intPrice Then
            intIsDisabled = 1
            strTooltip = "Not enough Credits"
        End If
        strDescription = "Pay " & intPrice.ToString & " Credits to do recon for " & intRound.ToString & " round."
        IO_AddButton("Recon " & intRound.ToString & " rnd", 0, intY, 200, "RECON" & intRound.ToString, 1, intIsDisabled, strTooltip, intEventLib, 0)
        IO_AddHidden("COST1", intPrice)
        intY += IO_AddText(strDescription, 204, intY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        intY += 45

        ' 270 times 1.5 is 405 credits, which is 135 per round.
        intPrice = CInt(270.0F * fltSupplyPriceMod)
        intRound = 2
        strTooltip = "Click to sign contract for " & intRound.ToString & " rounds for " & intPrice.ToString & " Credits."
        If intCredit1 < intPrice Then
            intIsDisabled = 1
            strTooltip = "Not enough Credits"
        End If
        strDescription = "Pay " & intPrice.ToString & " Credits to do recon for " & intRound.ToString & " round."
        IO_AddButton("Recon " & intRound.ToString & " rnd", 0, intY, 200, "RECON" & intRound.ToString, 1, intIsDisabled, strTooltip, intEventLib, 0)
        IO_AddHidden("COST2", intPrice)
        intY += IO_AddText(strDescription, 204, intY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        intY += 45

        ' 540 times 1.5 is 810 credits. The per-round cost of 135 equals the 2-round offer, so
        ' here the discount only starts at 16 rounds.
        intPrice = CInt(540.0F * fltSupplyPriceMod)
        intRound = 4
        strTooltip = "Click to sign contract for " & intRound.ToString & " rounds for " & intPrice.ToString & " Credits."
        If intCredit1 < intPrice Then
            intIsDisabled = 1
            strTooltip = "Not enough Credits"
        End If
        strDescription = "Pay " & intPrice.ToString & " Credits to do recon for " & intRound.ToString & " round."
        IO_AddButton("Recon " & intRound.ToString & " rnd", 0, intY, 200, "RECON" & intRound.ToString, 1, intIsDisabled, strTooltip, intEventLib, 0)
        IO_AddHidden("COST4", intPrice)
        intY += IO_AddText(strDescription, 204, intY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        intY += 45

        ' 1610 times 1.5 is 2415 credits, about 151 per round, against 225 for a single round.
        intPrice = CInt(1610.0F * fltSupplyPriceMod)
        intRound = 16
        strTooltip = "Click to sign contract for " & intRound.ToString & " rounds for " & intPrice.ToString & " Credits."
        If intCredit1 < intPrice Then
            intIsDisabled = 1
            strTooltip = "Not enough Credits"
        End If
        strDescription = "Pay " & intPrice.ToString & " Credits to do recon for " & intRound.ToString & " round."
        ' The action key is "RECON16", and the matching COST16 hidden value holds the same rounded
        ' price as the label.
        IO_AddButton("Recon " & intRound.ToString & " rnd", 0, intY, 200, "RECON" & intRound.ToString, 1, intIsDisabled, strTooltip, intEventLib, 0)
        IO_AddHidden("COST16", intPrice)
        intY += IO_AddText(strDescription, 204, intY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        intY += 45

        ' Mission type 4 marks this as a recon contract. Both screens use the same COST and
        ' LATERPLEASE keys, so this value is what tells the two apart.
        IO_AddHidden("DECISION_TYPE", 4)
        ' The postpone button is always clickable and uses the same LATERPLEASE key and event as
        ' on the explore screen.
        IO_AddButton("POSTPONE", 0, intY, 160, "LATERPLEASE", 1, 0, "Tell them we have no interest right now.", intEventLib, 0)
        intY += IO_AddText("Let's cancel this negotiations for now and get back to them at a later time.", 164, intY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        intY += 50

        ' The closing text comes from the same base that headed the screen, and nothing is drawn
        ' after it.
        strDescription = Helper_TextExtro(1, intBase1Id)
        IO_AddText(strDescription, 0, intY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub
#End Region

End Class
