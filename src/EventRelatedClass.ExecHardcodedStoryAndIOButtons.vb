' Builds on-screen interface content through a shared SE_IO string list. Each IO_ helper writes
' named keys into that list and then asks the SE_IO library to run a matching function, so the
' keys must be set before the call. ExecHardcodedStory picks one story handler by number and lets
' it write its output into the list's FINALTEXT key. It then prefixes a layout element with a
' width and height of 35, which IO_AddStamp later reads from that same FINALTEXT to shift its
' stamp picture left and up by those amounts. CardScrapValue stands apart: it computes the
' stability a card slot of the regime whose turn it is yields when scrapped, from the card's own
' cost fields and rows of the SE_Data list.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Every argument is turned into a string and stored under a fixed key in the SE_IO list. The
    ''' AddButton library function is called only after all eleven keys are written, so it is handed
    ''' the complete set for this button. subType is optional and is stored as 0 when omitted.
    ''' </summary>
    Public Sub IO_AddButton(ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal key As String, ByVal value As String, ByVal grayed As Integer, ByVal mouseOver As String, ByVal eventNr As Integer, Optional ByVal subType As Integer = 0)
        'ADD DATA TO SE_IO STRINGLIST
        Dim tempStringListID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(tempStringListID, "TEXT", text, "", "")
        ExecKey(tempStringListID, "X", x.ToString, "", "")
        ExecKey(tempStringListID, "Y", y.ToString, "", "")
        ExecKey(tempStringListID, "W", w.ToString, "", "")
        ExecKey(tempStringListID, "H", w.ToString, "", "")
        ExecKey(tempStringListID, "KEY", key, "", "")
        ExecKey(tempStringListID, "VALUE", value, "", "")
        ExecKey(tempStringListID, "EVENT", eventNr.ToString, "", "")
        ExecKey(tempStringListID, "GRAYED", grayed.ToString, "", "")
        ExecKey(tempStringListID, "MOUSEOVER", mouseOver, "", "")
        ExecKey(tempStringListID, "SUBTYPE", subType.ToString, "", "")

        ' Called last. The library function is addressed only by list name and function name, so
        ' the button data reaches it solely through the keys set above.
        ExecCallFunctionByLibrary("SE_IO", "AddButton", 0, 0, "")
    End Sub


    ''' <summary>
    ''' Works like IO_AddButton, but for a flag. It stores GROUP and FLAGGED instead of EVENT, H and
    ''' SUBTYPE, and VALUE arrives as a number that is converted to text. Ten keys are written
    ''' before AddFlag is called.
    ''' </summary>
    Public Sub IO_AddFlag(ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal key As String, ByVal value As Integer, ByVal grayed As Integer, ByVal flagged As Integer, ByVal mouseOver As String, ByVal groupNr As Integer)
        'ADD DATA TO SE_IO STRINGLIST
        Dim tempStringListID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(tempStringListID, "TEXT", text, "", "")
        ExecKey(tempStringListID, "X", x.ToString, "", "")
        ExecKey(tempStringListID, "Y", y.ToString, "", "")
        ExecKey(tempStringListID, "W", w.ToString, "", "")
        ExecKey(tempStringListID, "KEY", key, "", "")
        ExecKey(tempStringListID, "VALUE", value.ToString, "", "")
        ExecKey(tempStringListID, "GROUP", groupNr.ToString, "", "")
        ExecKey(tempStringListID, "GRAYED", grayed.ToString, "", "")
        ExecKey(tempStringListID, "FLAGGED", flagged.ToString, "", "")
        ExecKey(tempStringListID, "MOUSEOVER", mouseOver, "", "")

        ' Must run after the ten ExecKey calls above, since nothing else is passed to AddFlag.
        ExecCallFunctionByLibrary("SE_IO", "AddFlag", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Draws an archived (1) or realtime (2) stamp picture over the current text. The offsets start
    ''' from deltaX and deltaY and are reduced by the width and height of a layout element found in
    ''' FINALTEXT. With the 35/35 element that ExecHardcodedStory prefixes and no deltas, x1 and y1
    ''' become -35, so the picture lands at (445, -40). Any other stampNr draws nothing.
    ''' </summary>
    Public Sub IO_AddStamp(ByVal stampNr As Integer, Optional ByVal deltaX As Integer = 0, Optional ByVal deltaY As Integer = 0)
        Dim x1 As Integer = deltaX
        Dim y1 As Integer = deltaY
        Dim tempV1 As Integer
        Dim tempV2 As String
        Dim tempV3 As Integer
        Dim tempV4 As Integer
        Dim tempV5 As Integer
        Dim tempStringListID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' Reads the text currently stored for the page, which is the same key ExecHardcodedStory
        ' writes its prefixed output to.
        Dim tempDetails As String = CheckKey(tempStringListID, "FINALTEXT", 1, 0)
        ' Text under 10 characters ends the call with no stamp, except for stampNr 2, which goes
        ' on to be drawn even on short or empty text.
        If tempDetails.Length < 10 And stampNr <> 2 Then Return

        'check for layout tag
        tempV1 = InStr(tempDetails, "[type]layout")
        ' InStr is 1-based and returns 0 when the tag is absent, so without a layout element both
        ' offsets keep their delta values.
        If tempV1 > 0 Then
            'width
            tempV3 = InStr(tempV1, tempDetails, "[w]")
            ' The search for [w] starts at the layout tag, so a [w] earlier in the text is
            ' ignored.
            If tempV3 > 0 Then
                tempV4 = InStr(tempV3, tempDetails, "[/w]")
                If tempV4 > tempV3 Then
                    ' Takes the characters between [w] and [/w]: the start is three past [w], and
                    ' the length is the gap up to [/w]. For '[w]35[/w]' with [w] at position 40,
                    ' [/w] sits at 45, so Mid reads 2 characters from 43, giving '35'.
                    tempV2 = Mid(tempDetails, tempV3 + 3, tempV4 - (tempV3 + 3))
                    ' Val reads leading digits and yields 0 for non-numeric text, so a malformed
                    ' width leaves x1 unchanged.
                    tempV5 = Val(tempV2)
                    ' Subtracting moves the stamp left by the layout width.
                    x1 -= tempV5
                End If
            End If
            'height
            tempV3 = InStr(tempV1, tempDetails, "[h]")
            ' Height follows the same pattern, but it is searched again from the layout tag rather
            ' than from the width tag.
            If tempV3 > 0 Then
                tempV4 = InStr(tempV3, tempDetails, "[/h]")
                If tempV4 > tempV3 Then
                    tempV2 = Mid(tempDetails, tempV3 + 3, tempV4 - (tempV3 + 3))
                    tempV5 = Val(tempV2)
                    ' Moves the stamp up by the layout height.
                    y1 -= tempV5
                End If
            End If
        End If

        If stampNr = 1 Then
            ' Both stamps are 160 by 64, placed 480 to the right of and 5 above the adjusted
            ' offsets. They differ only in image and tint; here the tint is alpha 80 with a
            ' stronger blue channel.
            IO_AddTemporaryPic(x1 + 480, y1 - 5, 160, 64, "shadow/interface/archived.png", Color.FromArgb(80, 80, 80, 150), 0)
        ElseIf stampNr = 2 Then
            ' Same placement as the archived stamp, tinted with a stronger green channel instead.
            IO_AddTemporaryPic(x1 + 480, y1 - 5, 160, 64, "shadow/interface/realtime.png", Color.FromArgb(80, 80, 150, 80), 0)
        End If
    End Sub

    ''' <summary>
    ''' Only asks the SE_IO library to run Clear; no keys are written first.
    ''' </summary>
    Public Sub IO_AddClear()
        ExecCallFunctionByLibrary("SE_IO", "Clear", 0, 0, "")
    End Sub


    ''' <summary>
    ''' Dispatches to one handler chosen by hardcodedFunctionNr. storyId and both instance IDs are
    ''' passed through unchanged, while datastring is forwarded to no handler. Each check is a
    ''' separate If on a distinct number, so at most one handler runs. An unmatched number runs none
    ''' but still reaches the prefix step at the end.
    ''' </summary>
    Public Sub ExecHardcodedStory(ByVal hardcodedFunctionNr As Integer, ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer, ByVal datastring As String)
        'this function returns details of a hardcoded story, based on the data provided
        'no returns other than what is written to the IO stringlist

        'reset 'in field required' setting
        game.EditObj.UdsInsideTabOpenMode = False

        'hardcoded decisions
        If hardcodedFunctionNr = 101 Then
            'hire orgsmith
            ExecHardcodedStory_NewOrg(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 103 Then
            'set task priority
            ExecHardcodedStory_SetTaskPriorities(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 104 Then
            'set research objective
            ExecHardcodedStory_SetResearchObjective(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 105 Then
            'set oob obj
            ExecHardcodedStory_SetOobObjective(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 106 Then
            'model for org
            ExecHardcodedStory_SetModelForOrg(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 107 Then
            'set budget
            ExecHardcodedStory_SetBudget(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 201 Then
            'cabinet overview
            ExecHardcodedStory_Secretary_CabinetOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 202 Then
            'regime overview
            ExecHardcodedStory_Secretary_RegimeOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 203 Then
            'organisation overview
            ExecHardcodedStory_Org_Overview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 204 Then
            'character overview
            ExecHardcodedStory_Secretary_CharOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 205 Then
            'regimebonus overview
            ExecHardcodedStory_Secretary_RegimeBonusOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 206 Then
            'profile overview
            ExecHardcodedStory_Secretary_RegimeProfileOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 207 Then
            'regimetechnology overview
            ExecHardcodedStory_Secretary_RegimeTechnologyOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 208 Then
            'oob overview
            ExecHardcodedStory_Secretary_RegimeOobOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 209 Then
            'model overview
            ExecHardcodedStory_Secretary_RegimeModelOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 210 Then
            'secretary tax overview
            ExecHardcodedStory_Secretary_TaxOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 211 Then
            'secretary victory overview
            ExecHardcodedStory_Secretary_VictoryOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 212 Then
            'secretary stratagem overview
            ExecHardcodedStory_Secretary_StratagemOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 213 Then
            'secretary budget overview
            ExecHardcodedStory_Secretary_RegimeBudget(storyId, instance1id, instance2id)
        End If

        If hardcodedFunctionNr = 301 Then
            'budget dispersal organisation
            ExecHardcodedStory_Rules_BudgetDispersal(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 302 Then
            'organisation task progress
            ExecHardcodedStory_Rules_OrganisationTaskProgress(storyId, instance1id, instance2id)
        End If

        If hardcodedFunctionNr = 501 Then
            'basic story
            ExecHardcodedStory_BasicStory(storyId, instance1id, instance2id)
        End If

        If hardcodedFunctionNr = 601 Then
            'hire commander
            ExecHardcodedStory_AppointCommander(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 602 Then
            'appoint governor
            ExecHardcodedStory_AppointGov(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 605 Then
            'hire advisor
            ExecHardcodedStory_AppointAdvisor(storyId, instance1id, instance2id)
        End If
        ' 102 is tested here, out of numeric order. Its position has no effect because every test
        ' is independent of the others.
        If hardcodedFunctionNr = 102 Then
            'appoint director
            ExecHardcodedStory_AppointDirector(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 603 Then
            'budget council
            ExecHardcodedStory_SetBudgetCouncil(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 604 Then
            'set zone orders
            ExecHardcodedStory_ZoneOrders(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 606 Then
            'merge zone with own zone
            ExecHardcodedStory_MergeZone(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 701 Then
            'model evaluation
            ExecHardcodedStory_ModelEval(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 702 Then
            'salaries
            ExecHardcodedStory_SetSalaries(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 703 Then
            'Secretary faction overview
            ExecHardcodedStory_Secretary_FactionOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 704 Then
            'Secretary Trade overview
            ExecHardcodedStory_Secretary_TradeOverview(storyId, instance1id, instance2id)
        End If

        If hardcodedFunctionNr = 801 Then
            'create demand (make demand)
            ExecHardcodedStory_Demand_Make(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 802 Then
            'create demand (overview)
            ExecHardcodedStory_Demand_Overview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 803 Then
            'create demand (resolved)
            ExecHardcodedStory_Demand_Resolved(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 804 Then
            'regime feature lose
            ExecHardcodedStory_RegimeFeat_Lose(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 805 Then
            'regime feature gain
            ExecHardcodedStory_RegimeFeat_Gain(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 806 Then
            'create faction Problem (Secretary, Events, Enemies)
            ExecHardcodedStory_Faction_Problem(storyId, instance1id, instance2id)
        End If


        If hardcodedFunctionNr = 821 Then
            'Secretary other regime overview
            ExecHardcodedStory_Secretary_OtherRegimeOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 822 Then
            'Secretary other regime trade
            ExecHardcodedStory_Secretary_OtherRegimeTrade(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 823 Then
            'Secretary other regime economy
            ExecHardcodedStory_Secretary_OtherRegimeEconomy(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 824 Then
            'Secretary other regime military
            ExecHardcodedStory_Secretary_OtherRegimeMilitary(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 825 Then
            'Secretary other regime technology
            ExecHardcodedStory_Secretary_OtherRegimeTechnology(storyId, instance1id, instance2id)
        End If

        If hardcodedFunctionNr = 831 Then
            'create faction job (Secretary)
            ExecHardcodedStory_Faction_Job(storyId, instance1id, instance2id)
        End If

        If hardcodedFunctionNr = 901 Then
            'encyclopedia stratagems
            ExecHardcodedStory_Encyclopedia_Stratagems(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 902 Then
            'zone overview
            ExecHardcodedStory_Secretary_ZoneOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 903 Then
            'decision archive
            ExecHardcodedStory_Secretary_DecisionArchive(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 904 Then
            'skill use overview
            ExecHardcodedStory_Secretary_SkillUseOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 905 Then
            'trade report
            ExecHardcodedStory_Secretary_TradeReport(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 906 Then
            'help topic
            ExecHardcodedStory_HelpTopic(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 907 Then
            'headquarters overview
            ExecHardcodedStory_Secretary_HQsOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 908 Then
            'urgent issues
            ExecHardcodedStory_UrgentIssues(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 909 Then
            'Secretary Spies
            ExecHardcodedStory_Secretary_Spies(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 910 Then
            'make speech
            ExecHardcodedStory_Speech_Make(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 911 Then
            'Secretary Prospecting Report
            ExecHardcodedStory_Secretary_Prospecting(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 912 Then
            'Secretary Mining Report
            ExecHardcodedStory_Secretary_Mining(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 913 Then
            'Secretary Archeology Report
            ExecHardcodedStory_Secretary_Archeology(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 914 Then
            'Secretary construction Report
            ExecHardcodedStory_Secretary_Construction(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 915 Then
            'Secretary airbridge Report
            ExecHardcodedStory_Secretary_AirBridges(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 916 Then
            'create custom OOB
            ExecHardcodedStory_CreateCustomOOB(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 917 Then
            'MTH Explore
            ExecHardcodedStory_TradeContractMaritime_Explore(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 918 Then
            'MTH Transport
            ExecHardcodedStory_TradeContractMaritime_Transport(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 919 Then
            'MTH make MP
            ExecHardcodedStory_TradeContractMaritime_MakeshiftPort(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 920 Then
            'MTH Auction
            ExecHardcodedStory_MTH_Auction(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 921 Then
            'MTH policy meeting
            ExecHardcodedStory_TradeContractMaritime_PolicyMeeting(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 922 Then
            'Secretary MTH overview
            ExecHardcodedStory_Secretary_MTHoverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 923 Then
            'Secretary MTH contracts
            ExecHardcodedStory_Secretary_MTHcontracts(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 924 Then
            'Zone Inventory
            ExecHardcodedStory_ZoneInventory(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 925 Then
            'MTH Recon
            ExecHardcodedStory_TradeContractMaritime_Recon(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 926 Then
            'Secretary MTH Report
            ExecHardcodedStory_Secretary_MTHreport(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 931 Then
            'Disco Focus Decision
            ExecHardcodedStory_SetDiscoveryFocus(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 932 Then
            'Extend Mine Decision
            ExecHardcodedStory_SetExtendMine(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 933 Then
            'lawVote
            ExecHardcodedStory_LawVote(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 934 Then
            'law Overview
            ExecHardcodedStory_LawOverview(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 935 Then
            'Secretary Debug Overview
            ExecHardcodedStory_Secretary_DebugOverview(storyId, instance1id, instance2id)
        End If

        If hardcodedFunctionNr = 936 Then
            'Secretary political System Overview
            ExecHardcodedStory_PoliticalSystemReport(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 937 Then
            'character Virtus Overview
            ExecHardcodedStory_VirtusReport(storyId, instance1id, instance2id)
        End If
        If hardcodedFunctionNr = 938 Then
            'Secretary political stratagems overview
            ExecHardcodedStory_PoliticalStratagemsReport(storyId, instance1id, instance2id)
        End If

        'prefix a layout tag to the newly generated text
        Dim tempStringListID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' Reads whatever the chosen handler left in FINALTEXT.
        Dim Details As String = CheckKey(tempStringListID, "FINALTEXT", 0, 0)
        ' Empty output stays empty, so an unmatched number, or a handler that wrote nothing, gets
        ' no layout element.
        If Details.Length > 0 Then
            ' The 35/35 width and height written here are what IO_AddStamp later parses and
            ' subtracts from its stamp position.
            Details = "[element][type]layout[/type][w]35[/w][h]35[/h][/element]" & Details
            ' Writes the prefixed text back under the same key, replacing the handler's version.
            ExecKey(tempStringListID, "FINALTEXT", Details, "", "")
        End If
    End Sub


    ''' <summary>
    ''' Computes the stability gained by scrapping the card in regcardslot of the regime whose turn
    ''' it is. The result starts at 1 and is built either from the card's own custom cost or from
    ''' values looked up with the card's TempVar0 in the SE_Data list. A positive scrap flag in that
    ''' list forces the result to 0.
    ''' </summary>
    Public Function CardScrapValue(ByVal regcardslot As Integer) As Integer
        'what is returned: how much stability converted when a regime cards is scrapped
        Dim tempStringListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 277, 0, 0))
        ' Base value, kept unless a branch below adds to it, replaces it or zeroes it.
        CardScrapValue = 1
        ' Custom cost type 1 uses the quantity stored on the card itself and skips the SE_Data
        ' cost entries; for example, customCostQty 3 gives 1 + 6 = 7.
        If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(regcardslot)).customCostType = 1 Then
            'add paid amount
            CardScrapValue += game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(regcardslot)).customCostQty * 2
        Else
            'regular costs
            Dim v1 As Integer = Val(game.Data.StringListObj(tempStringListID).GetData(0, game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(regcardslot)).TempVar0, 10))
            ' Entry 10 for the card: values below 40 add nothing, otherwise one point per full 40,
            ' so 100 adds 2 for a total of 3.
            If v1 < 40 Then

            Else
                CardScrapValue += Math.Floor(v1 / 40)
            End If
            ' Entry 20 is read even when entry 10 already added points, because a value of 2
            ' replaces the whole result below.
            Dim v2 As Integer = Val(game.Data.StringListObj(tempStringListID).GetData(0, game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(regcardslot)).TempVar0, 20)) 'custom cost type
            If v2 = 2 Then
                Dim v3 As Integer = Val(game.Data.StringListObj(tempStringListID).GetData(0, game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(regcardslot)).TempVar0, 39))
                ' Overwrites rather than adds: v3 of 3 gives floor(9 / 2) = 4, discarding the base
                ' 1 and any entry-10 bonus.
                CardScrapValue = Math.Floor(v3 * v3 / 2)
                ' v3 of 0 or 1 floors to 0, so this keeps the result at 1 or more.
                If CardScrapValue < 1 Then CardScrapValue = 1
            End If
        End If
        'return no stability benefit if card cannot be scrapped
        Dim v4 As Integer = Val(game.Data.StringListObj(tempStringListID).GetData(0, game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(regcardslot)).TempVar0, 16))
        ' Any positive entry 16 overrides every earlier branch, including the custom-cost path,
        ' and returns 0.
        If v4 > 0 Then CardScrapValue = 0
    End Function


End Class
