' Rebuilds the current regime's hand of action cards, using the locked-in events string list as a
' staging table whose rows hold regime id, event number, copy count, a flag and a type in columns
' 0 to 4. In normal mode it prunes old rows, scraps cards above the hand limit, turns every held
' card back into a row, then spends each category's stored points on weighted random draws that
' add rows. In both modes each of the regime's rows then becomes that many new cards, and the rows
' are deleted.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass

Public Sub ExecMakeGiveActionCards(Optional addExtraDuringTurn As Boolean = False)
    Dim s1 As String = "SE_Data"
    ' turnId is the regime's id, not its index. Every string list below keys its rows by this id,
    ' while game.Data.Turn is the index into RegimeObj.
    Dim turnId As Integer = game.Data.RegimeObj(game.Data.Turn).id
    ' Each lookup maps an id in the SE_Data library to an index into game.Data.StringListObj, and
    ' all later access goes through that index. Only two results are tested for absence: the card
    ' log list against -1 and the locked card events list against 0.
    Dim strListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 191, 0, 0))
    Dim CharactersListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 196, 0, 0))
    Dim IdeologyListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 123, 0, 0))
    Dim EventPagesListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 148, 0, 0))
    Dim RestrictionsListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 144, 0, 0))
    Dim CharListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 184, 0, 0))
    Dim OrgListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 188, 0, 0))
    Dim EventsListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 277, 0, 0))
    Dim LockedInEventsListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 276, 0, 0))
    ' The resource list holds named per-regime values in column 2, read and written by regime id
    ' in column 0 and name in column 1, such as scrapPoints and each category's point column.
    Dim ResPtsListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 210, 0, 0))
    Dim CharacterListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 169, 0, 0))
    Dim requirementsListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 168, 0, 0))
    Dim EventKeysListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 345, 0, 0))
    Dim tempAddListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 387, 0, 0))
    Dim tempCustomNamesListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 388, 0, 0))
    Dim TraitListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 156, 0, 0))
    Dim LockedCardEventsListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 451, 0, 0))
    Dim TraitListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
    Dim RegimeFeatsListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 143, 0, 0))

    Dim pnrMajor As Boolean = False
    ' With politics enabled the category loop runs up to 17, which includes the Political
    ' category; the navy flag alone raises it to 14 and also gates category 14 itself.
    If Helper_PolticsEnabled() = True Then
        pnrMajor = True
    End If

    Dim navyPacEnabled As Boolean = False
    If Helper_NavyEnabled() Then navyPacEnabled = True

    Dim regimeWithHuman As Integer = 0
    ' minPopForHuman is both the first regime index scanned and the threshold: the count covers
    ' indexes 2 to RegimeCounter, and events with a TARGETMAJOR==1 key are blocked when fewer than
    ' two regimes are counted.
    Dim minPopForHuman As Integer = 2
    Dim t1 As Integer
    For t1 = minPopForHuman To game.Data.RegimeCounter
        Dim i1 As Integer = game.Data.RegimeObj(t1).id
        ' A regime counts when the column 1 value of its row in this list parses to exactly 1 and
        ' the regime is not asleep; a non-numeric value parses to 0 and is skipped.
        Dim tempString As String = game.Data.StringListObj(RegimeFeatsListData).GetData(0, i1, 1)
        Dim tempVar As Integer = Val(tempString)
        If tempVar = 1 Then
            If game.Data.RegimeObj(t1).Sleep = False Then
                regimeWithHuman += 1
            End If
        End If
    Next

    Dim stratUsed() As Boolean
    ' stratUsed is indexed directly by event number, so it is sized from the highest column 0
    ' value of the events list plus 100; a highest number of 100450 gives indexes 0 to 100550.
    Dim t2 As Integer = Val(game.Data.StringListObj(EventsListData).GetHighestValue(0, False) + 100)
    ReDim stratUsed(t2)

    ' Example: with one counted regime, regimeWithHuman is 1, below 2, so every event named in a
    ' key row whose rule mentions TARGETMAJOR==1 but not TARGETMAJOR==2 is marked used and gets
    ' allowed = 0 during drawing, unless regimeWithForeign overrides it.
    If regimeWithHuman < minPopForHuman Then
        For t1 = 0 To game.Data.StringListObj(EventKeysListData).Length() Step 1
            ' The rule text in column 1 is upper-cased before matching, so this test ignores case;
            ' the event list in column 0 is matched as written.
            If InStr(game.Data.StringListObj(EventKeysListData).Data(t1, 1).ToUpper, "TARGETMAJOR==1") > 0 Then
                If InStr(game.Data.StringListObj(EventKeysListData).Data(t1, 1).ToUpper, "TARGETMAJOR==2") < 1 Then
                    For t2 = 0 To game.Data.StringListObj(EventsListData).Length() Step 1
                        Dim tempVar As Integer = Val(game.Data.StringListObj(EventsListData).Data(t2, 0))
                        ' Wrapping the number in brackets makes the match exact per token: [12] is
                        ' found in a key listing [12] but not in one listing only [120].
                        Dim tempString As String = "[" & tempVar.ToString & "]"
                        If InStr(game.Data.StringListObj(EventKeysListData).Data(t1, 0), tempString) > 0 Then
                            stratUsed(tempVar) = True
                        End If
                    Next
                End If
            End If
        Next
    End If

    ' cardLogListData is -1 when the log list is missing. Every log write below checks this, and
    ' the category loop also sets it to -1 to silence logging for some categories.
    Dim cardLogListData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 372, 0, 0))
    Dim regimeWithPNR As Integer = Val(game.Data.StringListObj(TraitListId).GetData(0, 42, 2))
    ' When this value is above 0, round 1 grants a staging row for every event with fixed starting
    ' resources, and both drawing and the final requirement check treat every give key as passed.
    Dim regimeWithForeign As Integer = Val(game.Data.StringListObj(TraitListData).GetData(0, 17, 2))

    ' nrText holds each category's rule text by category number. Only the normal-mode category
    ' loop fills it, so in the extra-turn mode every entry stays Nothing and the tooltip prefix at
    ' the card stage is skipped.
    Dim nrText(99) As String

    ' These locals hold the columns of the events row being processed and are reloaded for each
    ' row in both the drawing loop and the card stage.
    Dim i As Integer
    Dim ai As Integer
    Dim i2 As Integer
    Dim statgiverId As Integer
    Dim timesused As Integer
    Dim cardIdx As Integer
    Dim evNr As Integer
    Dim evName As String
    Dim ppCost As Integer
    Dim ppCostString As String
    Dim eventPic As Integer
    Dim tempString0 As String
    Dim stratgivelink As Integer
    Dim stratgivekey As String
    Dim restrictType As Integer
    Dim mouseOverText As String
    Dim weightString As String
    Dim Qty As Integer
    Dim stratCat As Integer
    Dim cardGroup As Integer
    Dim altOrgLink As Integer
    Dim maxUses As Integer
    Dim scoreOverride As Integer
    Dim remainRestrictions As Integer
    Dim charOmni As Integer
    Dim charNr As Integer
    Dim charId As Integer
    Dim charEmpathy As Integer
    Dim allowed As Integer
    Dim weight As Integer
    Dim usedFallbackChar As Boolean
    Dim reqResult As Integer
    Dim alwaysGive As Boolean
    Dim ignoreRequirement As Boolean
    Dim execEventId As Integer
    Dim lockedEvNr As Integer
    Dim lockedCount As Integer
    Dim lockedFirst As Integer
    Dim lockedType As Integer
    Dim evRow As Integer
    Dim customCostExpression As String
    Dim st As String
    Dim maxBPForFate As Integer

    ' Everything up to the card stage runs only at a normal call. With addExtraDuringTurn True the
    ' hand is left as it is and only the staging rows already present for this regime become extra
    ' cards.
    If addExtraDuringTurn = False Then

        ' Rows are visited from the last index down so RemoveRow never shifts a row not yet
        ' visited. Rows of this regime are dropped unless column 4 is 2, so of its old rows only
        ' type-2 ones reach the card stage alongside the rows rebuilt below.
        For i = game.Data.StringListObj(LockedInEventsListData).Length To 0 Step -1
            statgiverId = Val(game.Data.StringListObj(LockedInEventsListData).Data(i, 0))
            timesused = Val(game.Data.StringListObj(LockedInEventsListData).Data(i, 4))
            If statgiverId = turnId And timesused <> 2 Then
                game.Data.StringListObj(LockedInEventsListData).RemoveRow(i)
            End If
        Next

        ' Rows in the locked card list hold per-round copy counts. Those of this regime whose
        ' round in column 3 is before the current round are removed, keeping the current round's
        ' counts that the card stage raises.
        If LockedCardEventsListData > 0 Then
            For i = game.Data.StringListObj(LockedCardEventsListData).Length To 0 Step -1
                statgiverId = Val(game.Data.StringListObj(LockedCardEventsListData).Data(i, 0))
                timesused = Val(game.Data.StringListObj(LockedCardEventsListData).Data(i, 3))
                If statgiverId = turnId And timesused < game.Data.Round Then
                    game.Data.StringListObj(LockedCardEventsListData).RemoveRow(i)
                End If
            Next
        End If

        ' Drops hand entries that point past the global card counter; the bound check keeps the
        ' index inside the hand as it shrinks.
        For i = game.Data.RegimeObj(game.Data.Turn).ActionCardCounter To 0 Step -1
            If i <= game.Data.RegimeObj(game.Data.Turn).ActionCardCounter Then
                cardIdx = game.Data.RegimeObj(game.Data.Turn).ActionCard(i)
                If cardIdx > game.Data.ActionCardCounter Then
                    game.Data.RegimeObj(game.Data.Turn).RemoveActionCard(i)
                End If
            End If
        Next

        ' num is the hand limit used by scrapping. The labels in TempString 705 to 709 and RuleVar
        ' 905 are written on every normal call, before scrapping.
        Dim num As Integer = Helper_MaxActionCards()
        If addExtraDuringTurn = False Then
            game.Data.RuleVar(905) = 5
            game.Data.TempString(705) = "Major Regimes"
            game.Data.TempString(706) = "Minor Regimes"
            game.Data.TempString(707) = "Covert Ops"
            game.Data.TempString(708) = "Human Resources"
            game.Data.TempString(709) = "Tax and Tariffs"

            ' Scrapping runs only when the Designer value parses to 94 or more and the hand
            ' exceeds the limit. ActionCardCounter is compared as the last hand index, so with num
            ' 5 a counter of 7 triggers it and the loop stops once the counter is 5.
            If CInt(Val(game.Data.Designer)) >= 94 Then
                If game.Data.RegimeObj(game.Data.Turn).ActionCardCounter > num Then
                    Dim cardsScrapped As Integer = 0
                    Dim cardsInHand As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
                    Dim scrapPts As Integer = 0
                    Dim remov2 As Boolean = True

                    ' Each pass scraps at most one card and requests another pass only after a
                    ' scrap, so the loop ends either at the limit or when no card qualifies.
                    While remov2 = True
                        remov2 = False
                        If game.Data.RegimeObj(game.Data.Turn).ActionCardCounter > num Then

                            Dim sl As New SimpleList()

                            For v1 As Integer = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
                                Dim handCard As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(v1)
                                ' Each hand card is listed with its TempVar0, which the card stage
                                ' sets to the event number, and 1, plus its hand position in Data1
                                ' and global card index in Data2, which the scrap step reads back.
                                sl.AddWeight(game.Data.ActionCardObj(handCard).TempVar0, 1, v1, handCard, 0, 0, 0, True, False, False)
                            Next

                            Dim highestChoice As Integer = 0
                            Dim highestNr As Integer = -1
                            ' Picks the first entry with the largest Weight above 0; a tie keeps
                            ' the earlier hand position because the test is strictly greater.
                            For v1 As Integer = 0 To sl.Counter Step 1
                                If sl.Weight(v1) > highestChoice Then
                                    highestChoice = sl.Weight(v1)
                                    highestNr = v1
                                End If
                            Next

                            If highestNr > -1 Then
                                Dim highestIFId As Integer = sl.Weight(highestNr)
                                Dim highestId As Integer = sl.Id(highestNr)
                                Dim cardCounterId As Integer = sl.Data1(highestNr)
                                Dim cardId As Integer = sl.Data2(highestNr)

                                ' Only a weight above 1 is scrapped. If the best weight is 1 or
                                ' less, remov2 stays False and scrapping stops even while the hand
                                ' is still over the limit.
                                If highestIFId > 1 Then
                                    remov2 = True
                                    cardsScrapped += 1
                                    ' The scrap value is read by hand position before the card is
                                    ' removed, and is added both to this call's tally for the log
                                    ' and to the regime's stored scrapPoints total.
                                    Dim tempVar As Integer = game.EventRelatedObj.CardScrapValue(cardCounterId)
                                    scrapPts += tempVar
                                    Dim scrapPtsTotal As Integer = Val(game.Data.StringListObj(ResPtsListData).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "scrapPoints", 2))
                                    scrapPtsTotal += tempVar
                                    game.Data.StringListObj(ResPtsListData).SetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "scrapPoints", 2, scrapPtsTotal, True)

                                    ' The hand entry is removed by position first, then the card
                                    ' itself from the global list by its index.
                                    game.Data.RegimeObj(game.Data.Turn).RemoveActionCard(cardCounterId)
                                    game.Data.RemoveActionCard(cardId, True)
                                End If
                            End If

                        End If
                    End While

                    ' One summary row covers all scraps; cardsInHand is the counter value from
                    ' before scrapping.
                    If cardLogListData > -1 And cardsScrapped > 0 Then
                        Me.game.Data.StringListObj(cardLogListData).AddRowWithData(turnId.ToString, "1", vbCrLf & "We had " & cardsInHand.ToString & " Stratagems (more than " & num.ToString & ") and so we scrapped " & cardsScrapped.ToString & " Stratagem(s). This gave us " & scrapPts.ToString & " Scrap Points.")
                    End If
                End If
            End If
        End If

        ' Every remaining hand card is turned back into a staging row and deleted, so the card
        ' stage rebuilds the whole hand from rows. Reverse order with the bound check keeps
        ' indexes valid while the hand shrinks.
        For i = game.Data.RegimeObj(game.Data.Turn).ActionCardCounter To 0 Step -1
            If i <= game.Data.RegimeObj(game.Data.Turn).ActionCardCounter Then
                Dim tempvar1b As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(i)
                timesused = game.Data.ActionCardObj(tempvar1b).TempVar0
                Dim usedMomentRound As Integer = game.Data.ActionCardObj(tempvar1b).TempVar1
                game.Data.RegimeObj(game.Data.Turn).RemoveActionCard(i)
                game.Data.RemoveActionCard(tempvar1b, True)
                ' A card whose TempVar1 equals the current round was added by an extra-turn call
                ' this round and gets its own fresh row with count 1 and flag 1; any other card
                ' adds 1 to the count of the row for its event.
                If usedMomentRound = game.Data.Round Then
                    Me.game.Data.StringListObj(LockedInEventsListData).AddRowWithData(turnId.ToString, timesused.ToString, 1.ToString, 1.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                Else
                    ' A negative result is clamped to 0 first. Example: no row yet gives a
                    ' negative value, clamped to 0 and stored as 1, while a row already counting 2
                    ' becomes 3.
                    Dim t2b As Integer = Val(game.Data.StringListObj(LockedInEventsListData).GetData2(0, turnId, 1, timesused, 2))
                    If t2b < 0 Then t2b = 0
                    t2b += 1
                    Me.game.Data.StringListObj(LockedInEventsListData).SetData2(0, turnId, 1, timesused, 2, t2b, True)

                End If
            End If
        Next

        'give cards at beginning

        If regimeWithForeign > 0 And game.Data.Round = 1 Then

            ' Round-1 grant when regimeWithForeign is set: each event gets a staging row with
            ' count 1, flag 1 and type 0, so every event becomes a card at the card stage of this
            ' call.
            For i = 0 To game.Data.StringListObj(EventsListData).Length() Step 1
                evNr = CInt(Val(game.Data.StringListObj(EventsListData).Data(i, 0)))
                evName = game.Data.StringListObj(EventsListData).Data(i, 1)
                ppCost = Val(game.Data.StringListObj(EventsListData).Data(i, 2))
                eventPic = Val(game.Data.StringListObj(EventsListData).Data(i, 3))
                tempString0 = game.Data.StringListObj(EventsListData).Data(i, 4)
                stratgivelink = Val(game.Data.StringListObj(EventsListData).Data(i, 5))
                stratgivekey = game.Data.StringListObj(EventsListData).Data(i, 6)
                restrictType = Val(game.Data.StringListObj(EventsListData).Data(i, 7))
                mouseOverText = game.Data.StringListObj(EventsListData).Data(i, 8)
                weightString = game.Data.StringListObj(EventsListData).Data(i, 9)
                Qty = Val(game.Data.StringListObj(EventsListData).Data(i, 10))
                stratCat = Val(game.Data.StringListObj(EventsListData).Data(i, 11))
                cardGroup = Val(game.Data.StringListObj(EventsListData).Data(i, 12))
                altOrgLink = Val(game.Data.StringListObj(EventsListData).Data(i, 14))
                maxUses = Val(game.Data.StringListObj(EventsListData).Data(i, 15))
                scoreOverride = Val(game.Data.StringListObj(EventsListData).Data(i, 16))

                game.Data.StringListObj(LockedInEventsListData).AddRowWithData(turnId.ToString, evNr.ToString, "1", "1", "0")
            Next

            ' Starting resources are set outright rather than added to existing values.
            game.Data.RegimeObj(game.Data.Turn).ResPts = 25000

            game.Data.StringListObj(ResPtsListData).SetData2(0, turnId, 1, "credits", 2, 45000, False)
            game.Data.StringListObj(ResPtsListData).SetData2(0, turnId, 1, "fp", 2, 200, False)

            game.Data.StringListObj(ResPtsListData).SetData2(0, turnId, 1, "scrapPoints", 2, 9000, True)

        End If

        ' maxBPForFate is the highest category number processed: 13 by default, 14 with navy, 17
        ' with politics regardless of navy. Example: politics on and navy off runs 0 to 13, 16 and
        ' 17, since 14 needs navy and 15 is always skipped.
        cardLogListData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 372, 0, 0))
        maxBPForFate = 13
        If navyPacEnabled = True Then
            maxBPForFate = 14
        End If
        If pnrMajor = True Then
            maxBPForFate = 17
        End If
        Dim categoryNr As Integer
        For categoryNr = 0 To maxBPForFate
            Dim categoryEnabled As Boolean = True
            If navyPacEnabled = False And categoryNr = 14 Then categoryEnabled = False
            If categoryNr = 15 Then categoryEnabled = False
            If categoryEnabled = True Then
                Dim catagorySpecificSwitch As Boolean = False
                Dim noCharRequired As Boolean = False
                Dim extraRuleText As String = ""
                Dim lowWeightCardPicked As Boolean = False
                Dim freeCardPicked As Boolean = False

                Dim pagepointcatno As String
                Dim pagestratcatdesc As String

                ' Category 0 has no point column, so maxPoints stays 0; catagorySpecificSwitch
                ' instead lets it draw without points and confirms every draw, so it keeps drawing
                ' until no event of group 0 remains under its use cap.
                If categoryNr = 0 Then
                    pagepointcatno = ""
                    pagestratcatdesc = "Miscellaneous"
                    catagorySpecificSwitch = True
                End If

                If categoryNr = 1 Then
                    pagepointcatno = "majorDipCardPoints"
                    pagestratcatdesc = "Major Diplomacy"
                    extraRuleText = "This is a Major Diplomacy Stratagem. Normally executed by Foreign Affairs Council Director. "
                End If

                If categoryNr = 2 Then
                    pagepointcatno = "spyCardPoints"
                    pagestratcatdesc = "Spying"
                    extraRuleText = "This is a Spy Stratagem. Normally executed by Secret Service Council Director. "
                End If

                If categoryNr = 3 Then
                    pagepointcatno = "taxCardPoints"
                    pagestratcatdesc = "Tax"
                    extraRuleText = "This is a Tax Stratagem. Normally executed by Interior Council Director."
                End If

                If categoryNr = 4 Then
                    pagepointcatno = "tariffCardPoints"
                    pagestratcatdesc = "Tariff"
                    extraRuleText = "This is a Tariff Stratagem. Normally executed by Interior Council Director."
                End If

                If categoryNr = 5 Then
                    pagepointcatno = "hrCardPoints"
                    pagestratcatdesc = "Human Resources"
                    extraRuleText = "This is a HR Stratagem. Normally executed by Interior Council Director."
                End If

                If categoryNr = 6 Then
                    pagepointcatno = "minorDipCardPoints"
                    pagestratcatdesc = "Minor Diplomacy"
                    extraRuleText = "This is a Minor Diplomacy Stratagem. Normally executed by Foreign Affairs Council Director. "
                End If

                If categoryNr = 7 Then
                    pagepointcatno = "postureCardPoints"
                    pagestratcatdesc = "Posture"
                    extraRuleText = "This is a Posture Stratagem. Normally executed by Staff Council Director. "
                End If

                If categoryNr = 8 Then
                    pagepointcatno = "covertCardPoints"
                    pagestratcatdesc = "Covert Operations"
                    extraRuleText = "This is a Covert Action Stratagem. Normally executed by Secret Service Council Director. "
                End If

                If categoryNr = 9 Then
                    pagepointcatno = "fateCardPoints"
                    pagestratcatdesc = "Fate"
                    ' Fate and Political skip the character requirement when no organisation is
                    ' found, using the second eligibility branch, whose weights are not divided by
                    ' cost.
                    noCharRequired = True
                    extraRuleText = "This is a Fate Stratagem. Normally executed by your Secretary."
                End If

                If categoryNr = 10 Then
                    pagepointcatno = "interiorCardPoints"
                    pagestratcatdesc = "Interior Policies"
                    extraRuleText = "This is an Interior Policies Stratagem. Normally executed by Interior Council Director."
                End If

                If categoryNr = 11 Then
                    pagepointcatno = "occupationCardPoints"
                    pagestratcatdesc = "Occupation and Governance"
                    extraRuleText = "This is an Occupation Stratagem. Normally executed by Staff Council Director. "
                End If

                If categoryNr = 12 Then
                    pagepointcatno = "internalSecurityCardPoints"
                    pagestratcatdesc = "Internal Security"
                    extraRuleText = "This is an Internal Security Stratagem. Normally executed by Secret Service Council Director. "
                End If

                If categoryNr = 13 Then
                    pagepointcatno = "economicCardPoints"
                    pagestratcatdesc = "Economic Policies"
                    extraRuleText = "This is an Economic Stratagem. Normally executed by Economic Council Director. "
                End If

                If categoryNr = 14 Then
                    pagepointcatno = "liasonCardPoints"
                    pagestratcatdesc = "MTH Liasons"
                    extraRuleText = "This is a MTH Liason Stratagem. Normally executed by Economic Council Director. "
                End If

                If categoryNr = 16 Then
                    pagepointcatno = "programmingCardPoints"
                    pagestratcatdesc = "Programming"
                    extraRuleText = "This is a Syndic Computer Programming Stratagem. Normally executed by Interior Council Director."
                End If

                If categoryNr = 17 Then
                    pagepointcatno = "polCardPoints"
                    pagestratcatdesc = "Political"
                    noCharRequired = True
                    extraRuleText = "This is a Political Pack Stratagem."
                End If

                ' The suffix is added after the selection above, so every category description
                ' ends in Stratagems, while nrText keeps only the rule text.
                pagestratcatdesc = pagestratcatdesc & " Stratagems"
                nrText(categoryNr) = extraRuleText

                Dim maxPoints As Integer = 0
                ' An empty point column leaves maxPoints at 0; otherwise the regime's stored
                ' points for this category are read, including any reserve left by earlier calls.
                If pagepointcatno.Length > 1 Then
                    maxPoints = Val(game.Data.StringListObj(ResPtsListData).GetData2(0, turnId, 1, pagepointcatno, 2))
                End If

                Dim maxPoints0 As Integer = maxPoints
                ' stratValue has indexes 0 to maxPoints. For Fate and Political it marks groups of
                ' four from the top with 4: maxPoints 10 marks 10 down to 3 and leaves 0 to 2 at
                ' 0, so index k is marked when k exceeds maxPoints Mod 4. The Fate rule applies
                ' only while remaining points sit at a marked index.
                Dim stratValue(maxPoints) As Integer
                Dim t8 As Integer = maxPoints
                If categoryNr = 9 Or categoryNr = 17 Then
                    While t8 >= 4
                        stratValue(t8) = 4
                        stratValue(t8 - 1) = 4
                        stratValue(t8 - 2) = 4
                        stratValue(t8 - 3) = 4
                        t8 -= 4
                    End While
                End If

                ' Only categories that need a character and have a point column write a log
                ' header. For Fate, Political and Miscellaneous the log index is set to -1 so all
                ' of that category's log writes are skipped, which is why it is fetched again for
                ' each logged category.
                If noCharRequired = False And catagorySpecificSwitch = False Then
                    cardLogListData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(s1, 372, 0, 0))

                    If maxPoints0 > 0 And cardLogListData > -1 Then
                        Me.game.Data.StringListObj(cardLogListData).AddRowWithData(turnId.ToString, "1", vbCrLf & pagestratcatdesc, "1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        Me.game.Data.StringListObj(cardLogListData).AddRowWithData(turnId.ToString, "1", "You had " & maxPoints0.ToString & " " & pagepointcatno & " available for generation of " & pagestratcatdesc & ".")
                    End If
                Else
                    cardLogListData = -1
                End If

                ' The character context list passed to CheckLogicStringStart gets the regime id
                ' and round here; the organisation and character ids are written per event below,
                ' so give keys and weight strings are evaluated for the character that would
                ' execute the card.
                game.Data.StringListObj(CharacterListData).SetData(0, "REGIMEID", 1, turnId, True)
                game.Data.StringListObj(CharacterListData).SetData(0, "ROUND", 1, game.Data.Round, True)

                Dim keepGoingPickingCards As Boolean = True
                Dim kleurCounter As Integer = 0

                ' Each pass rebuilds the candidate list, so counts and points changed by the
                ' previous pick take effect, then draws at most one event. A new pass is requested
                ' only after a confirmed pick or a Fate-rule rejection.
                While keepGoingPickingCards = True
                    ' kleurCounter counts passes in this category: pass 1 logs the candidates, and
                    ' the Fate rule stops rejecting once it reaches 99.
                    kleurCounter += 1
                    keepGoingPickingCards = False
                    Dim sl As New SimpleList()

                    'pick all suitable events
                    For i = 0 To game.Data.StringListObj(EventsListData).Length() Step 1
                        ' Column 10 is the point cost used for drawing; column 2 is the card's
                        ' play cost, used at the card stage.
                        evNr = CInt(Val(game.Data.StringListObj(EventsListData).Data(i, 0)))
                        evName = game.Data.StringListObj(EventsListData).Data(i, 1)
                        ppCost = Val(game.Data.StringListObj(EventsListData).Data(i, 2))
                        eventPic = Val(game.Data.StringListObj(EventsListData).Data(i, 3))
                        tempString0 = game.Data.StringListObj(EventsListData).Data(i, 4)
                        stratgivelink = Val(game.Data.StringListObj(EventsListData).Data(i, 5))
                        stratgivekey = game.Data.StringListObj(EventsListData).Data(i, 6)
                        restrictType = Val(game.Data.StringListObj(EventsListData).Data(i, 7))
                        mouseOverText = game.Data.StringListObj(EventsListData).Data(i, 8)
                        weightString = game.Data.StringListObj(EventsListData).Data(i, 9)
                        Qty = Val(game.Data.StringListObj(EventsListData).Data(i, 10))
                        stratCat = Val(game.Data.StringListObj(EventsListData).Data(i, 11))
                        cardGroup = Val(game.Data.StringListObj(EventsListData).Data(i, 12))
                        altOrgLink = Val(game.Data.StringListObj(EventsListData).Data(i, 14))
                        maxUses = Val(game.Data.StringListObj(EventsListData).Data(i, 15))
                        scoreOverride = Val(game.Data.StringListObj(EventsListData).Data(i, 16))

                        ' Column 2 counts copies of this event already held or picked in this
                        ' call, and each copy raises the point cost: one gives 150%, two 300%,
                        ' eight 4000%, and nine or more give 6000 + 3000 * (count - 9) percent, so
                        ' ten gives 9000%. Fate picks pay no surcharge. Example: Qty 4 with two
                        ' held copies costs 4 * 300 / 100 = 12.
                        remainRestrictions = Val(game.Data.StringListObj(LockedInEventsListData).GetData2(0, turnId, 1, evNr, 2))
                        If remainRestrictions > 0 And categoryNr <> 9 Then
                            Dim costPercent As Integer = 150
                            If remainRestrictions = 2 Then
                                costPercent = 300
                            End If
                            If remainRestrictions = 3 Then
                                costPercent = 500
                            End If
                            If remainRestrictions = 4 Then
                                costPercent = 900
                            End If
                            If remainRestrictions = 5 Then
                                costPercent = 1500
                            End If
                            If remainRestrictions = 6 Then
                                costPercent = 2200
                            End If
                            If remainRestrictions = 7 Then
                                costPercent = 3000
                            End If
                            If remainRestrictions = 8 Then
                                costPercent = 4000
                            End If
                            If remainRestrictions >= 9 Then
                                costPercent = 6000 + 3000 * (remainRestrictions - 9)
                            End If

                            Qty = CInt(Qty * costPercent / 100)
                        End If

                        ' Eligible events have a category below 99, belong to this category's
                        ' group and are under their use cap. And binds tighter than Or, so the cap
                        ' is maxUses when it is 1 or more and 9 copies when it is below 1.
                        ' Example: maxUses 2 with 2 held copies is excluded.
                        If stratCat < 99 And cardGroup = categoryNr And (remainRestrictions < maxUses Or maxUses < 1 And remainRestrictions < 9) Then
                            'check which char can give out the event
                            charOmni = Val(game.Data.StringListObj(CharListData).GetData2(1, stratgivelink, 2, turnId, 0))
                            ' The executing organisation comes from the character list by the
                            ' event's link and the regime id, falling back to the alternative link
                            ' when none is found; charNr from the organisation list picks which
                            ' character lookup applies.
                            charNr = Val(game.Data.StringListObj(OrgListData).GetData(0, stratgivelink, 2))
                            If charOmni < 1 Then
                                charOmni = Val(game.Data.StringListObj(CharListData).GetData2(1, altOrgLink, 2, turnId, 0))
                                charNr = Val(game.Data.StringListObj(OrgListData).GetData(0, altOrgLink, 2))
                            End If
                            charId = -1
                            If charOmni > 0 Then
                                ' charNr 1 and 2 select different lookups in
                                ' Helper_GetCharacterId; any other value, or a lookup with no
                                ' result, falls back to the lookup with 8 and 0.
                                If charNr = 1 Then
                                    charId = Helper_GetCharacterId(turnId, 5, charOmni, -1, -1)
                                ElseIf charNr = 2 Then
                                    charId = Helper_GetCharacterId(turnId, 9, charOmni, -1, -1)
                                End If

                                If charId < 1 Then
                                    charId = Helper_GetCharacterId(turnId, 8, 0, -1, -1)
                                End If

                                ' These two context values must be written before the give key and
                                ' weight string are evaluated, since the logic strings read them
                                ' from this list.
                                game.Data.StringListObj(CharacterListData).SetData(0, "ORGID", 1, charOmni, True)
                                game.Data.StringListObj(CharacterListData).SetData(0, "CHARID", 1, charId, True)

                                charEmpathy = Val(game.Data.StringListObj(CharactersListData).GetData(0, charId, 20))
                                ' With an organisation but no character the event is skipped
                                ' entirely, even in the Fate and Political categories.
                                If charId > 0 Then
                                    allowed = 0
                                    ' An empty give key allows the event; otherwise the logic
                                    ' result must be above 0. Events marked in stratUsed are then
                                    ' blocked, and regimeWithForeign above 0 overrides both.
                                    If stratgivekey.Length > 0 Then
                                        allowed = CheckLogicStringStart(game.Data.StringListObj(requirementsListData).ID, game.Data.StringListObj(CharacterListData).ID, stratgivekey, 0, Nothing)
                                    Else
                                        allowed = 1
                                    End If

                                    If stratUsed(evNr) = True Then
                                        allowed = 0
                                    End If

                                    If regimeWithForeign > 0 Then
                                        allowed = 1
                                    End If

                                    If allowed > 0 Then
                                        ' The weight string's logic result is the base weight, 1
                                        ' when empty. A cost below 1 resets it to 1, so free
                                        ' events get a base weight of 1.
                                        If weightString.Length > 0 Then
                                            weight = CheckLogicStringStart(game.Data.StringListObj(requirementsListData).ID, game.Data.StringListObj(CharacterListData).ID, weightString, 0, Nothing)
                                        Else
                                            weight = 1
                                        End If

                                        If Qty < 1 Then weight = 1

                                        ' Scaling by 10000 keeps precision through the integer
                                        ' divisions that follow. Example: base 3, base cost 6 and
                                        ' one held copy give a surcharged cost of 9, then 30000 /
                                        ' 4 = 7500 and 7500 / 9 = 833.
                                        weight *= 10000
                                        If remainRestrictions > 0 And Not cardGroup = 17 Then weight = CInt(weight / ((remainRestrictions + 1) * (remainRestrictions + 1)))

                                        weight = CInt(weight / Math.Max(1, Qty))

                                        ' A Political event whose weight string is exactly 0 is
                                        ' excluded; the others in group 17 cost 1 point when
                                        ' drawn.
                                        If cardGroup = 17 And weightString = "0" Then weight = 0

                                        If weight > 0 Then
                                            If cardGroup = 17 Then Qty = 1
                                            sl.Add(evNr, weight, Qty, 0, 0, 0, 0, True, False)
                                        End If
                                    End If

                                End If
                            ElseIf noCharRequired = True Then

                                ' Reached only for Fate and Political when no organisation is
                                ' found: the same allow rules apply, but the weight is neither
                                ' reset for free events nor divided by cost, so cost affects only
                                ' affordability.
                                allowed = 0
                                If stratgivekey.Length > 0 Then
                                    allowed = CheckLogicStringStart(game.Data.StringListObj(requirementsListData).ID, game.Data.StringListObj(CharacterListData).ID, stratgivekey, 0, Nothing)
                                Else
                                    allowed = 1
                                End If

                                If stratUsed(evNr) = True Then allowed = 0

                                If regimeWithForeign > 0 Then
                                    allowed = 1
                                End If

                                If allowed > 0 Then
                                    If weightString.Length > 0 Then
                                        weight = CheckLogicStringStart(game.Data.StringListObj(requirementsListData).ID, game.Data.StringListObj(CharacterListData).ID, weightString, 0, Nothing)
                                    Else
                                        weight = 1
                                    End If

                                    weight *= 10000
                                    ' Example: base 3 with one held copy gives 30000 / 4 = 7500
                                    ' whatever the cost.
                                    If remainRestrictions > 0 And Not cardGroup = 17 Then weight = CInt(weight / ((remainRestrictions + 1) * (remainRestrictions + 1)))
                                    If cardGroup = 17 And weightString = "0" Then weight = 0

                                    If weight > 0 Then
                                        If cardGroup = 17 Then Qty = 1
                                        sl.Add(evNr, weight, Qty, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' On the first pass of a logged category with points, each candidate is
                    ' written with its cost and weight, or a single row says none was available.
                    If kleurCounter = 1 And maxPoints0 > 0 And cardLogListData > -1 Then
                        If sl.Counter > -1 Then
                            For ai = 0 To sl.Counter Step 1
                                evName = game.Data.StringListObj(EventsListData).GetData(0, sl.Id(ai), 1)
                                Me.game.Data.StringListObj(cardLogListData).AddRowWithData(turnId.ToString, "1", vbTab & "• " & evName.ToUpper & " was available for " & sl.Data1(ai).ToString & " " & pagepointcatno & ". (weight=" & sl.Weight(ai).ToString & ")")
                            Next
                        Else
                            Me.game.Data.StringListObj(cardLogListData).AddRowWithData(turnId.ToString, "1", "No Stratagems were available for generation.")
                        End If

                    End If

                    'draw a card from the available pool (random)
                    If sl.Counter > -1 And (maxPoints > 0 Or catagorySpecificSwitch = True) Then

                        ' GetRandomIdbasedOnWeight returns an event number, and FindNr maps it
                        ' back to the list position whose cost is in Data1.
                        Dim chosenId As Integer = sl.GetRandomIdbasedOnWeight()
                        Dim chosenNr As Integer = sl.FindNr(chosenId, -1, -1, -1, -1, -1)

                        Dim confirmFurtherActionCard As Integer = 0
                        evName = game.Data.StringListObj(EventsListData).GetData(0, sl.Id(chosenNr), 1)

                        ' An affordable event, or any event in category 0, is confirmed. Otherwise
                        ' a roll from 1 to the cost succeeds when it is at most the remaining
                        ' points, since Random.Next excludes its upper bound. Example: 3 points
                        ' and cost 12 succeed on 1 to 3, and chance is 300 / 12 = 25 percent.
                        If (sl.Data1(chosenNr) <= maxPoints Or catagorySpecificSwitch = True) Then
                            confirmFurtherActionCard = 1
                        Else

                            'roll dice if available BP/Points is less
                            Dim roll As Integer = DrawMod.RandyNumber.Next(1, sl.Data1(chosenNr) + 1)
                            Dim chance As Integer = CInt(maxPoints * 100 / sl.Data1(chosenNr))

                            If roll <= maxPoints Then
                                confirmFurtherActionCard = 1
                                ' On success the cost is capped at the remaining points, so the
                                ' deduction below leaves exactly 0.
                                sl.Data1(chosenNr) = maxPoints

                                If cardLogListData > -1 Then
                                    Me.game.Data.StringListObj(cardLogListData).AddRowWithData(turnId.ToString, "1", "You had " & chance.ToString & "% chance to generate " & evName.ToUpper & ". And you made the roll.")
                                End If

                            Else
                                ' A missed roll zeroes the points and leaves keepGoingPickingCards
                                ' False, so drawing for this category ends with nothing in
                                ' reserve.
                                maxPoints = 0
                                If cardLogListData > -1 Then
                                    Me.game.Data.StringListObj(cardLogListData).AddRowWithData(turnId.ToString, "1", "You had " & chance.ToString & "% chance to generate " & evName.ToUpper & ". But you missed the roll.")
                                End If
                            End If

                        End If

                        ' Fate rule: cost and weight here come from columns 2 and 9 of the events
                        ' row, not the drawing cost in column 10. A second free card is rejected
                        ' and redrawn, while a card with weight 150 or less and a positive cost,
                        ' or a cost of 0 or less, sets a flag that the group-of-four check reads.
                        If categoryNr = 9 AndAlso confirmFurtherActionCard = 1 AndAlso stratValue(maxPoints) = 4 AndAlso kleurCounter < 99 Then
                            Dim cardCostValue As Integer = Val(game.Data.StringListObj(EventsListData).GetData(0, sl.Id(chosenNr), 2))
                            Dim cardWeightValue As Integer = Val(game.Data.StringListObj(EventsListData).GetData(0, sl.Id(chosenNr), 9))
                            Dim foundRow As Integer = 0
                            If freeCardPicked And cardCostValue <= 0 Then
                                confirmFurtherActionCard = 0
                                keepGoingPickingCards = True
                            Else
                                If cardWeightValue <= 150 And cardCostValue > 0 Then lowWeightCardPicked = True
                                If cardCostValue <= 0 Then freeCardPicked = True
                                ' Position in the group of four comes from the remaining points:
                                ' (maxPoints + 4) Mod 4 = 2 needs a low-weight or free card picked
                                ' so far, and 1 needs both, after which both flags reset for the
                                ' next group. Example: 6 points gives 2, 5 gives 1, while 8 gives
                                ' 0 and 7 gives 3, which accept any card.
                                If (maxPoints + 4) Mod 4 = 2 Then
                                    If Not lowWeightCardPicked And Not freeCardPicked Then
                                        confirmFurtherActionCard = 0
                                        keepGoingPickingCards = True
                                    End If
                                ElseIf (maxPoints + 4) Mod 4 = 1 Then
                                    If Not lowWeightCardPicked Or Not freeCardPicked Then
                                        confirmFurtherActionCard = 0
                                        keepGoingPickingCards = True
                                    Else
                                        lowWeightCardPicked = False
                                        freeCardPicked = False
                                    End If
                                End If
                                'prevent duplicate policy cards
                                foundRow = Val(game.Data.StringListObj(LockedInEventsListData).FindRow3(0, turnId, 1, chosenId, 3, 1))
                                ' A Fate event that already has a flagged staging row for this
                                ' regime is rejected and redrawn instead of adding a copy.
                                If foundRow > -1 Then
                                    confirmFurtherActionCard = 0
                                    keepGoingPickingCards = True
                                End If
                            End If

                        End If

                        ' A confirmed pick is recorded in the staging list and paid for, then
                        ' another pass is requested.
                        If confirmFurtherActionCard = 1 Then
                            If cardLogListData > -1 Then
                                Me.game.Data.StringListObj(cardLogListData).AddRowWithData(turnId.ToString, "1", evName.ToUpper & " got generated at a cost of " & Math.Min(sl.Data1(chosenNr), maxPoints).ToString & " BP.")
                            End If

                            timesused = Val(game.Data.StringListObj(LockedInEventsListData).GetData2(0, turnId, 1, chosenId, 2))
                            If timesused < 0 Then timesused = 0
                            timesused += 1
                            ' The count goes into the row with flag 1 in column 3 when one exists,
                            ' so repeated picks add copies to one row; otherwise a new row with
                            ' count 1 and flag 1 is added. The rising count raises the surcharge
                            ' and lowers the weight on the next pass.
                            Dim lockedRow As Integer = game.Data.StringListObj(LockedInEventsListData).FindRow3(0, turnId, 1, chosenId, 3, 1)
                            If lockedRow > -1 Then
                                Dim lockedUses As Integer = Val(game.Data.StringListObj(LockedInEventsListData).Data(lockedRow, 2))
                                lockedUses += 1
                                game.Data.StringListObj(LockedInEventsListData).Data(lockedRow, 2) = lockedUses.ToString
                            Else
                                Me.game.Data.StringListObj(LockedInEventsListData).AddRowWithData(turnId.ToString, chosenId.ToString, 1.ToString, 1.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If

                            ' Political picks in the Political category cost 1 point each; other
                            ' picks pay their capped cost, which drives points below 0 only in
                            ' category 0, whose points are never stored.
                            If cardGroup = 17 And categoryNr = 17 Then
                                maxPoints -= 1
                            Else
                                maxPoints -= sl.Data1(chosenNr)
                            End If

                            keepGoingPickingCards = True
                        End If

                    End If
                End While

                ' Unspent points are logged as a reserve and stored back, clamped at 0, for the
                ' next call; category 0 has no column and stores nothing.
                If maxPoints0 > 0 And maxPoints > 0 And catagorySpecificSwitch = False Then

                    If cardLogListData > -1 Then
                        Me.game.Data.StringListObj(cardLogListData).AddRowWithData(turnId.ToString, "1", "Leaving " & maxPoints.ToString & " BP in reserve for next " & pagestratcatdesc & " generation.")
                    End If

                End If

                If catagorySpecificSwitch = False Then
                    If maxPoints < 0 Then maxPoints = 0
                    game.Data.StringListObj(ResPtsListData).SetData2(0, turnId, 1, pagepointcatno, 2, maxPoints, True)
                End If

                ' Fate and Political points never carry over: their column is reset to 0 after
                ' drawing, replacing the reserve just stored.
                If categoryNr = 9 Then
                    game.Data.StringListObj(ResPtsListData).SetData2(0, turnId, 1, pagepointcatno, 2, 0, True)
                End If

                If categoryNr = 17 Then
                    game.Data.StringListObj(ResPtsListData).SetData2(0, turnId, 1, pagepointcatno, 2, 0, True)
                End If

            End If
        Next

    End If

    ' Card stage, run in both modes: each staging row of this regime becomes as many cards as its
    ' count in column 2, with the flag in column 3 and the type in column 4 affecting cost, colour
    ' and reports.
    For i = 0 To game.Data.StringListObj(LockedInEventsListData).Length() Step 1
        statgiverId = Val(game.Data.StringListObj(LockedInEventsListData).Data(i, 0))

        If statgiverId = turnId Then
            lockedEvNr = Val(game.Data.StringListObj(LockedInEventsListData).Data(i, 1))
            lockedCount = Val(game.Data.StringListObj(LockedInEventsListData).Data(i, 2))
            lockedFirst = Val(game.Data.StringListObj(LockedInEventsListData).Data(i, 3))
            lockedType = Val(game.Data.StringListObj(LockedInEventsListData).Data(i, 4))

            ' A count of 0 or below creates no card, but the row is still deleted at the end.
            If lockedCount > 0 Then
                For ai = 1 To lockedCount
                    'get original event
                    evRow = game.Data.StringListObj(EventsListData).FindRow(0, lockedEvNr)
                    ' Event data is reloaded from the events row with the staging row's event
                    ' number; column 2 stays text here because the play cost may be a logic
                    ' expression.
                    evNr = Val(game.Data.StringListObj(EventsListData).Data(evRow, 0))
                    evName = game.Data.StringListObj(EventsListData).Data(evRow, 1)
                    ppCostString = game.Data.StringListObj(EventsListData).Data(evRow, 2)
                    eventPic = Val(game.Data.StringListObj(EventsListData).Data(evRow, 3))
                    tempString0 = game.Data.StringListObj(EventsListData).Data(evRow, 4)
                    stratgivelink = Val(game.Data.StringListObj(EventsListData).Data(evRow, 5))
                    stratgivekey = game.Data.StringListObj(EventsListData).Data(evRow, 6)
                    restrictType = Val(game.Data.StringListObj(EventsListData).Data(evRow, 7))
                    mouseOverText = game.Data.StringListObj(EventsListData).Data(evRow, 8)
                    weightString = game.Data.StringListObj(EventsListData).Data(evRow, 9)
                    Qty = Val(game.Data.StringListObj(EventsListData).Data(evRow, 10))
                    stratCat = Val(game.Data.StringListObj(EventsListData).Data(evRow, 11))
                    cardGroup = Val(game.Data.StringListObj(EventsListData).Data(evRow, 12))
                    altOrgLink = Val(game.Data.StringListObj(EventsListData).Data(evRow, 14))

                    ' Collects column 4 of every event key row naming this event in brackets, when
                    ' longer than one character, as bullet lines joined by line breaks; the text
                    ' reaches the tooltip only for restrict types 1 and 2.
                    customCostExpression = ""

                    For i2 = 0 To game.Data.StringListObj(EventKeysListData).Length()
                        st = "[" & evNr.ToString & "]"
                        If InStr(game.Data.StringListObj(EventKeysListData).Data(i2, 0), st) > 0 Then
                            If game.Data.StringListObj(EventKeysListData).Data(i2, 4).Length > 1 Then
                                If customCostExpression.Length > 0 Then
                                    customCostExpression &= vbCrLf
                                End If
                                customCostExpression = customCostExpression & Chr(149) & " " & game.Data.StringListObj(EventKeysListData).Data(i2, 4)
                            End If
                        End If
                    Next

                    'add custom cost determined cost as option as well
                    If customCostExpression.Length > 0 Then
                        If restrictType = 1 Then
                            If mouseOverText.Length > 1 Then
                                mouseOverText = mouseOverText & vbCrLf & vbCrLf & customCostExpression
                            Else
                                mouseOverText = customCostExpression
                            End If
                        ElseIf restrictType = 2 Then
                            If mouseOverText.Length > 1 Then
                                mouseOverText = mouseOverText & vbCrLf & vbCrLf & customCostExpression
                            Else
                                mouseOverText = customCostExpression
                            End If
                        End If
                    End If

                    ' The category rule text from nrText goes in front of the tooltip for groups 1
                    ' to 98, when the category loop ran in this call and the text is longer than
                    ' one character.
                    If cardGroup > 0 And cardGroup < 99 Then
                        If Not IsNothing(nrText(cardGroup)) Then
                            If nrText(cardGroup).Length > 1 Then
                                If mouseOverText.Length > 0 Then
                                    mouseOverText = nrText(cardGroup) & vbCrLf & vbCrLf & mouseOverText
                                Else
                                    mouseOverText = nrText(cardGroup)
                                End If
                            End If
                        End If
                    End If

                    ' Same organisation and character lookup as in drawing, but here a card may
                    ' still be created without a character.
                    charOmni = Val(game.Data.StringListObj(CharListData).GetData2(1, stratgivelink, 2, turnId, 0))
                    charNr = Val(game.Data.StringListObj(OrgListData).GetData(0, stratgivelink, 2))
                    If charOmni < 1 Then
                        charOmni = Val(game.Data.StringListObj(CharListData).GetData2(1, altOrgLink, 2, turnId, 0))
                        charNr = Val(game.Data.StringListObj(OrgListData).GetData(0, altOrgLink, 2))
                    End If
                    charId = -1
                    usedFallbackChar = False
                    If charNr = 1 Then
                        charId = Helper_GetCharacterId(turnId, 5, charOmni, -1, -1)
                    ElseIf charNr = 2 Then
                        charId = Helper_GetCharacterId(turnId, 9, charOmni, -1, -1)
                    End If
                    If charId < 1 Then
                        charId = Helper_GetCharacterId(turnId, 8, 0, -1, -1)
                        usedFallbackChar = True
                    End If
                    ' When the fallback lookup was used, empathy counts as 0, so the full
                    ' surcharge below applies.
                    charEmpathy = Val(game.Data.StringListObj(CharactersListData).GetData(0, charId, 20))
                    If usedFallbackChar Then
                        charEmpathy = 0
                    End If
                    game.Data.StringListObj(CharacterListData).SetData(0, "ORGID", 1, charOmni, True)
                    game.Data.StringListObj(CharacterListData).SetData(0, "CHARID", 1, charId, True)

                    ' A cost is evaluated as a logic expression unless it round-trips as an
                    ' integer: 12 stays 12, while 05 or any expression text differs from its
                    ' integer form and is evaluated.
                    If CInt(Val(ppCostString)).ToString <> ppCostString Then
                        ppCost = CheckLogicStringStart(game.Data.StringListObj(requirementsListData).ID, game.Data.StringListObj(CharacterListData).ID, ppCostString, 0, Nothing)
                    Else
                        ppCost = CInt(Val(ppCostString))
                    End If
                    ' Cards outside category 9 get a surcharge of (100 - empathy) percent of their
                    ' cost. Example: cost 10 with empathy 60 gives 10 + 4 = 14, and with empathy 0
                    ' gives 20.
                    If stratCat <> 9 Then
                        ppCost += CInt(ppCost * ((100 - charEmpathy) / 100))
                    End If
                    ' Type 1 rows give free cards; their Fate cards also miss the free colour and
                    ' report below, which require a type below 1.
                    If lockedType = 1 Then
                        ppCost = 0
                    End If
                    ' Fate and Political cards skip the character requirement in the creation
                    ' test.
                    alwaysGive = False
                    If stratCat = 9 Then
                        alwaysGive = True
                    End If
                    If cardGroup = 17 Then
                        alwaysGive = True
                    End If

                    ' The give key is checked again only at a normal call, and a failure sets
                    ' stratCat to 999, which fails the creation test. regimeWithForeign forces a
                    ' pass, as do Fate events of group 9 and categories 1 to 3 whose lower-cased
                    ' key holds che(249,2 or chk(249,2 but not regimefeat.
                    If stratgivekey.Length > 0 And Not addExtraDuringTurn Then
                        reqResult = CheckLogicStringStart(game.Data.StringListObj(requirementsListData).ID, game.Data.StringListObj(CharacterListData).ID, stratgivekey, 0, Nothing)
                        If regimeWithForeign > 0 Then
                            reqResult = 1
                        End If
                        ignoreRequirement = False
                        If (stratCat = 1 Or stratCat = 2 Or stratCat = 3) AndAlso (InStr(stratgivekey.ToLower, "che(249,2") > 0 Or InStr(stratgivekey.ToLower, "chk(249,2") > 0) AndAlso InStr(stratgivekey.ToLower, "regimefeat") < 1 Then
                            ignoreRequirement = True
                        End If
                        If stratCat = 9 And cardGroup = 9 Then
                            ignoreRequirement = True
                        End If
                        If ignoreRequirement Then
                            reqResult = 1
                        End If
                        If reqResult < 1 Then
                            stratCat = 999
                        End If
                    End If

                    ' A card is created when it skips the character requirement, a character was
                    ' found, or no organisation kind applies (charNr below 1), and its category is
                    ' below 99.
                    If (alwaysGive Or (charId > 0 Or charNr < 1)) And stratCat < 99 Then

                        game.Data.AddActionCard()
                        ' AddActionCard appends, so the new card sits at the counter's index.
                        cardIdx = game.Data.ActionCardCounter
                        game.Data.ActionCardObj(cardIdx).Title = evName
                        ' TempVar0 holds the event number, which the rebuild at the next normal
                        ' call reads to recreate the row; TempVar1 marks extra-turn cards with the
                        ' round, sending them to a fresh row in that rebuild.
                        game.Data.ActionCardObj(cardIdx).TempVar0 = evNr
                        If addExtraDuringTurn = True Then game.Data.ActionCardObj(cardIdx).TempVar1 = game.Data.Round
                        game.Data.ActionCardObj(cardIdx).PPCost = ppCost
                        game.Data.ActionCardObj(cardIdx).EventPicNr = eventPic

                        ' The card text is the event's column 4 passed through Helper_Lookup.
                        tempString0 = Helper_Lookup(tempString0)
                        game.Data.ActionCardObj(cardIdx).Text = tempString0

                        game.Data.ActionCardObj(cardIdx).ColorScheme = 0

                        ' Fate cards move their cost into the custom cost fields with type 1 and a
                        ' play cost of 0, and take a display category from the restrict type: 0 to
                        ' 4, 1 to 3, 2 to 7, 3 to 6, 4 to 8, 5 to 9. Event numbers 100400 to
                        ' 100499 get 13 instead, which becomes 10 below.
                        If stratCat = 9 And cardGroup < 999 And Not cardGroup = 17 Then
                            game.Data.ActionCardObj(cardIdx).customCostType = 1
                            game.Data.ActionCardObj(cardIdx).customCostQty = ppCost
                            game.Data.ActionCardObj(cardIdx).PPCost = 0
                            If restrictType = 0 Then
                                stratCat = 4
                            End If
                            If restrictType = 1 Then
                                stratCat = 3
                            End If
                            If restrictType = 2 Then
                                stratCat = 7
                            End If
                            If restrictType = 3 Then
                                stratCat = 6
                            End If
                            If restrictType = 4 Then
                                stratCat = 8
                            End If
                            If restrictType = 5 Then
                                stratCat = 9
                            End If
                            If evNr >= 100400 And evNr <= 100499 Then
                                stratCat = 13
                            End If
                            ' Colour 1 marks Fate cards, and colour 2 marks those that are free
                            ' and come from rows of type 0 or less.
                            game.Data.ActionCardObj(cardIdx).ColorScheme = 1
                            If ppCost <= 0 And lockedType < 1 Then
                                game.Data.ActionCardObj(cardIdx).ColorScheme = 2
                            End If
                            ' A Fate report is added for the first copy of a flagged row only,
                            ' using the index of the card just added.
                            If CInt(Val(game.Data.StringListObj(LockedInEventsListData).Data(i, 3))) = 1 And ai = 1 And lockedType < 1 Then
                                Helper_AddDetailedReport(DetailType.FateCard, game.Data.ActionCardCounter, "", -1)
                            End If
                        End If
                        ' Political reports have no first-copy test, so each copy of a flagged row
                        ' of type 0 or less adds one.
                        If cardGroup = 17 Then
                            If CInt(Val(game.Data.StringListObj(LockedInEventsListData).Data(i, 3))) = 1 And lockedType < 1 Then
                                Helper_AddDetailedReport(DetailType.PoliticalPack, game.Data.ActionCardCounter, "", -1)
                            End If
                        End If

                        ' Categories 10, 11 and 14 are remapped with the same restrict-type table
                        ' as Fate; category 10 also gets colour 3, and category 11 gets colour 4
                        ' and a fixed play cost of 5 that replaces the empathy-adjusted cost.
                        If stratCat = 10 Then
                            If restrictType = 0 Then
                                stratCat = 4
                            End If
                            If restrictType = 1 Then
                                stratCat = 3
                            End If
                            If restrictType = 2 Then
                                stratCat = 7
                            End If
                            If restrictType = 3 Then
                                stratCat = 6
                            End If
                            If restrictType = 4 Then
                                stratCat = 8
                            End If
                            If restrictType = 5 Then
                                stratCat = 9
                            End If
                            game.Data.ActionCardObj(cardIdx).ColorScheme = 3
                        End If
                        If stratCat = 11 Then
                            If restrictType = 0 Then
                                stratCat = 4
                            End If
                            If restrictType = 1 Then
                                stratCat = 3
                            End If
                            If restrictType = 2 Then
                                stratCat = 7
                            End If
                            If restrictType = 3 Then
                                stratCat = 6
                            End If
                            If restrictType = 4 Then
                                stratCat = 8
                            End If
                            If restrictType = 5 Then
                                stratCat = 9
                            End If
                            game.Data.ActionCardObj(cardIdx).PPCost = 5
                            game.Data.ActionCardObj(cardIdx).ColorScheme = 4
                        End If

                        ' Category 13 becomes 10 only after the category 10 check, so it is not
                        ' remapped again. Example: Fate event 100410 with restrict type 1 goes 9,
                        ' then 3, then 13, and ends as 10.
                        If stratCat = 13 Then
                            stratCat = 10
                        End If

                        If stratCat = 14 Then
                            If restrictType = 0 Then
                                stratCat = 4
                            End If
                            If restrictType = 1 Then
                                stratCat = 3
                            End If
                            If restrictType = 2 Then
                                stratCat = 7
                            End If
                            If restrictType = 3 Then
                                stratCat = 6
                            End If
                            If restrictType = 4 Then
                                stratCat = 8
                            End If
                            If restrictType = 5 Then
                                stratCat = 9
                            End If
                        End If

                        ' With regime feat 591, category 6 cards cost half, rounded up, so 7
                        ' becomes 4; this reads the final category after all remapping.
                        If game.EventRelatedObj.CheckHardHasRegimeFeat(turnId, 591) > 0 Then
                            If stratCat = 6 Then
                                game.Data.ActionCardObj(cardIdx).PPCost = CInt(Math.Ceiling(game.Data.ActionCardObj(cardIdx).PPCost / 2))
                            End If
                        End If
                        game.Data.ActionCardObj(cardIdx).Category = stratCat
                        game.Data.ActionCardObj(cardIdx).MouseOver = mouseOverText
                        execEventId = -1
                        ' Every branch resolves the same pre-execute event; they differ only in
                        ' targeting fields: restrict types 1 and 2 set the area slot and value, 3
                        ' and 5 set unit selection, and the rest set neither.
                        If restrictType = 1 Or restrictType = 2 Then
                            execEventId = CheckGetEventByLib("SE_Data", 540, 0, 0)
                            game.Data.ActionCardObj(cardIdx).AreaSlot = 0
                            game.Data.ActionCardObj(cardIdx).AreaValue = 1
                        ElseIf restrictType = 3 Then
                            execEventId = CheckGetEventByLib("SE_Data", 540, 0, 0)
                            game.Data.ActionCardObj(cardIdx).UnitSelect = True
                        ElseIf restrictType = 5 Then
                            execEventId = CheckGetEventByLib("SE_Data", 540, 0, 0)
                            game.Data.ActionCardObj(cardIdx).UnitSelect = True
                        ElseIf restrictType = 4 Then
                            execEventId = CheckGetEventByLib("SE_Data", 540, 0, 0)
                        Else
                            execEventId = CheckGetEventByLib("SE_Data", 540, 0, 0)
                        End If
                        game.Data.ActionCardObj(cardIdx).PreExecuteEvent = execEventId

                        ' All cards share one execute event from the same library.
                        execEventId = CheckGetEventByLib("SE_Data", 541, 0, 0)
                        game.Data.ActionCardObj(cardIdx).ExecuteEvent = execEventId

                        ' The card joins the hand only after all its fields are set.
                        game.Data.RegimeObj(game.Data.Turn).AddActionCard(cardIdx)

                        ' For the first copy of a flagged row outside groups 9 and 17, the current
                        ' round's count for this event in the locked card list goes up by 1; the
                        ' pruning at the top of normal calls drops counts from earlier rounds.
                        If ai = 1 And lockedFirst = 1 And Not cardGroup = 9 And Not cardGroup = 17 And LockedCardEventsListData > 0 Then
                            Dim lockedCardUses As Integer = Val(game.Data.StringListObj(LockedCardEventsListData).GetData3(0, turnId, 1, evNr, 3, game.Data.Round, 2))
                            lockedCardUses += 1
                            Me.game.Data.StringListObj(LockedCardEventsListData).SetData3(0, turnId, 1, evNr, 3, game.Data.Round, 2, lockedCardUses, True)
                        End If

                    End If
                Next
            End If

        End If

    Next

    'remove used restrictions (all)
    For i = Me.game.Data.StringListObj(LockedInEventsListData).Length() To 0 Step -1
        ' All of this regime's staging rows are deleted, since their cards now sit in the hand;
        ' the next normal call rebuilds rows from the hand. Reverse order keeps RemoveRow from
        ' shifting rows not yet visited.
        statgiverId = Val(Me.game.Data.StringListObj(LockedInEventsListData).Data(i, 0))
        If statgiverId = turnId Then
            Me.game.Data.StringListObj(LockedInEventsListData).RemoveRow(i)
        End If
    Next

End Sub


End Class
