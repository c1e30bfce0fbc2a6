Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Story 801: a faction of the regime whose turn it is puts a demand on the table. The faction is
    ''' instance1id, or with 0 the one whose attitude sum is lowest. The demand is written to the
    ''' storyline list (demand id, faction, its happiness row, speaker, reply -1 until answered) once
    ''' per open demand, and the page offers Accept (ACCEPT 1) and Refuse (ACCEPT 0) to the decision
    ''' event, with STORYID, INSTANCE1ID, CHARID and DEMANDID hidden, as
    ''' ExecHardcodedDecision_Demand_Make reads them.
    ''' </summary>
    Public Sub ExecHardcodedStory_Demand_Make(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim regId, factions, happiness, storyline, sums, i, factionId, happyRow, charId, demandId, sum, lowest, y, decisionEvent, currentHappy As Integer
        Dim factionName, txt As String

        ' The regime whose turn it is owns the demand; its id keys both the attitude sums and the
        ' character lookups below.
        regId = game.Data.RegimeObj(game.Data.Turn).id
        ' Each list id is -1 when the list is not found, and the checks below either fall back or
        ' leave on that value.
        factions = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_factions, 0, 0))
        happiness = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_happiness, 0, 0))
        storyline = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_storyline, 0, 0))
        sums = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_faction_attitude_sums, 0, 0))
        decisionEvent = CheckGetEventByLib("SE_Present", 517)

        factionId = -1
        ' A given faction is used only if its id appears in column 0 of the faction list; any
        ' other id also falls back to the lowest attitude sum.
        If instance1id > 0 And factions > -1 Then
            If game.Data.StringListObj(factions).FindRow(0, instance1id) > -1 Then factionId = instance1id
        End If
        If factionId = -1 And factions > -1 And sums > -1 Then
            ' The strict comparison keeps the first faction on ties, and a sum of 99999 or more is
            ' never chosen, so factionId stays -1 if every sum is that high. Example: sums 5, 3
            ' and 3 pick the second row.
            lowest = 99999
            For i = 0 To game.Data.StringListObj(factions).Length
                factionName = game.Data.StringListObj(factions).Data(i, EnumStringlistFactionData.name)
                ' The sum is looked up by this regime's id and the faction's name.
                sum = CInt(Val(game.Data.StringListObj(sums).GetData2(0, regId, EnumStringlistDataSums.sum, factionName, EnumStringlistDataSums.indexes2)))
                If sum < lowest Then
                    lowest = sum
                    factionId = CInt(Val(game.Data.StringListObj(factions).Data(i, 0)))
                End If
            Next
        End If

        IO_AddClear()
        IO_AddHidden("STORYID", storyId)
        ' STORYID is added before this check, so even the no-demand page carries it.
        If factionId = -1 Or storyline = -1 Or happiness = -1 Then
            y = Helper_TextIntro("Demands")
            IO_AddText("Sir," & vbCrLf & vbCrLf & "No faction has a demand for us at this time." & vbCrLf & vbCrLf & Helper_TextExtro(), 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
            Exit Sub
        End If
        factionName = game.Data.StringListObj(factions).GetData(0, factionId, EnumStringlistFactionData.name)

        ' The happiness row of the group the faction speaks for, found by name.
        happyRow = -1
        ' The name match ignores case. If no row matches, the first happiness row stands in; with
        ' an empty list happyRow stays -1.
        For i = 0 To game.Data.StringListObj(happiness).Length
            If LCase(game.Data.StringListObj(happiness).Data(i, EnumStringlistHappinessData.name)) = LCase(factionName) Then
                happyRow = CInt(Val(game.Data.StringListObj(happiness).Data(i, 0)))
                Exit For
            End If
        Next
        If happyRow = -1 And game.Data.StringListObj(happiness).Length > -1 Then happyRow = CInt(Val(game.Data.StringListObj(happiness).Data(0, 0)))
        ' The supreme government character is preferred; an id below 1 falls back to the second
        ' lookup.
        charId = Helper_GetCharacterId(regId, EnumFactionReputation2.government_supreme, 0, 0, -1)
        If charId < 1 Then charId = Helper_GetCharacterId(regId, 8)

        ' An unanswered demand of this faction is shown again rather than made twice.
        demandId = -1
        ' Only the first open row of this faction is used, so repeated visits keep the same
        ' DEMANDID until a reply is stored.
        For i = 0 To game.Data.StringListObj(storyline).Length
            If CInt(Val(game.Data.StringListObj(storyline).Data(i, EnumStringlistStorylineData.instanceid))) = factionId AndAlso CInt(Val(game.Data.StringListObj(storyline).Data(i, EnumStringlistStorylineData.demand_reply))) = -1 Then
                demandId = CInt(Val(game.Data.StringListObj(storyline).Data(i, EnumStringlistStorylineData.demandId)))
                Exit For
            End If
        Next
        If demandId = -1 Then
            ' New ids follow the highest one in use, and Math.Max gives 1 when that highest value
            ' is below 0. Example: a highest id of 7 gives 8.
            demandId = Math.Max(0, game.Data.StringListObj(storyline).GetHighestValue(EnumStringlistStorylineData.demandId, False)) + 1
            Do While game.Data.StringListObj(storyline).Width < 4
                game.Data.StringListObj(storyline).AddCol(game.Data.StringListObj(storyline).Width, "New Col")
            Loop
            ' Only the first five cells carry data; the rest of the row is left blank.
            game.Data.StringListObj(storyline).AddRowWithData(demandId.ToString, factionId.ToString, happyRow.ToString, charId.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

        IO_AddHidden("INSTANCE1ID", factionId)
        IO_AddHidden("CHARID", charId)
        IO_AddHidden("DEMANDID", demandId)

        ' The happiness shown comes from the row whose column 0 equals happyRow, so happyRow is a
        ' row id and not a row index.
        currentHappy = CInt(Val(game.Data.StringListObj(happiness).GetData(0, happyRow, EnumStringlistHappinessData.value)))
        y = Helper_TextIntro("Demand of the " & factionName)
        txt = "Sir," & vbCrLf & vbCrLf
        txt &= "The " & factionName & " have come forward with a demand and expect an answer from you. "
        txt &= "Their happiness stands at " & currentHappy.ToString & ". "
        txt &= "Accepting will please them; a refusal will cost us their goodwill and weaken our " & factionName & " profile."
        ' y grows by the measured text height and then 30 more, so the buttons sit below the text
        ' whatever its length.
        y += IO_AddTextAndReturnHeight(txt, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
        y += 30
        ' Both buttons send the ACCEPT key to the decision event, with the yes or no value of
        ' EnumDemandId.
        IO_AddButton("Accept", 0, y, 200, "ACCEPT", EnumDemandId.yes, 0, "Accept the demand of the " & factionName & ".", decisionEvent)
        IO_AddButton("Refuse", 220, y, 200, "ACCEPT", EnumDemandId.no, 0, "Refuse the demand of the " & factionName & ".", decisionEvent)
        y += 50
        IO_AddText(Helper_TextExtro(), 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
    End Sub

    ''' <summary>
    ''' Story 822: what the secretary knows of the trade of regime instance1id (the own regime for 0):
    ''' from the trade log (SE_Data 400) of the last five rounds, per item the amount its zones bought
    ''' and the credits paid, plus the credits its populations got back from and owed to traders.
    ''' Without fog of war, or for the own regime, everything is known; otherwise at least some recon
    ''' (list 275) is needed.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_OtherRegimeTrade(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim regimeId, r, recon, y, tradeLog, items, reconList, i, code, itemId, qty, crd, fromRound, rebate, debt, totalCrd As Integer
        Dim bought As New SimpleList
        Dim txt, itemName As String

        ' The return value stays 0 on every early exit and becomes 1 only once the purchases
        ' section has been written.
        game.EditObj.se1_ExecReturnValue = 0
        regimeId = instance1id
        ' Any id below 1 means the own regime.
        If instance1id < 1 Then regimeId = game.Data.RegimeObj(game.Data.Turn).id
        ' r is the regime's index in RegimeObj, and -1 when no regime has that id.
        r = game.HandyFunctionsObj.GetRegimeByID(regimeId)
        IO_AddClear()
        If r = -1 Then
            IO_AddText("Sir," & vbCrLf & vbCrLf & "This Regime seems to exist no longer... our apologies.", 0, 50, 800, IO_ColNr.Black, IO_FontNr.Regular)
            Exit Sub
        End If
        tradeLog = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 400, 0, 0))
        items = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 149, 0, 0))
        reconList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 275, 0, 0))

        ' 999 means full knowledge. Recon is looked up only with fog of war on, for another
        ' regime, and when list 275 exists, keyed on the own regime, the target regime and the
        ' text recon.
        recon = 999
        If game.Data.FOWOn And regimeId <> game.Data.RegimeObj(game.Data.Turn).id And reconList > -1 Then
            recon = CInt(Val(game.Data.StringListObj(reconList).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, regimeId, 2, "recon", 3)))
        End If

        ' Regimes whose symbol sprite name contains "trans." get neither the stamp nor the symbol.
        If InStr(game.Data.RegimeObj(r).SymbolSpriteName, "trans.") < 1 Then
            IO_AddTemporaryPic(510, 0, 240, 240, "shadow/interface/stamp1.png", Color.FromArgb(58, 0, 0, 0), 15)
            IO_AddTemporaryPic(550, 40, 160, 160, game.Data.RegimeObj(r).SymbolSpriteName, Color.FromArgb(58, 0, 0, 0), 15)
        End If
        y = Helper_TextIntro(game.Data.RegimeObj(r).Name & " Trade Report", 0, -1, 1)
        y += 20
        txt = "Sir," & vbCrLf & vbCrLf
        If recon < 1 Then
            txt &= "We have no intell on the trade of this regime. Spies or diplomatic contacts would tell us more."
            y += IO_AddTextAndReturnHeight(txt, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
            IO_AddText(Helper_TextExtro(), 0, y + 20, 800, IO_ColNr.Black, IO_FontNr.Regular)
            Exit Sub
        End If
        ' Example: round 10 gives 6, so rounds 6 to 10 count; in rounds 1 to 5 everything from
        ' round 1 counts.
        fromRound = Math.Max(1, game.Data.Round - 4)
        txt &= "These are the purchases of the populations of " & game.Data.RegimeObj(r).Name & " with the traders since round " & fromRound.ToString & "."
        y += IO_AddTextAndReturnHeight(txt, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
        y += 10

        If tradeLog > -1 Then
            For i = 0 To game.Data.StringListObj(tradeLog).Length
                ' Log column 9 holds the regime and column 1 the round; column 3 is the entry
                ' code, 5 the item, 6 the amount and 7 the credits.
                If CInt(Val(game.Data.StringListObj(tradeLog).Data(i, 9))) = regimeId AndAlso CInt(Val(game.Data.StringListObj(tradeLog).Data(i, 1))) >= fromRound Then
                    code = CInt(Val(game.Data.StringListObj(tradeLog).Data(i, 3)))
                    itemId = CInt(Val(game.Data.StringListObj(tradeLog).Data(i, 5)))
                    qty = CInt(Val(game.Data.StringListObj(tradeLog).Data(i, 6)))
                    crd = CInt(Val(game.Data.StringListObj(tradeLog).Data(i, 7)))
                    If code = 22 Then
                        ' bought is keyed by item id: Weight carries the amount and Data1 the
                        ' credits, and each purchase adds its crd to that item's credit total.
                        bought.AddWeight(itemId, qty, 0, 0, 0, 0, 0, True, False, False)
                        bought.AddData(itemId, 1, bought.FindData(itemId, 1) + crd)
                        ' totalCrd covers purchases only; rebates and debts are summed separately.
                        totalCrd += crd
                    ElseIf code = 28 Then
                        rebate += crd
                    ElseIf code = 26 Then
                        debt += crd
                    End If
                End If
            Next
        End If

        ' Counter is the last index, so -1 means no purchase entry matched.
        If bought.Counter = -1 Then
            y += IO_AddTextAndReturnHeight("No purchases were recorded.", 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
        Else
            IO_AddText("ITEM", 0, y, 300, IO_ColNr.Black, IO_FontNr.RegularBold)
            IO_AddText("BOUGHT", 320, y, 150, IO_ColNr.Black, IO_FontNr.RegularBold)
            IO_AddText("CREDITS", 480, y, 150, IO_ColNr.Black, IO_FontNr.RegularBold)
            y += 22
            bought.ReverseSort()
            For i = 0 To bought.Counter
                ' The name from the item list replaces the numbered fallback only when the list
                ' exists and the name is not empty.
                itemName = "Item " & bought.Id(i).ToString
                If items > -1 Then
                    If Len(game.Data.StringListObj(items).GetData(0, bought.Id(i), 1)) > 0 Then itemName = game.Data.StringListObj(items).GetData(0, bought.Id(i), 1)
                End If
                IO_AddText(itemName, 0, y, 300, IO_ColNr.Black, IO_FontNr.Regular)
                IO_AddText(bought.Weight(i).ToString, 320, y, 150, IO_ColNr.Black, IO_FontNr.Regular)
                IO_AddText(bought.Data1(i).ToString & " Cr", 480, y, 150, IO_ColNr.Black, IO_FontNr.Regular)
                y += 20
            Next
            y += 10
            txt = "In all " & totalCrd.ToString & " Cr were spent with traders."
            ' Rebates and debts appear only in this branch, so they are not shown when no
            ' purchases were recorded.
            If rebate > 0 Then txt &= " Traders gave back " & rebate.ToString & " Cr in rebates."
            If debt > 0 Then txt &= " Populations ran up " & debt.ToString & " Cr of debt with traders."
            y += IO_AddTextAndReturnHeight(txt, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
        End If
        game.EditObj.se1_ExecReturnValue = 1
        IO_AddText(Helper_TextExtro(), 0, y + 20, 800, IO_ColNr.Black, IO_FontNr.Regular)
    End Sub

End Class
