' Builds two text reports spoken by the current regime's Secretary character, drawing each block
' of text onto the report page at a running vertical offset x that grows by the height each drawn
' block returns. The Victory Overview first writes a won or lost notice or the score threshold. It
' then reads each regime's victory score, populace and planet shares from a string list and
' reorders them. Pact partners' values are added in, and the result is drawn as four side-by-side
' columns. The Stratagem report walks the current regime's stratagem rows and joins consecutive
' rows of the same category into one block. Each block is drawn when the category changes and once
' more after the loop.
Partial Public Class EventRelatedClass
        ''' <summary>
        ''' Renders the Victory Overview for the regime whose turn it is, using game.Data.Turn both
        ''' as the regime index and for the comparison with game.Data.Winner.
        ''' </summary>
        Public Sub ExecHardcodedStory_Secretary_VictoryOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
            Dim stringListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

            Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id

            Dim stringlistId1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
            Dim stringlistId2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 191, 0, 0))
            Dim stringlistId3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            Dim stringlistId4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 204, 0, 0))
            Dim stringlistId5 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))
            Dim stringlistId6 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 255, 0, 0))
            Dim stringlistId7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 184, 0, 0))
            Dim stringlistId8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 185, 0, 0))
            Dim stringlistId9 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 189, 0, 0))
            Dim stringlistId10 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 188, 0, 0))
            Dim stringlistId11 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 257, 0, 0))
            Dim stringlistId12 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 291, 0, 0))
            Dim stringlistId13 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 297, 0, 0))
            Dim stringlistId14 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 298, 0, 0))
            Dim stringlistId15 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
            Dim stringlistId16 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
            Dim stringlistId17 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 149, 0, 0))
            Dim stringlistId18 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 275, 0, 0))

            Dim charId As Integer = Helper_GetCharacterId(regimeId, J_SPECIAL_CHARACTER.TheSecretary, 0, 0, -1)

            Dim lst As New SimpleList
            Dim lst2 As New SimpleList
            Dim lst3 As New SimpleList
            Dim reportName As String
            Dim reportText As String
            Dim wName As String
            Dim wFirstname As String
            Dim wNamePlaceholder As String
            Dim wJobTitle As String

            ' Columns 2, 3 and 4 of the Secretary's row (charId) in stringlistId3 supply the
            ' character's name parts.
            wName = game.Data.StringListObj(stringlistId3).GetData(0, charId, 2) '1-2-2
            wFirstname = game.Data.StringListObj(stringlistId3).GetData(0, charId, 3)
            wNamePlaceholder = game.Data.StringListObj(stringlistId3).GetData(0, charId, 4)
            wJobTitle = Helper_GetCharacterJobTitle(charId, False, False)

            reportName = "Victory Overview"
            Helper_TextIntro(reportName, 0, -1, 0)

            Dim wPersonName As String
            wPersonName = wFirstname & " " & wNamePlaceholder

            Dim x As Integer = 60
            Dim reportExplainButton As Boolean
            reportText = "Sir," & vbCrLf & vbCrLf

            ' The threshold explanation is shown only while the regime is awake and is not the
            ' winner; a sleeping regime or the winner gets the end-of-game notice instead.
            reportExplainButton = True
            If game.Data.RegimeObj(game.Data.Turn).Sleep = True Then reportExplainButton = False
            If game.Data.Winner = game.Data.Turn Then reportExplainButton = False
            If reportExplainButton = False Then
                ' A sleeping regime that is not the winner falls into the loss text here, even
                ' when Winner is still -1.
                If game.Data.Winner = game.Data.Turn Then
                    reportText = reportText & "YOU HAVE WON THE GAME. This is your last turn you will play."
                Else
                    reportText = reportText & "YOU HAVE LOST THE GAME. This is your last turn you will play."
                End If
                ' With passwords on, the game is treated as PBEM or hotseat, so the player is
                ' reminded to pass the turn on.
                If game.Data.PasswordsOn = True Then
                    reportText = reportText & vbCrLf & "If there are still players left in your PBEM/Hotseat game do not forget to send on your turn."
                End If
            Else
                ' In this branch the current regime is never the winner, so any Winner above -1
                ' produces the loss text.
                If game.Data.Winner > -1 Then
                    If game.Data.Winner = game.Data.Turn Then
                        reportText = reportText & "YOU HAVE WON THE GAME. This is your last turn you will play."
                    Else
                        reportText = reportText & "YOU HAVE LOST THE GAME. This is your last turn you will play."
                    End If
                End If
            End If


            If reportExplainButton = True Then
                ' The threshold defaults to 50. Row 79, column 2 of stringlistId1 gives the column
                ' to read in row 123, and only a positive value there replaces the default. A
                ' blank or zero cell keeps 50, since Val returns 0.
                Dim currentVictoryScoreMustHaveWeight As Integer = 50
                Dim currentVictoryScoreMustHaveIdVar As Integer = Val(game.Data.StringListObj(stringlistId1).GetData(0, 79, 2))
                Dim currentVictoryScoreMustHave As Integer = Val(game.Data.StringListObj(stringlistId1).GetData(0, 123, currentVictoryScoreMustHaveIdVar))
                If currentVictoryScoreMustHave > 0 Then currentVictoryScoreMustHaveWeight = currentVictoryScoreMustHave

                reportText = reportText & "Here is an overview of all the victory axis and your Victory Score. You need to have a Victory Score higher than " & currentVictoryScoreMustHaveWeight.ToString & " while your closest competitor has 25 Victory Score less than you."

            End If

            ' Resets the cursor from 60 to 50 before drawing the intro text, then leaves a
            ' 20-pixel gap below it.
            x = 50
            x = x + IO_AddTextAndReturnHeight(reportText, 0, x, 550, IO_ColNr.Black, IO_FontNr.Regular)
            x = x + 20

            Dim txt1 As String = ""
            Dim txt2 As String = ""
            Dim txt3 As String = ""
            Dim txt4 As String
            Dim itemWeight As Integer = 0
            Dim rep1 As Integer
            Dim rep2 As Integer
            Dim rep3 As Integer
            Dim rep4 As Integer
            Dim duplicateWeight2 As Integer
            Dim tmpAxisScore As Integer

            lst3 = New SimpleList()
            ' Each row of stringlistId16 holds a regime id in column 0 and a flag in column 1, and
            ' only rows flagged 1 are listed. The bound is Length inclusive, so the loop also
            ' visits index Length.
            For i = 0 To game.Data.StringListObj(stringlistId16).Length
                rep1 = Val(game.Data.StringListObj(stringlistId16).Data(i, 0))
                rep2 = Val(game.Data.StringListObj(stringlistId16).Data(i, 1))

                If rep2 = 1 Then
                    ' Converts the regime id into the index that game.Data.RegimeObj expects,
                    ' which is the form lst3 stores.
                    rep4 = game.HandyFunctionsObj.GetRegimeByID(rep1)
                    ' GetData2 finds the stringlistId5 row whose column 0 is the regime id and
                    ' whose column 1 is the key name, and returns column 2. The victory score
                    ' becomes the list weight, populace the Data1 and planet the Data2.
                    rep3 = Val(game.Data.StringListObj(stringlistId5).GetData2(0, rep1, 1, "populationPercentage", 2))
                    itemWeight = Val(game.Data.StringListObj(stringlistId5).GetData2(0, rep1, 1, "zonePercentage", 2))
                    duplicateWeight2 = Val(game.Data.StringListObj(stringlistId5).GetData2(0, rep1, 1, "victoryScore", 2))
                    lst3.Add(rep4, duplicateWeight2, rep3, itemWeight, 0, 0, 0, True, False)
                End If
            Next
            ' The ranks #1, #2 and so on printed later follow the order ReverseSort leaves here,
            ' because lst and lst2 copy lst3 in this order.
            lst3.ReverseSort()

            ' lst keeps each regime's own values, while lst2 receives the same entry and then has
            ' pact partners' values added. Both lists stay index-aligned with lst3, so position i
            ' means the same regime in all three.
            For i = 0 To lst3.Counter
                rep1 = game.Data.RegimeObj(lst3.Id(i)).id
                ' The new entry sits at Counter, which the pact sums below rely on by writing to
                ' lst2.Counter.
                lst.Add(lst3.Id(i), lst3.Weight(i), lst3.Data1(i), lst3.Data2(i), 0, 0, 0, False, False)
                lst2.Add(lst3.Id(i), lst3.Weight(i), lst3.Data1(i), lst3.Data2(i), 0, 0, 0, False, False)
                For j = 0 To lst3.Counter
                    If i <> j Then
                        rep4 = game.Data.RegimeObj(lst3.Id(j)).id
                        ' GetData3 matches regime id, partner id and the "dippact" key in columns
                        ' 0 to 2 and returns column 3. Only the ordered pair (i, j) is read, so
                        ' each direction must be stored for both regimes to be credited.
                        rep2 = Val(game.Data.StringListObj(stringlistId18).GetData3(0, rep1, 1, rep4, 2, "dippact", 3))
                        ' Every partner at Victory_Pact stage or higher adds its own score,
                        ' populace and planet values. For example, if A has 300 and B has 200 in a
                        ' mutual pact, lst2 holds 500 for both while lst keeps 300 and 200.
                        If rep2 >= J_DIPPACT_STAGE.Victory_Pact Then
                            lst2.Weight(lst2.Counter) = lst2.Weight(lst2.Counter) + lst3.Weight(j)
                            lst2.Data1(lst2.Counter) = lst2.Data1(lst2.Counter) + lst3.Data1(j)
                            lst2.Data2(lst2.Counter) = lst2.Data2(lst2.Counter) + lst3.Data2(j)
                        End If
                    End If
                Next
            Next

            '1. First the columns
            'a. Regime
            reportText = "REGIME RANK" & vbCrLf
            txt1 = "VICTORY SCORE" & vbCrLf
            txt2 = "POPULACE %" & vbCrLf
            txt3 = "PLANET %" & vbCrLf
            Dim showPactWarning As Boolean = False
            ' Each of the four columns gets a header line plus one line per regime, so all four
            ' have the same number of lines.
            For i = 0 To lst2.Counter
                rep1 = lst2.Id(i)
                reportText = reportText & "#" & (i + 1).ToString & " " & game.Data.RegimeObj(rep1).Name
                ' An asterisk marks any regime whose pact-combined score exceeds its own score.
                If lst2.Weight(i) > lst.Weight(i) Then
                    reportText = reportText & "*"
                    showPactWarning = True
                End If
                reportText = reportText & vbCrLf

                ' Scores are stored in tenths, so 537 shows as 53.7. When pacts raise the score,
                ' the regime's own score follows in parentheses, e.g. "50 (30)".
                txt1 = txt1 & Math.Round(lst2.Weight(i) / 10, 1).ToString
                If lst2.Weight(i) > lst.Weight(i) Then
                    txt1 = txt1 & " (" & Math.Round(lst.Weight(i) / 10, 1).ToString & ")"
                    showPactWarning = True
                End If
                txt1 = txt1 & vbCrLf

                ' The populace and planet columns show the regime's own shares from lst, not the
                ' pact-combined sums from lst2.
                txt2 = txt2 & Math.Round(lst.Data1(i) / 10, 1).ToString & vbCrLf
                txt3 = txt3 & Math.Round(lst.Data2(i) / 10, 1).ToString & vbCrLf
            Next

            ' The columns share the same top x at left offsets 0, 400, 550 and 700. Only the last
            ' column's height advances the cursor, which works because every column has the same
            ' line count.
            IO_AddTextAndReturnHeight(reportText, 0, x, 400, IO_ColNr.Black, IO_FontNr.Regular)
            IO_AddTextAndReturnHeight(txt1, 400, x, 200, IO_ColNr.Black, IO_FontNr.Regular)
            IO_AddTextAndReturnHeight(txt2, 550, x, 100, IO_ColNr.Black, IO_FontNr.Regular)
            x = x + IO_AddTextAndReturnHeight(txt3, 700, x, 100, IO_ColNr.Black, IO_FontNr.Regular)

            reportText = ""
            If showPactWarning = True Then
                reportText = reportText & vbCrLf & "An asterix (*) signifies the Regime is in a Victory Pact with another regime." & vbCrLf
            End If

            ' The closing text is appended after the optional pact note and drawn in one call
            ' below the table.
            reportText = reportText & Helper_TextExtro(0, -1)
            IO_AddText(reportText, 0, x, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        End Sub


        ''' <summary>
        ''' Renders the current regime's stratagems for this turn from stringlistId18, grouped into
        ''' category blocks. Category 1 blocks are drawn in the smaller header font.
        ''' </summary>
        Public Sub ExecHardcodedStory_Secretary_StratagemOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
            Dim stringListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

            Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id

            Dim stringlistId2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 191, 0, 0))
            Dim stringlistId3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            Dim stringlistId4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 204, 0, 0))
            Dim stringlistId5 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))
            Dim stringlistId6 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 255, 0, 0))
            Dim stringlistId7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 184, 0, 0))
            Dim stringlistId8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 185, 0, 0))
            Dim stringlistId9 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 189, 0, 0))
            Dim stringlistId10 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 188, 0, 0))
            Dim stringlistId11 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 257, 0, 0))
            Dim stringlistId12 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 291, 0, 0))
            Dim stringlistId13 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 297, 0, 0))
            Dim stringlistId14 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 298, 0, 0))
            Dim stringlistId15 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
            Dim stringlistId16 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
            Dim stringlistId17 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 149, 0, 0))
            Dim stringlistId18 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 372, 0, 0))

            Dim charId As Integer = Helper_GetCharacterId(regimeId, J_SPECIAL_CHARACTER.TheSecretary, 0, 0, -1)

            Dim lst As New SimpleList
            Dim reportName As String
            Dim reportText As String
            Dim wName As String
            Dim wFirstname As String
            Dim wNamePlaceholder As String
            Dim wJobTitle As String

            wName = game.Data.StringListObj(stringlistId3).GetData(0, charId, 2) '1-2-2
            wFirstname = game.Data.StringListObj(stringlistId3).GetData(0, charId, 3)
            wNamePlaceholder = game.Data.StringListObj(stringlistId3).GetData(0, charId, 4)
            wJobTitle = Helper_GetCharacterJobTitle(charId, False, False)

            reportName = "Stratagem Generation"
            Helper_TextIntro(reportName, 0, -1, 0)

            Dim wPersonName As String
            wPersonName = wFirstname & " " & wNamePlaceholder

            ' The intro is drawn with IO_AddText, whose height is not used, so the cursor moves
            ' down a fixed 70 pixels afterwards instead.
            Dim x As Integer = 60
            reportText = "Sir," & vbCrLf & vbCrLf

            reportText = reportText & "Here is an overview of all the Stratagems generated by Organisations this turn."
            IO_AddText(reportText, 0, x, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            x = x + 70

            Dim txt1 As String = ""
            Dim txt2 As String = ""
            Dim txt3 As String = ""
            Dim txt4 As String = ""
            Dim heightAdd As Integer
            Dim rep1 As Integer
            Dim rep2 As Integer
            Dim rep3 As Integer
            Dim rep4 As Integer
            Dim itemWeight As Integer = 0
            Dim regimeid2 As Integer
            Dim duplicateWeight2 As Integer
            Dim tmpAxisScore As Integer

            Dim catid As Integer
            Dim catid_act As Integer = 0
            Dim txt5 As String = ""
            Dim newCategory As Boolean

            ' A row is used only when column 0 equals the current regime id and column 1 is 1.
            ' Column 2 holds the line text and column 3 its category id.
            For i = 0 To game.Data.StringListObj(stringlistId18).Length
                rep1 = Val(game.Data.StringListObj(stringlistId18).Data(i, 0))
                itemWeight = 0
                If rep1 = regimeId Then
                    rep2 = Val(game.Data.StringListObj(stringlistId18).Data(i, 1))
                    If rep2 = 1 Then
                        txt4 = game.Data.StringListObj(stringlistId18).Data(i, 2)
                        catid = Val(game.Data.StringListObj(stringlistId18).Data(i, 3))

                        ' catid_act starts at 0, so leading category-0 rows join the empty block
                        ' without a flush. Only consecutive rows are grouped: categories 1, 2, 2,
                        ' 1 give three blocks, "A", "B and C" and a second category-1 block.
                        If catid_act = catid Then
                            If txt5.Length > 0 Then
                                txt5 = txt5 & vbCrLf
                            End If
                            txt5 = txt5 & txt4
                        Else
                            ' On a category change the finished block is drawn in the previous
                            ' category's style. Category 1 uses SmallerHeader plus 6 extra pixels,
                            ' and every other category uses Regular.
                            If txt5.Length > 0 Then
                                If catid_act = 1 Then
                                    x = x + IO_AddTextAndReturnHeight(txt5, 0, x, 800, IO_ColNr.Black, IO_FontNr.SmallerHeader) + 6
                                Else
                                    x = x + IO_AddTextAndReturnHeight(txt5, 0, x, 800, IO_ColNr.Black, IO_FontNr.Regular)
                                End If
                            End If
                            ' The new category's first line starts the next block, and catid_act
                            ' records it for the following comparisons.
                            txt5 = ""
                            txt5 = txt4
                            catid_act = catid
                        End If

                    End If
                End If
            Next

            ' The last block is never flushed inside the loop. Here category 1 uses SmallerHeader
            ' with 6 extra pixels below, as inside the loop.
            If txt5.Length > 0 Then
                If catid_act = 1 Then
                    x = x + IO_AddTextAndReturnHeight(txt5, 0, x, 800, IO_ColNr.Black, IO_FontNr.SmallerHeader) + 6
                Else
                    x = x + IO_AddTextAndReturnHeight(txt5, 0, x, 800, IO_ColNr.Black, IO_FontNr.Regular)
                End If
            End If


            ' Leaves a 30-pixel gap below the last block before the closing text.
            x = x + 30
            reportText = Helper_TextExtro(0, -1)
            IO_AddText(reportText, 0, x, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


        End Sub



 End Class
