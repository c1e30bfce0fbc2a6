' Builds two report screens and applies one decision for the regime whose turn it is, each method
' taking the regime id from game.Data.RegimeObj(game.Data.Turn). Every method resolves its tables
' in the same way, with CheckStringlistID giving an id and GetStringListByID turning it into an
' index into game.Data.StringListObj. Output goes through the IO_ helpers, with a running Y value
' (loopB) that advances by returned heights or fixed steps. The Virtus report lists the regime's
' structural forces in increase and decrease columns, then shows three momentum panels. The
' discovery-focus decision reads the player's choice from UDS keys, updates the junction table and
' removes the pending event row before replying over vidcom.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Draws the Virtus report. First comes a level image chosen from the current Virtus, then the
    ''' regime's rows of type 5 from the regime-data table, summed and split into increase and
    ''' decrease columns. From round 11 it adds three momentum panels that read stored fields rather
    ''' than recomputing them.
    ''' </summary>
    Sub ExecHardcodedStory_VirtusReport(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim [lib] As String = "SE_Data"
        Dim libEv As String = "SE_Politics"

        'new style story event
        Dim loopB As Integer
        Dim loopC As Integer
        Dim loopD As Integer

        Dim foundA As Boolean
        Dim txt As String
        Dim txt2 As String
        Dim str1 As String
        Dim picSheetName As String

        ' The regime that owns the current turn; every table lookup below is filtered by this id.
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim evId As Integer
        Dim charId As Integer

        Dim foundB As Integer
        Dim foundC As Integer
        Dim foundD As Integer

        Dim struct1Id As Integer
        Dim struct1Qty As Integer
        Dim struct2Id As Integer
        Dim struct3Id As Integer

        Dim elem As SimpleList

        Dim i As Integer
        Dim loopE As Integer
        Dim half As Integer

        Dim CheckArrayID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        ' The picture table is resolved through DrawMod.TGame rather than game; it is read later
        ' with the keys "mind", "heart" and "fist" to find the profile icons.
        Dim listPic As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID([lib], 258, 0, 0))

        Dim listRegimeData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 372, 0, 0))

        Dim listDecay As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 191, 0, 0))
        Dim listImpact As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 196, 0, 0))
        Dim listMod As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 204, 0, 0))
        listDecay = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 191, 0, 0))

        Dim listMood As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 123, 0, 0))
        Dim listRelation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 148, 0, 0))
        Dim listTable1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 144, 0, 0))
        Dim listTable2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 184, 0, 0))
        Dim listGeneral As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 185, 0, 0))
        Dim listGenerals As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 189, 0, 0))
        Dim listImportance As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 188, 0, 0))
        Dim listJunction As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 186, 0, 0))
        Dim listNode As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 190, 0, 0))
        Dim listState As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 187, 0, 0))
        Dim listTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 200, 0, 0))
        Dim listVirtusLevel As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID([lib], 143, 0, 0))
        Dim listVirtus As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID([lib], 210, 0, 0))
        Dim listCharacters As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID([lib], 306, 0, 0))

        Dim listRuler As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(libEv, 572, 0, 0))
        Dim listHERCharacters As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(libEv, 573, 0, 0))

        Dim listEventData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 255, 0, 0))

        ' Reads the row whose column 0 is regimeId and column 1 is "virtus", returning column 2;
        ' Val turns a missing or blank value into 0. Values are kept in tenths and shown divided
        ' by 10 and rounded to one decimal, so 437 displays as 43.7.
        Dim virtus2 As Integer = Val(game.Data.StringListObj(listVirtus).GetData2(0, regimeId, 1, "virtus", 2))

        elem = New SimpleList()

        charId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)

        foundA = False

        Dim listSenate As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID([lib], 388, 0, 0))
        ' FindRow2 matches column 1 against a council code and column 0 against regimeId; a result
        ' above -1 counts as found. Each of the three codes is checked on its own, so more than
        ' one flag can be set.
        foundB = Val(game.Data.StringListObj(listSenate).FindRow2(1, 11, 0, regimeId))
        foundC = Val(game.Data.StringListObj(listSenate).FindRow2(1, 28, 0, regimeId))
        foundD = Val(game.Data.StringListObj(listSenate).FindRow2(1, 29, 0, regimeId))

        Dim foundParliament As Boolean
        Dim foundSenate As Boolean
        Dim foundPolitburo As Boolean
        If foundB > -1 Then foundParliament = True
        If foundC > -1 Then foundSenate = True
        If foundD > -1 Then foundPolitburo = True

        txt = ""
        txt2 = ""
        ' The assignments run in order, so a later match overwrites an earlier one: Politburo wins
        ' over Senate, and Senate wins over Parliament.
        If foundParliament = True Then txt2 = "Parliament"
        If foundSenate = True Then txt2 = "Senate"
        If foundPolitburo = True Then txt2 = "Politburo"


        ' Stores storyId on the screen as the hidden value STORYID.
        Call IO_AddHidden("STORYID", storyId)

        evId = CheckGetEventByLib("SE_Present", 517, 0, 0)
        'part 1: product
        txt = "Virtus Report"

        ' loopB starts at 0 and grows by the height that each text helper returns, so every
        ' following element stacks under the previous one.
        loopB += Helper_TextIntro(txt, 1, 0, 1)

        txt = "This Report shows all the structural forces on your Virtus. Not the incidental ones. Current Virtus is " & Math.Round(virtus2 / 10, 1).ToString & ". Mouse over for more info."
        loopB += IO_AddTextAndReturnHeight(txt, 0, loopB, 560, IO_ColNr.Black, IO_FontNr.Regular)
        loopB -= 10
        ' Maps Virtus to image 1 to 5, where higher Virtus gives a lower number. For 437: 1001 -
        ' 437 = 564, 564 / 200 = 2.82, ceiling 3. Anything at or above 1000 is capped at 1000,
        ' giving ceiling(1 / 200) = 1. A value of 0 gives ceiling(5.005) = 6, and negatives go
        ' higher still; the clamps below pull these back into 1 to 5.
        Dim vir_level As Integer = Math.Ceiling((1001 - Math.Min(1000, virtus2)) / 200)
        If vir_level < 1 Then vir_level = 1
        If vir_level > 5 Then vir_level = 5

        ' Remembers the top-left corner of the table image, because the momentum section is
        ' positioned relative to it after loopB and loopC have been reused for the columns.
        Dim lx As Integer = loopC
        Dim ly As Integer = loopB
        Call IO_AddTemporaryPic(loopC, loopB, 833, 420, "shadow/politics/virtustable" & vir_level.ToString & ".png", Color.FromArgb(255, 255, 255, 255), 0)
        loopD = loopB + 420 + 30 'This sets the minimum Y point of Effects Table.

        'Structure Forces
        If game.Data.StringListObj(listRegimeData).Width < 5 Then
            'make sure it has 5 columns
            Call game.Data.StringListObj(listRegimeData).AddCol(4, "qty")
        End If
        ' Each matching row becomes one entry: Id is the force id from column 4, Weight is the
        ' signed quantity from column 5, and Data1 is the row index, so the tooltip text in column
        ' 2 can be read back after sorting.
        elem = New SimpleList
        Dim sumPositive As Integer = 0
        Dim sumNegative As Integer = 0
        ' Scans rows 0 through Length and keeps only rows whose column 0 is this regime and whose
        ' column 1 is 5.
        For i = 0 To game.Data.StringListObj(listRegimeData).Length Step 1
            If CInt(Val(game.Data.StringListObj(listRegimeData).Data(i, 0))) = regimeId Then
                If CInt(Val(game.Data.StringListObj(listRegimeData).Data(i, 1))) = 5 Then
                    struct1Id = Val(game.Data.StringListObj(listRegimeData).Data(i, 4))
                    struct1Qty = Val(game.Data.StringListObj(listRegimeData).Data(i, 5))
                    elem.Add(struct1Id, struct1Qty, i, 0, 0, 0, 0, True, False)
                    ' Positive and negative quantities are summed separately, with sumNegative
                    ' holding the magnitude; a zero quantity adds to neither. Rows of +30, -12 and
                    ' -8 give sumPositive 30 and sumNegative 20.
                    If struct1Qty > 0 Then
                        sumPositive += struct1Qty
                    End If
                    If struct1Qty < 0 Then
                        sumNegative += Math.Abs(struct1Qty)
                    End If
                End If
            End If
        Next i
        ' struct1Id is reused here as a scratch value for the net difference. With 30 against 20
        ' the net is 10, shown as "+1".
        If sumPositive > sumNegative Then
            struct1Id = sumPositive - sumNegative
            txt = "total structural increase with +" & Math.Round(struct1Id / 10, 1).ToString
            str1 = "The structural forces on your Regime's Virtus are good and it is should increase every round."
        End If
        If sumNegative > sumPositive Then
            struct1Id = sumNegative - sumPositive
            txt = "total structural decline with -" & Math.Round(struct1Id / 10, 1).ToString
            str1 = "The structural forces on your Regime's Virtus are negative and your Virtus will decline every round."
        End If
        ' Exactly one of the three branches applies. Equal sums, including the case where no rows
        ' matched and both are 0, report balance.
        If sumNegative = sumPositive Then
            txt = "structural forces in balance"
            str1 = "The strucal forces that increase and decrease your Virtus are in balance. Your Virtus seems stable where it is right now."
        End If
        ' The banner image carries str1 as its mouse-over text. The header is drawn twice, one
        ' pixel apart horizontally, which thickens the white text.
        Call IO_AddTemporaryPic(168, 100, 500, 30, "shadow/random/whiteblock3.png", Color.FromArgb(255, 0, 0, 0), 0, str1, -1, "", 0)
        Call IO_AddTextCenter(txt, 5, 93, 830, IO_ColNr.White, IO_FontNr.SmallerHeader)
        Call IO_AddTextCenter(txt, 6, 93, 830, IO_ColNr.White, IO_FontNr.SmallerHeader)

        ' The totals are shown in tenths. The decrease figure gets an explicit "-" because
        ' sumNegative is stored as a magnitude.
        txt = "+" & Math.Round(sumPositive / 10, 1).ToString & " Increase"
        str1 = "The total of the different increases that were applied to your Virtus Score."

        Call IO_AddTextCenter(txt, 155, 130, 235, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        ' Places a pic element with no picture over the figure, carrying str1 as its mouse-over
        ' text; the same pattern gives tooltips to every value on this screen.
        Call IO_AddEventPic(142, 133, 257, 38, -1, str1, -1)


        txt = "-" & Math.Round(sumNegative / 10, 1).ToString & " Decrease"
        str1 = "The total of the different decreases that were applied to your Virtus Score."

        Call IO_AddTextCenter(txt, 438, 130, 235, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        Call IO_AddEventPic(425, 133, 257, 38, -1, str1, -1)

        ' The ordering set here decides which positive entries fill the seven slots of the
        ' increase column below.
        elem.ReverseSortHighSpeed(False)


        ' The increase column starts at x 150 and y 190, and each row takes 30 px; the decrease
        ' column later reuses y 190 at x 433.
        loopB = 190
        loopC = 150
        loopE = 0
        ' Only entries with positive weight are listed, and the loop stops after seven have been
        ' shown. Ids 1 to 17 have names; any other id keeps the default text.
        For i = 0 To elem.Counter Step 1
            If elem.Weight(i) > 0 Then
                txt = "Uknown"
                struct1Id = elem.Id(i)
                If struct1Id = 1 Then txt = "Entropy"
                If struct1Id = 2 Then txt = "Growing Hard"
                If struct1Id = 3 Then txt = "Dullness"
                If struct1Id = 4 Then txt = "Complacency"
                If struct1Id = 5 Then txt = "Luxury Decadence"
                If struct1Id = 6 Then txt = "Wellbeing Feat"
                If struct1Id = 7 Then txt = "Omnes Pro Ordo Feat"
                If struct1Id = 8 Then txt = "Civilization Penalty"
                If struct1Id = 9 Then txt = "High Militancy"
                If struct1Id = 10 Then txt = "Word Score"
                If struct1Id = 11 Then txt = "Heart Profile"
                If struct1Id = 12 Then txt = "Morality Momentum"
                If struct1Id = 13 Then txt = "Wellbeing Momentum"
                If struct1Id = 14 Then txt = "Ascendency Momentum"
                If struct1Id = 15 Then txt = "Minimum Heart Cap"
                If struct1Id = 16 Then txt = "Depressing Loss:Kill"
                If struct1Id = 17 Then txt = "Civic Resilience"

                Call IO_AddText(txt, loopC, loopB, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                txt2 = "+" & Math.Round(elem.Weight(i) / 10, 1).ToString
                Call IO_AddTextCenter(txt2, loopC + 164, loopB, 75, IO_ColNr.Black, IO_FontNr.Regular)
                ' Data1 holds the source row index, so the tooltip comes from column 2 of the same
                ' regime-data row even after sorting.
                str1 = game.Data.StringListObj(listRegimeData).Data(elem.Data1(i), 2)
                Call IO_AddEventPic(loopC - 10, loopB - 4, 265, 26, -1, str1, -1)
                loopB += 30
                loopE += 1
                If loopE >= 7 Then Exit For
            End If
        Next i
        loopB = 190
        loopC += 283

        ' The entries are re-sorted before the decrease column, and only negative weights are
        ' listed below, again capped at seven. Zero-weight entries never appear in either column.
        elem.SortHighSpeed()

        loopE = 0
        For i = 0 To elem.Counter Step 1
            If elem.Weight(i) < 0 Then
                txt = "Uknown"
                struct1Id = elem.Id(i)
                If struct1Id = 1 Then txt = "Entropy"
                If struct1Id = 2 Then txt = "Growing Soft"
                If struct1Id = 3 Then txt = "Dullness"
                If struct1Id = 4 Then txt = "Complacency"
                If struct1Id = 5 Then txt = "Luxury Decadence"
                If struct1Id = 6 Then txt = "Wellbeing Feat"
                If struct1Id = 7 Then txt = "Omnes Pro Ordo Feat"
                If struct1Id = 8 Then txt = "Civilization Penalty"
                If struct1Id = 9 Then txt = "High Militancy"
                If struct1Id = 10 Then txt = "Word Score"
                If struct1Id = 11 Then txt = "Heart Profile"
                If struct1Id = 12 Then txt = "Morality Momentum"
                If struct1Id = 13 Then txt = "Wellbeing Momentum"
                If struct1Id = 14 Then txt = "Ascendency Momentum"
                If struct1Id = 15 Then txt = "Minimum Heart Cap"
                If struct1Id = 16 Then txt = "Depressing Loss:Kill"
                If struct1Id = 17 Then txt = "Civic Resilience"

                Call IO_AddText(txt, loopC, loopB, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                ' No sign prefix is added, because the rounded negative value already prints its
                ' minus: -12 shows as "-1.2".
                txt2 = Math.Round(elem.Weight(i) / 10, 1).ToString
                Call IO_AddTextCenter(txt2, loopC + 164, loopB, 75, IO_ColNr.Black, IO_FontNr.Regular)
                str1 = game.Data.StringListObj(listRegimeData).Data(elem.Data1(i), 2)
                Call IO_AddEventPic(loopC - 10, loopB - 4, 265, 26, -1, str1, -1)
                loopB += 30
                loopE += 1
                If loopE >= 7 Then Exit For
            End If
        Next i

        ' The momentum section is anchored to the saved table corner, at x lx + 140 and y ly + 340
        ' after the 10 px pull-up below.
        loopC = lx + 140
        loopB = ly + 350

        loopB -= 10

        ' In rounds 1 to 10 only this notice is drawn, and the method returns before the three
        ' panels.
        If game.Data.Round <= 10 Then
            txt = "Momentum Calculations will show up from Round 11 onwards."
            Call IO_AddText(txt, loopC, loopB, 620, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            loopB += 22
            Exit Sub
        End If


        ' Pass 1 is Morality, pass 2 Wellbeing and pass 3 Ascendency. Each pass reads regime-data
        ' rows whose column 1 is 10 + half (11, 12, 13) and picks the field by its code in column
        ' 4.
        For half = 1 To 3 Step 1
            If half = 1 Then txt = "Morality Momentum Calculations"
            If half = 2 Then txt = "Wellbeing Momentum Calculations"
            If half = 3 Then txt = "Ascendency Momentum Calculations"
            Call IO_AddText(txt, loopC, loopB, 620, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            loopB += 22

            Call IO_AddTemporaryPic(loopC, loopB, 560, 80, "shadow/politics/momentum.png", Color.FromArgb(255, 255, 255, 255), 0)

            ' GetData3 matches column 0 to regimeId, column 1 to 10 + half and column 4 to 21,
            ' then returns column 5. Code 21 is the recent average; the later reads use 22 for the
            ' previous average, 24 for potential, 25 for the profile value and 26 for the Virtus
            ' effect.
            struct1Id = Val(game.Data.StringListObj(listRegimeData).GetData3(0, regimeId, 1, 10 + half, 4, 21, 5))
            txt = Math.Round(struct1Id / 10, 1).ToString
            Call IO_AddTextCenter(txt, loopC + 100, loopB + 9, 60, IO_ColNr.Black, IO_FontNr.Regular)
            Call IO_AddText(" RECENT AVG", loopC + 5, loopB + 8, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            If half = 1 Then
                Call IO_AddText("   MORALITY", loopC + 5, loopB + 20, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                str1 = "The most RECENT 10 rounds average Morality Score. Morality Score is based on average Relations with other Regime and your Morality decisions."
            End If
            If half = 2 Then
                Call IO_AddText("  WELLBEING", loopC + 5, loopB + 20, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                str1 = "The most RECENT 10 rounds average Wellbeing Score. Wellbeing Score is based on uncapped QOL and Populace Happiness."
            End If
            If half = 3 Then
                Call IO_AddText(" ASCENDENCY", loopC + 5, loopB + 20, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                str1 = "The most RECENT 10 rounds average Ascendency Score. Ascendency Score is based on the Size of your territory as well as kill count (=enemy troops destroyed)."
            End If
            Call IO_AddEventPic(loopC + 3, loopB + 4, 161, 34, -1, str1, -1)

            struct2Id = Val(game.Data.StringListObj(listRegimeData).GetData3(0, regimeId, 1, 10 + half, 4, 22, 5))
            txt = Math.Round(struct2Id / 10, 1).ToString
            Call IO_AddTextCenter(txt, loopC + 100, loopB + 9 + 38, 60, IO_ColNr.Black, IO_FontNr.Regular)
            Call IO_AddText("PREVIOUS AVG", loopC + 5, loopB + 8 + 38, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            If half = 1 Then
                Call IO_AddText("   MORALITY", loopC + 5, loopB + 20 + 38, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                str1 = "The average PREVIOUS Morality Score before the last 10 rounds. Morality Score is based on average Relations with other Regime and your Morality decisions."
            End If
            If half = 2 Then
                Call IO_AddText("  WELLBEING", loopC + 5, loopB + 20 + 38, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                str1 = "The average PREVIOUS Wellbeing Score before the last 10 rounds. Wellbeing Score is based on uncapped QOL and Populace Happiness."
            End If
            If half = 3 Then
                Call IO_AddText(" ASCENDENCY", loopC + 5, loopB + 20 + 38, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                str1 = "The average PREVIOUS Ascendency Score before the last 10 rounds. Ascendency Score is based on the Size of your territory as well as kill count (=enemy troops destroyed)."
            End If
            Call IO_AddEventPic(loopC + 3, loopB + 41, 161, 34, -1, str1, -1)

            ' The delta is computed here and not read from the table. For 520 against 480 it is
            ' 40, shown as "+4". Only positive results get a "+"; zero prints as "0".
            struct3Id = struct1Id - struct2Id
            txt = Math.Round(struct3Id / 10, 1).ToString
            If struct3Id > 0 Then
                txt = "+" & txt
            End If
            Call IO_AddTextCenter(txt, loopC + 228, loopB + 28, 60, IO_ColNr.Black, IO_FontNr.Regular)
            Call IO_AddTextCenter("DELTA", loopC + 228, loopB + 8, 60, IO_ColNr.Black, IO_FontNr.Small)
            str1 = "The DELTA is the difference between RECENT AVG and PREVIOUS AVG. If it is positive your have Momentum."
            Call IO_AddEventPic(loopC + 222, loopB + 0, 72, 58, -1, str1, -1)

            ' The potential is taken as stored in field 24, not derived from the delta computed
            ' above.
            struct1Id = Val(game.Data.StringListObj(listRegimeData).GetData3(0, regimeId, 1, 10 + half, 4, 24, 5))
            txt = Math.Round(struct1Id / 10, 1).ToString
            If struct1Id > 0 Then
                txt = "+" & txt
            End If
            Call IO_AddTextCenter(txt, loopC + 228 + 118, loopB + 28, 60, IO_ColNr.Black, IO_FontNr.Regular)
            Call IO_AddTextCenter("POTENTIAL", loopC + 228 + 118 - 10, loopB + 8, 80, IO_ColNr.Black, IO_FontNr.Small)
            str1 = "The POTENTIAL for Virtus increase only exists if there is a positive Delta. The POTENTIAL is Delta / 30."
            Call IO_AddEventPic(loopC + 339, loopB - 00, 57, 58, -1, str1, -1)

            struct1Id = Val(game.Data.StringListObj(listRegimeData).GetData3(0, regimeId, 1, 10 + half, 4, 26, 5))
            txt = Math.Round(struct1Id / 10, 1).ToString
            If struct1Id > 0 Then
                txt = "+" & txt
            End If
            Call IO_AddTextCenter(txt, loopC + 228 + 118 + 121, loopB + 28, 60, IO_ColNr.Black, IO_FontNr.Regular)
            Call IO_AddTextCenter("VIRTUS FX", loopC + 228 + 118 + 121 - 10, loopB + 8, 80, IO_ColNr.Black, IO_FontNr.Small)
            str1 = "The final VIRTUS FX on your Virtus at start of this turn."
            Call IO_AddEventPic(loopC + 461, loopB + 24, 69, 34, -1, str1, -1)


            ' The profile value from field 25 is shown raw, not divided by 10, unlike the other
            ' figures.
            struct2Id = Val(game.Data.StringListObj(listRegimeData).GetData3(0, regimeId, 1, 10 + half, 4, 25, 5))
            If half = 1 Then str1 = "mind"
            If half = 2 Then str1 = "heart"
            If half = 3 Then str1 = "fist"
            ' str1 holds the profile key at this point. The picture row for that key gives the
            ' sheet name in column 4, the sheet id in column 5 and the icon index in column 6. The
            ' icon is cut from x = index * 32 in 32 px cells and drawn only when the name is
            ' longer than one character and the id is positive.
            picSheetName = game.Data.StringListObj(listPic).GetData(0, str1, 4)
            foundB = Val(game.Data.StringListObj(listPic).GetData(0, str1, 5))
            struct3Id = Val(game.Data.StringListObj(listPic).GetData(0, str1, 6)) 'pic nr
            If picSheetName.Length > 1 And foundB > 0 Then
                struct1Id = game.Data.FindEventPic(foundB, picSheetName)
                Call IO_AddEventPicFromSheet(struct3Id * 32, 0, 32, 32, loopC + 228 + 100 + 68, loopB + 28, 28, 28, struct1Id)
                Call IO_AddText(struct2Id.ToString, loopC + 228 + 100 + 68 + 25, loopB + 28 + 9, 60, IO_ColNr.BlueDark, IO_FontNr.RegularBold, False, False, False, False)
            End If
            ' The key held in str1 is upper-cased into this tooltip before str1 is overwritten, so
            ' the key has to be assigned before this line and not changed in between.
            str1 = "The PROFILE crucial for this is " & str1.ToUpper & ". It was at " & struct2Id.ToString & " at time of calculations. If lower than 40 no Virtus Effect. If at 70 the full potential. If above >70 above potential Virtus Effect."
            Call IO_AddEventPic(loopC + 395, loopB + 19, 63, 44, -1, str1, -1)

            ' Each panel takes 87 px: 22 for its title, and the rest for the 80 px momentum image
            ' plus a small gap.
            loopB += 87

        Next half

    End Sub

    ''' <summary>
    ''' Draws the Political Stratagems report for the current regime. It resolves the same tables
    ''' and works out the council name, records STORYID, and then draws only the title and one intro
    ''' paragraph.
    ''' </summary>
    Sub ExecHardcodedStory_PoliticalStratagemsReport(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim [lib] As String = "SE_Data"
        Dim libEv As String = "SE_Politics"

        'new style story event
        Dim foundA As Boolean
        Dim txt As String
        Dim councilName As String

        ' The regime that owns the current turn, used for the Virtus lookup and the council search
        ' below.
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim evId As Integer
        Dim charId As Integer

        Dim foundB As Integer
        Dim foundC As Integer
        Dim foundD As Integer

        Dim elem As SimpleList
        Dim loopB As Integer

        Dim CheckArrayID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim listRegimeData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 372, 0, 0))
        Dim listDecay As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 191, 0, 0))
        Dim listImpact As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 196, 0, 0))
        Dim listMod As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 204, 0, 0))
        listDecay = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 191, 0, 0))

        Dim listMood As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 123, 0, 0))
        Dim listRelation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 148, 0, 0))
        Dim listTable1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 144, 0, 0))
        Dim listTable2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 184, 0, 0))
        Dim listGeneral As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 185, 0, 0))
        Dim listGenerals As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 189, 0, 0))
        Dim listImportance As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 188, 0, 0))
        Dim listJunction As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 186, 0, 0))
        Dim listNode As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 190, 0, 0))
        Dim listState As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 187, 0, 0))
        Dim listTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 200, 0, 0))
        Dim listCharacter As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID([lib], 143, 0, 0))
        Dim listVirtus As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID([lib], 210, 0, 0))
        Dim listCharacters As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID([lib], 306, 0, 0))

        Dim listRuler As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(libEv, 572, 0, 0))
        Dim listHERCharacters As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(libEv, 573, 0, 0))

        Dim virtus2 As Integer = Val(game.Data.StringListObj(listVirtus).GetData2(0, regimeId, 1, "virtus", 2))

        elem = New SimpleList()


        charId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)

        foundA = False

        Dim listSenate As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID([lib], 388, 0, 0))
        ' Same council search as in the Virtus report: a row index above -1 means the regime has
        ' that kind of council.
        foundB = Val(game.Data.StringListObj(listSenate).FindRow2(1, 11, 0, regimeId))
        foundC = Val(game.Data.StringListObj(listSenate).FindRow2(1, 28, 0, regimeId))
        foundD = Val(game.Data.StringListObj(listSenate).FindRow2(1, 29, 0, regimeId))

        Dim foundParliament As Boolean
        Dim foundSenate As Boolean
        Dim foundPolitburo As Boolean
        If foundB > -1 Then foundParliament = True
        If foundC > -1 Then foundSenate = True
        If foundD > -1 Then foundPolitburo = True

        txt = ""
        councilName = ""
        ' Later matches overwrite earlier ones, so Politburo takes precedence over Senate, and
        ' Senate over Parliament.
        If foundParliament = True Then councilName = "Parliament"
        If foundSenate = True Then councilName = "Senate"
        If foundPolitburo = True Then councilName = "Politburo"


        ' Stores storyId on the screen as the hidden value STORYID, as the Virtus report does.
        Call IO_AddHidden("STORYID", storyId)

        evId = CheckGetEventByLib("SE_Present", 517, 0, 0)
        'part 1: product
        txt = "Political Stratagems Report"

        ' loopB starts at 0, and the intro height plus 10 px give the Y value where further
        ' content would start.
        loopB += Helper_TextIntro(txt, 1, 0, 0)

        txt = "This Report will go into detail about what kind Of Political Stratagems you'll reveive and why."
        loopB += IO_AddTextAndReturnHeight(txt, 0, loopB, 560, IO_ColNr.Black, IO_FontNr.Regular)
        loopB += 10


    End Sub


    ''' <summary>
    ''' Applies the player's discovery-focus choice. The choice and the target instance come from
    ''' the UDS keys CHOICE and INSTANCE1ID. A positive choice names a science field, 0 changes
    ''' nothing, and a negative choice is answered as a broad approach. The method then removes the
    ''' pending event row and gives a spoken and vidcom reply from the responding character.
    ''' </summary>
    Sub ExecHardcodedDecision_SetDiscoveryFocus(ByVal storyId As Integer)

        Dim [lib] As String = "SE_Data"

        'new style story event
        Dim foundA As Boolean
        Dim txt As String
        Dim speakerJobTitle As String
        Dim nr As Integer
        Dim replyText As String
        Dim speakerFirstName As String
        Dim speakerLastName As String
        Dim techGroup As String

        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim loopId As Integer
        Dim charId As Integer

        Dim elem As SimpleList

        Dim instance1 As Integer
        Dim qty As Integer



        Dim CheckArrayID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim listDecay As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 191, 0, 0))
        ' This table is read below for the speaker's name columns, keyed by the character id.
        Dim listTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 196, 0, 0))
        Dim listMod As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 204, 0, 0))
        listDecay = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 191, 0, 0))
        listTypes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 196, 0, 0))

        Dim listMood As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 123, 0, 0))
        Dim listRelation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 148, 0, 0))
        Dim listTable1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 144, 0, 0))
        Dim listTable2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 184, 0, 0))
        Dim listImportance As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 188, 0, 0))
        Dim listEvents As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        Dim listGeneral As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 185, 0, 0))
        Dim listGenerals As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 189, 0, 0))
        Dim listJunction As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 186, 0, 0))
        ' The science-field table, keyed by focus id in column 0, with the display name in column
        ' 1.
        Dim listScienceFields As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 190, 0, 0))
        listJunction = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 186, 0, 0))
        Dim listCharacter As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 190, 0, 0))
        Dim listDecisions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 187, 0, 0))


        ' Val turns a missing or blank key into 0, which takes the "no changes" path.
        Dim discoveryFocus As Integer = Val(CheckUDSKey("CHOICE", "", 0, 0))
        Dim instanceId As Integer = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))

        loopId = instanceId

        elem = New SimpleList

        charId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
        ' The speaker is looked up for the instance; if that gives an id below 1, the regime
        ' character found just above is used instead.
        instance1 = Helper_GetCharacterId(regimeId, 5, loopId, 0, -1)

        foundA = False

        ' foundA is set only for a choice of 0, and it blocks the table writes below; negative
        ' choices still write.
        If discoveryFocus = 0 Then

            foundA = True
        End If


        ' Writes the choice into the junction row whose column 0 is the instance id and column 1
        ' is "discoveryFocus", then keeps a third of the stored discovery points. Assigning qty *
        ' 0.33 to an Integer rounds to the nearest whole number, with halves going to the even
        ' neighbour: 100 becomes 33, 5 becomes 2 (from 1.65) and 50 becomes 16 (from 16.5).
        If foundA = False Then
            Call game.Data.StringListObj(listJunction).SetData2(0, loopId, 1, "discoveryFocus", 2, discoveryFocus, True)
            qty = Val(game.Data.StringListObj(listJunction).GetData2(0, loopId, 1, "discoveryPoints", 2))
            qty = qty * 0.33
            Call game.Data.StringListObj(listJunction).SetData2(0, loopId, 1, "discoveryPoints", 2, qty, False) 'this remove most of discovery points 
        End If

        ' The tech-group name is used only in the reply for a positive choice; the fallback text
        ' is set for 0 and negative choices.
        If discoveryFocus > 0 Then
            techGroup = game.Data.StringListObj(listScienceFields).GetData(0, discoveryFocus, 1)
        Else
            techGroup = "nothing. No Discovery Focus has been set."
        End If


        If instance1 < 1 Then instance1 = charId

        ' The first and last name come from columns 3 and 4 of the speaker's row, and are joined
        ' into txt below.
        txt = game.Data.StringListObj(listTypes).GetData(0, instance1, 2)
        speakerFirstName = game.Data.StringListObj(listTypes).GetData(0, instance1, 3)
        speakerLastName = game.Data.StringListObj(listTypes).GetData(0, instance1, 4)

        ' The job title depends on the final instance1, so the fallback on the line above must run
        ' before this lookup.
        speakerJobTitle = Helper_GetCharacterJobTitle(instance1, False, False)

        txt = speakerFirstName & " " & speakerLastName

        ' Finds the pending event row whose column 11 is this story and column 12 is this
        ' instance, and removes it from the event table.
        nr = game.Data.StringListObj(listEvents).FindRow2(11, storyId, 12, instanceId)
        game.Data.StringListObj(listEvents).RemoveRow(nr)


        ' The reply follows the sign of the choice: positive names the group and warns that it
        ' runs at one third efficiency, 0 confirms no change, and negative confirms the broad
        ' approach.
        If discoveryFocus > 0 Then
            replyText = "Acknowledged sir.  We are putting Discovery Focus on Tech Group '" & techGroup & "'. This is only one third as efficient though."


        ElseIf discoveryFocus = 0 Then
            replyText = "Acknowledged sir.  No changes made."
        Else
            replyText = "Acknowledged sir.  We'll do a broad Discovery approach. This will be most efficient."
        End If


        ' The acknowledgement sound plays first. The vidcom is then set up for the same speaker
        ' before the reply text and the buttons are added to it.
        Call Helper_PlayWav_Acknowledged(instance1, False)

        Call Helper_Vidcom_Setup(instance1, False)
        Call Helper_Vidcom_Text(replyText, False)
        Call helper_vidcom_buttons(Nothing, False)


    End Sub


End Class
