' Builds the secretary's treasury cashflow report for the regime whose turn it is, as positioned
' text blocks written through IO_AddText and IO_AddTextAndReturnHeight. The single method first
' resolves string-list indices, then goes section by section through zones, other regimes,
' characters, units, locations and the shared cashflow list, building each table as parallel
' newline-separated column strings. Those strings must keep the same number of lines, because each
' is drawn as its own block at the same posY and only their line order makes the rows line up. A
' single posY cursor carries the vertical position down the page. totalRevenue and totalExpenses
' accumulate across sections and feed the closing summary, so sections that add to them must run
' before it.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Takes storyId, instance1id and instance2id but reads none of them. The result is built from
    ''' game.Data for the regime at game.Data.Turn. Sections are laid out top to bottom in a fixed
    ''' order, and each one starts from the posY the previous section left behind, so reordering or
    ''' removing a section shifts everything below it.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_TaxOverview(ByVal storyId As Int32, ByVal instance1id As Int32, ByVal instance2id As Int32)

        Dim EventStringlist As String = "SE_Data"
        Dim EventStringlistId As Int32 = CheckStringlistID("SE_IO", 158, 0, 0)

        'OUTPUT VARIABLES'
        Dim regimeId As Int32
        Dim objId As Int32
        Dim corpTax As Int32
        Dim SourceCharacterId As Int32
        Dim Source1pronoun As String
        Dim Source1fullName As String
        Dim Source1fullNameGoverning As String
        Dim Source1JobTitle As String
        Dim characterName As String
        Dim Headline As String

        Dim Text0 As String
        Dim ColSalesTax1 As String
        Dim ColIncomeRevenue As String
        Dim ColIncomeTax1 As String
        Dim ColExpenditures1 As String
        Dim ColExpenditures2 As String
        Dim ColExpenditures As String
        Dim ColTreasuryReport As String
        Dim ColSalesTax2 As String

        Dim targetRegimeId As Int32
        Dim sourceRegimeId As Int32
        Dim sourceEnum As Int32
        Dim targetLocId As Int32
        Dim targetUnitId As Int32
        Dim dividend As Int32
        Dim dividenda As Boolean

        Dim k As Int32
        Dim h As Int32
        Dim n As Int32
        Dim logIndex As Int32
        Dim priceIndex As Int32
        Dim groupType As Int32

        Dim rowCount As Int32
        Dim OccMode As Int32
        Dim taxDebt As Int32
        Dim salary As Int32
        Dim salaryTier As Int32
        Dim groupCount As Int32
        Dim groupRate As Int32
        Dim groupSalaryDue As Int32
        Dim groupSalaryPaid As Int32
        Dim featId As Int32
        Dim price As Int32

        Dim value1 As Int32 = 0
        Dim value2 As Int32
        Dim value3 As Int32
        Dim value4 As Int32
        Dim value5 As Int32
        Dim value6 As Int32
        Dim total1 As Int32
        Dim total2 As Int32
        Dim total3 As Int32
        Dim total4 As Int32
        Dim total5 As Int32
        Dim total6 As Int32
        Dim totalRevenue As Int32 = 0
        Dim totalExpenses As Int32 = 0
        Dim posY As Int32

        Dim cfeats As SimpleList
        Dim sold As SimpleStringList

        'Initial definitions'
        regimeId = game.Data.RegimeObj(game.Data.Turn).id

        ' Each line turns a string-list number from the "SE_Data" library into an index into
        ' game.Data.StringListObj, through CheckStringlistID and then GetStringListByID. Every
        ' later lookup indexes StringListObj with these variables. characterNameListId and
        ' characterListId are resolved from the same number, 196, so they refer to the same list.
        ' Some lines go through DrawMod.TGame instead of the class's own game and helper, but they
        ' use the same call pattern.
        Dim regimeRelationListId As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 275, 0, 0))
        Dim stringList191Id As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 191, 0, 0))
        Dim characterNameListId As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 196, 0, 0))
        Dim stringList204Id As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 204, 0, 0))
        Dim regimeVarListId As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 210, 0, 0))
        Dim stringList255Id As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 255, 0, 0))
        Dim stringList184Id As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 184, 0, 0))
        Dim stringList185Id As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 185, 0, 0))
        Dim stringList189Id As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 189, 0, 0))
        Dim stringList188Id As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 188, 0, 0))
        Dim stringList257Id As Int32 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(EventStringlist, 257, 0, 0))
        Dim stringList291Id As Int32 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(EventStringlist, 291, 0, 0))
        Dim tariffListId As Int32 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(EventStringlist, 297, 0, 0))
        Dim cashflowListId As Int32 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(EventStringlist, 298, 0, 0))
        Dim zoneListId As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 123, 0, 0))
        Dim zoneDataListId As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 289, 0, 0))
        Dim zoneVarListId As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 160, 0, 0))
        Dim stringList143Id As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 143, 0, 0))
        Dim characterListId As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 196, 0, 0))
        Dim characterVarListId As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 340, 0, 0))
        Dim regimeSalaryListId As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 364, 0, 0))
        Dim regimeFeatListId As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 387, 0, 0))
        Dim unitPluralListId As Int32 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(EventStringlist, 149, 0, 0))
        Dim hexPerkTypeListId As Int32 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(EventStringlist, 381, 0, 0))
        Dim lawListId As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringlist, 372, 0, 0))

        ' The character comes from Helper_GetCharacterId for this regime. Its id is then used as
        ' the row key in the character list, and columns 2, 3 and 4 of that row give the pronoun
        ' and the two name parts.
        SourceCharacterId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
        cfeats = New SimpleList

        Source1pronoun = game.Data.StringListObj(characterNameListId).GetData(0, SourceCharacterId, 2)
        Source1fullNameGoverning = game.Data.StringListObj(characterNameListId).GetData(0, SourceCharacterId, 3)
        Source1fullName = game.Data.StringListObj(characterNameListId).GetData(0, SourceCharacterId, 4)
        Source1JobTitle = Helper_GetCharacterJobTitle(SourceCharacterId, False, False)

        'HEADLINE
        Headline = "Treasury cashflow overview"

        'Intro
        Helper_TextIntro(Headline, 0, -1, 0)

        'DESCRIPTION
        characterName = Source1fullNameGoverning & " " & Source1fullName

        'sales & income TAX
        posY = 60

        ' Headline is reused here as the body text of the letter. Later sections reuse it again as
        ' a scratch string. The 80-pixel step after this block leaves room for the greeting and
        ' the one-line sentence below it.
        Headline = "Sir," & vbNewLine & vbNewLine
        Headline = Headline & "Here is an overview of all the revenues and expenses we have."
        IO_AddText(Headline, 0, posY, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        posY = posY + 80

        Text0 = ""
        ColSalesTax1 = ""
        ColIncomeRevenue = ""
        ColIncomeTax1 = ""
        ColExpenditures1 = ""
        ColExpenditures2 = ""
        ColExpenditures = ""
        total1 = 0
        total2 = 0
        total3 = 0
        total4 = 0
        total5 = 0
        total6 = 0
        rowCount = 0

        ' First section: one row per zone whose column 8 equals regimeId. Column 0 gives the zone
        ' id used to key the other lists, and column 7 gives the display name. The same filter is
        ' repeated in the next two sections, so the three zone tables list zones in the same
        ' order.
        For k = 0 To game.Data.StringListObj(zoneListId).Length
            If CInt(Val(game.Data.StringListObj(zoneListId).Data(k, 8))) = regimeId Then
                rowCount = rowCount + 1
                objId = CInt(Val(game.Data.StringListObj(zoneListId).Data(k, 0)))

                ' Math.Max clamps a missing or negative occupationMode to 0. Any positive value
                ' makes both rate columns print "Uninc." instead of a percentage for that zone,
                ' while its cashflow amounts are still shown and totalled.
                OccMode = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(zoneVarListId).GetData2(0, objId, 1, "occupationMode", 2))))
                ColTreasuryReport = game.Data.StringListObj(zoneListId).Data(k, 7)
                ' Long names are cut so the zone column stays inside its block, which is only 150
                ' pixels wide when the public-economy column is shown. For example, a 25-character
                ' name becomes its first 20 characters followed by ".".
                If ColTreasuryReport.Length > 20 Then ColTreasuryReport = VB.Left(ColTreasuryReport, 20) & "."
                Text0 = Text0 & ColTreasuryReport & vbNewLine
                ' The sales tax rate is a regime-wide value read from the regime variable list, so
                ' every zone row shows the same percentage. total1 and total3 add these rates up,
                ' but the totals line leaves both rate columns blank.
                value1 = CInt(Val(game.Data.StringListObj(regimeVarListId).GetData2(0, regimeId, 1, "salesTax", 2)))
                value2 = 0
                value3 = 0
                value4 = 0
                value5 = 0
                value6 = 0
                ' taxDebt is shown only when it is positive, appended to the zone's revenue
                ' figure. It is never added into totalRevenue or totalExpenses.
                taxDebt = CInt(Val(DrawMod.TGame.Data.StringListObj(zoneVarListId).GetData2(0, objId, 1, "taxDebt", 2)))
                ' Scans every cashflow row belonging to this regime whose column 2 is this zone's
                ' id. Type 1 and type 11 amounts from column 4 add up into value2, and type 10
                ' amounts into value6. For example, type 1 rows of 30 and 20 and a type 11 row of
                ' 5 give value2 = 55.
                For h = 0 To game.Data.StringListObj(cashflowListId).Length
                    If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 0))) = regimeId Then
                        If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 1))) = 1 AndAlso CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 2))) = objId Then
                            value2 = value2 + CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 4)))
                        End If
                        If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 1))) = 11 AndAlso CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 2))) = objId Then
                            value2 = value2 + CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 4)))
                        End If
                        If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 1))) = 10 AndAlso CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 2))) = objId Then
                            value6 = value6 + CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 4)))
                        End If
                    End If
                Next
                ' The income tax rate is also regime-wide. The pass below sums type 2 cashflow
                ' rows for the zone into value4, which is printed under the second "REVENUE"
                ' header next to the income tax rate.
                value3 = CInt(Val(game.Data.StringListObj(regimeVarListId).GetData2(0, regimeId, 1, "incomeTax", 2)))
                value4 = 0
                For h = 0 To game.Data.StringListObj(cashflowListId).Length
                    If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 0))) = regimeId Then
                        If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 1))) = 2 AndAlso CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 2))) = objId Then
                            value4 = value4 + CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 4)))
                        End If
                    End If
                Next
                ' A third pass over the cashflow list sums the zone's type 5 rows into value5,
                ' which is printed under the "SERVICE TAX" header. Because each pass reads the
                ' whole list, the cost grows with zones times cashflow rows.
                For h = 0 To game.Data.StringListObj(cashflowListId).Length
                    If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 0))) = regimeId Then
                        If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 1))) = 5 AndAlso CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 2))) = objId Then
                            value5 = value5 + CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 4)))
                        End If
                    End If
                Next
                'Sales income tax
                If OccMode > 0 Then
                    ColSalesTax1 = ColSalesTax1 & "Uninc." & vbNewLine
                Else
                    ColSalesTax1 = ColSalesTax1 & value1.ToString & "%" & vbNewLine
                End If
                ' The revenue cell is built in pieces, so the optional debt note stays on the same
                ' line before the newline is added. A zone with 120 revenue and a debt of 40 shows
                ' "120Cr (debt:40)".
                ColIncomeRevenue = ColIncomeRevenue & value2.ToString & "Cr"
                If taxDebt > 0 Then
                    ColIncomeRevenue = ColIncomeRevenue & " (debt:" & taxDebt.ToString & ")"
                End If
                ColIncomeRevenue = ColIncomeRevenue & vbNewLine
                If OccMode > 0 Then
                    ColIncomeTax1 = ColIncomeTax1 & "Uninc." & vbNewLine
                Else
                    ColIncomeTax1 = ColIncomeTax1 & value3.ToString & "%" & vbNewLine
                End If
                ColExpenditures1 = ColExpenditures1 & value4.ToString & "Cr" & vbNewLine
                ColExpenditures2 = ColExpenditures2 & value5.ToString & "Cr" & vbNewLine
                ColExpenditures = ColExpenditures & value6.ToString & "Cr" & vbNewLine
                ' Every per-zone value is accumulated, but only the credit columns (totals 2, 4, 5
                ' and 6) are printed on the Total line and used in the grand totals.
                total1 = total1 + value1
                total2 = total2 + value2
                total3 = total3 + value3
                total4 = total4 + value4
                total5 = total5 + value5
                total6 = total6 + value6
            End If
        Next

        ' The Total line is appended to every column, including a single space for the rate
        ' columns, so each column keeps the same line count and the totals stay on one row.
        Text0 = Text0 & "Total" & vbNewLine
        ColSalesTax1 = ColSalesTax1 & " " & vbNewLine
        ColIncomeRevenue = ColIncomeRevenue & total2.ToString & "Cr" & vbNewLine
        ColIncomeTax1 = ColIncomeTax1 & " " & vbNewLine
        ColExpenditures1 = ColExpenditures1 & total4.ToString & "Cr" & vbNewLine
        ColExpenditures2 = ColExpenditures2 & total5.ToString & "Cr" & vbNewLine
        ColExpenditures = ColExpenditures & total6.ToString & "Cr" & vbNewLine

        ' Sales revenue, income tax revenue and service tax all count as regime revenue. The
        ' public-economy total (type 10 cashflow) joins them only when game.Data.Designer parses
        ' to 243 or more, the same condition that shows its column.
        totalRevenue = totalRevenue + total2
        totalRevenue = totalRevenue + total4 + total5
        If CInt(Val(game.Data.Designer)) >= 243 Then
            totalRevenue = totalRevenue + total6
        End If

        IO_AddText("Sales and income tax".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        posY += 26

        ' rowCount counts the regime's zones in this section. With none, a single "No zones" line
        ' replaces the table, and posY advances by that text's height.
        If rowCount < 1 Then
            posY += IO_AddTextAndReturnHeight("No zones", 0, posY, 800, IO_ColNr.Black, IO_FontNr.Small)
        Else
            ' Headers are put in front only now, after the loop, so the data lines and the Total
            ' line sit under a header line in every column. The x positions 0, 150, 250, 350, 500,
            ' 600 and 700 place the columns across an 800-pixel width.
            Text0 = "ZONES" & vbNewLine & Text0
            ColSalesTax1 = "SALES TAX" & vbNewLine & ColSalesTax1
            ColIncomeRevenue = "REVENUE" & vbNewLine & ColIncomeRevenue
            ColIncomeTax1 = "INCOME TAX" & vbNewLine & ColIncomeTax1
            ColExpenditures1 = "REVENUE" & vbNewLine & ColExpenditures1
            ColExpenditures2 = "SERVICE TAX" & vbNewLine & ColExpenditures2
            ColExpenditures = "PUB.ECONOMY" & vbNewLine & ColExpenditures
            IO_AddText(Text0, 0, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            If CInt(Val(game.Data.Designer)) >= 243 Then
                IO_AddText(ColExpenditures, 150, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            End If
            IO_AddText(ColSalesTax1, 250, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColIncomeRevenue, 350, posY, 350, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColIncomeTax1, 500, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            ' The height returned for this block is discarded. posY advances once, by the height
            ' of the last column on the next line, which has the same number of lines.
            IO_AddTextAndReturnHeight(ColExpenditures1, 600, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
            posY = posY + IO_AddTextAndReturnHeight(ColExpenditures2, 700, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
        End If

        posY = posY + 15


        'Public budget and emergency food
        Text0 = ""
        ColSalesTax1 = ""
        ColIncomeRevenue = ""
        ColIncomeTax1 = ""
        ColExpenditures1 = ""
        total1 = 0
        total2 = 0
        total3 = 0
        total4 = 0
        rowCount = 0

        For k = 0 To game.Data.StringListObj(zoneListId).Length
            If CInt(Val(game.Data.StringListObj(zoneListId).Data(k, 8))) = regimeId Then
                rowCount = rowCount + 1
                objId = CInt(Val(game.Data.StringListObj(zoneListId).Data(k, 0)))
                ' Unlike the first section, zone names here are not shortened.
                Text0 = Text0 & game.Data.StringListObj(zoneListId).Data(k, 7) & vbNewLine
                ' Four values per zone: publicBudget and publicBudgetGiven from the zone variable
                ' list, column 9 of the zone data list as a flag, and emergencyFoodGiven, which is
                ' a food quantity rather than credits.
                value1 = CInt(Val(game.Data.StringListObj(zoneVarListId).GetData2(0, objId, 1, "publicBudget", 2)))
                value2 = CInt(Val(game.Data.StringListObj(zoneVarListId).GetData2(0, objId, 1, "publicBudgetGiven", 2)))
                value3 = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, objId, 9)))
                value4 = CInt(Val(game.Data.StringListObj(zoneVarListId).GetData2(0, objId, 1, "emergencyFoodGiven", 2)))
                'Public Investment Budget & Emergency Food
                ColSalesTax1 = ColSalesTax1 & value1.ToString & "Cr" & vbNewLine
                ColIncomeRevenue = ColIncomeRevenue & value2.ToString & "Cr" & vbNewLine
                ' Only a flag value of exactly 1 prints "Yes". Zero, any other number, or a
                ' missing entry (which Val reads as 0) prints "No".
                If value3 = 1 Then
                    ColIncomeTax1 = ColIncomeTax1 & "Yes" & vbNewLine
                Else
                    ColIncomeTax1 = ColIncomeTax1 & "No" & vbNewLine
                End If
                ColExpenditures1 = ColExpenditures1 & value4.ToString & " Food" & vbNewLine
                total1 = total1 + value1
                total2 = total2 + value2
                total3 = total3 + value3
                total4 = total4 + value4
            End If
        Next

        Text0 = Text0 & "Total" & vbNewLine
        ColSalesTax1 = ColSalesTax1 & total1.ToString & "Cr" & vbNewLine
        ColIncomeRevenue = ColIncomeRevenue & total2.ToString & "Cr" & vbNewLine
        ColIncomeTax1 = ColIncomeTax1 & " " & vbNewLine
        ColExpenditures1 = ColExpenditures1 & total4.ToString & " Food" & vbNewLine

        ' Only the given amount counts as an expense. The investment budget total is displayed but
        ' left out of totalExpenses, and the food total is never added to either grand total.
        totalExpenses = totalExpenses + total2

        IO_AddText("Public investment and emergency food".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        posY = posY + 26

        ' This table has five columns at x 0, 250, 400, 550 and 700, and the last one again sets
        ' how far posY moves down.
        If rowCount < 1 Then
            posY = posY + IO_AddTextAndReturnHeight("No zones", 0, posY, 800, IO_ColNr.Black, IO_FontNr.Small)
        Else
            Text0 = "ZONES" & vbNewLine & Text0
            ColSalesTax1 = "INVESTMENT BUDGET" & vbNewLine & ColSalesTax1
            ColIncomeRevenue = "GIVEN" & vbNewLine & ColIncomeRevenue
            ColIncomeTax1 = "EMERGENCY FOOD" & vbNewLine & ColIncomeTax1
            ColExpenditures1 = "FOOD GIVEN" & vbNewLine & ColExpenditures1

            IO_AddText(Text0, 0, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColSalesTax1, 250, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColIncomeRevenue, 400, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColIncomeTax1, 550, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            posY = posY + IO_AddTextAndReturnHeight(ColExpenditures1, 700, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
        End If

        posY = posY + 15


        'salaries and bonuses
        Text0 = ""
        ColSalesTax1 = ""
        ColIncomeRevenue = ""
        ColIncomeTax1 = ""
        ColExpenditures1 = ""
        ColExpenditures2 = ""
        ColExpenditures = ""
        total1 = 0
        total2 = 0
        total3 = 0
        total4 = 0
        total5 = 0
        total6 = 0
        rowCount = 0

        ' Third section: per-zone salaries and bonuses. Columns 2, 3 and 4 of the zone data list
        ' hold the worker salary, recruit bonus and colonist bonus rates. The matching "...Given"
        ' or bonus variables hold the amounts paid out.
        For k = 0 To game.Data.StringListObj(zoneListId).Length
            If CInt(Val(game.Data.StringListObj(zoneListId).Data(k, 8))) = regimeId Then
                rowCount = rowCount + 1
                objId = CInt(Val(game.Data.StringListObj(zoneListId).Data(k, 0)))
                Text0 = Text0 & game.Data.StringListObj(zoneListId).Data(k, 7) & vbNewLine
                value1 = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, objId, 2)))
                value2 = CInt(Val(game.Data.StringListObj(zoneVarListId).GetData2(0, objId, 1, "workerSalaryGiven", 2)))
                value3 = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, objId, 3)))
                value4 = CInt(Val(game.Data.StringListObj(zoneVarListId).GetData2(0, objId, 1, "recruitBonus", 2)))
                value5 = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, objId, 4)))
                ' Math.Abs makes the colonist bonus positive whatever its stored sign, so a stored
                ' -75 is shown and added to the expenses as 75.
                value6 = Math.Abs(CInt(Val(game.Data.StringListObj(zoneVarListId).GetData2(0, objId, 1, "colonistBonus", 2))))
                'Salaries and Bonuses
                ColSalesTax1 = ColSalesTax1 & Math.Round(value1 / 1000, 3).ToString & "Cr" & vbNewLine
                ColIncomeRevenue = ColIncomeRevenue & value2.ToString & "Cr" & vbNewLine
                ColIncomeTax1 = ColIncomeTax1 & Math.Round(value3 / 1000, 3).ToString & "Cr" & vbNewLine
                ColExpenditures1 = ColExpenditures1 & value4.ToString & "Cr" & vbNewLine
                ColExpenditures2 = ColExpenditures2 & Math.Round(value5 / 1000, 3).ToString & "Cr" & vbNewLine
                ColExpenditures = ColExpenditures & value6.ToString & "Cr" & vbNewLine
                total1 = total1 + value1
                total2 = total2 + value2
                total3 = total3 + value3
                total4 = total4 + value4
                total5 = total5 + value5
                total6 = total6 + value6
            End If
        Next

        Text0 = Text0 & "Total" & vbNewLine
        ' The three rate columns get "-" on the Total line, because only the paid amounts are
        ' summed for display.
        ColSalesTax1 = ColSalesTax1 & "-" & vbNewLine
        ColIncomeRevenue = ColIncomeRevenue & total2.ToString & "Cr" & vbNewLine
        ColIncomeTax1 = ColIncomeTax1 & "-" & vbNewLine
        ColExpenditures1 = ColExpenditures1 & total4.ToString & "Cr" & vbNewLine
        ColExpenditures2 = ColExpenditures2 & "-" & vbNewLine
        ColExpenditures = ColExpenditures & total6.ToString & "Cr" & vbNewLine

        ' Salary given, recruit bonus given and colonist bonus given (after Math.Abs) are added to
        ' the regime's expenses.
        totalExpenses = totalExpenses + total2
        totalExpenses = totalExpenses + total4
        totalExpenses = totalExpenses + total6

        IO_AddText("Salaries and bonuses".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        posY = posY + 26

        If rowCount < 1 Then
            posY = posY + IO_AddTextAndReturnHeight("No zones", 0, posY, 800, IO_ColNr.Black, IO_FontNr.Small)
        Else

            Text0 = "ZONES" & vbNewLine & Text0
            ColSalesTax1 = "WORKER SAL." & vbNewLine & ColSalesTax1
            ColIncomeRevenue = "GIVEN" & vbNewLine & ColIncomeRevenue
            ColIncomeTax1 = "RECRUIT BON." & vbNewLine & ColIncomeTax1
            ColExpenditures1 = "GIVEN" & vbNewLine & ColExpenditures1
            ColExpenditures2 = "COLONIST BON." & vbNewLine & ColExpenditures2
            ColExpenditures = "GIVEN" & vbNewLine & ColExpenditures

            IO_AddText(Text0, 0, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColSalesTax1, 250, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColIncomeRevenue, 350, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColIncomeTax1, 425, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColExpenditures1, 525, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColExpenditures2, 600, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            posY = posY + IO_AddTextAndReturnHeight(ColExpenditures, 700, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
        End If

        posY = posY + 15


        'Import and export tariffs & tribute payments
        Text0 = ""
        ColSalesTax1 = ""
        ColIncomeRevenue = ""
        ColIncomeTax1 = ""
        ColExpenditures1 = ""
        ColExpenditures2 = ""
        total1 = 0
        total2 = 0
        total3 = 0
        total4 = 0
        total5 = 0
        rowCount = 0

        ' Fourth section: one candidate row per other regime. A regime is considered only when the
        ' relation list has a positive "recon" value for the pair of this regime and that one.
        ' rowCount counts every such regime, even if its row is hidden later.
        For n = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(n).id <> regimeId Then
                If CInt(Val(game.Data.StringListObj(regimeRelationListId).GetData3(0, regimeId, 1, game.Data.RegimeObj(n).id, 2, "recon", 3))) > 0 Then
                    rowCount = rowCount + 1
                    objId = game.Data.RegimeObj(n).id
                    ' The tariff list is keyed by this regime in column 0 and the other regime in
                    ' column 1. Column 2 holds the import tariff rate and column 3 the export
                    ' tariff rate.
                    value1 = CInt(Val(game.Data.StringListObj(tariffListId).GetData2(0, regimeId, 1, objId, 2)))
                    value2 = 0
                    ' Three passes over the cashflow list for rows of this regime whose column 2
                    ' is the other regime's id. Type 3 rows sum into import revenue (value2), type
                    ' 4 into export revenue (value4), and type 8 into tribute (value5).
                    For h = 0 To game.Data.StringListObj(cashflowListId).Length
                        If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 0))) = regimeId Then
                            If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 1))) = 3 AndAlso CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 2))) = objId Then
                                value2 = value2 + CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 4)))
                            End If
                        End If
                    Next
                    value3 = CInt(Val(game.Data.StringListObj(tariffListId).GetData2(0, regimeId, 1, objId, 3)))
                    value4 = 0
                    For h = 0 To game.Data.StringListObj(cashflowListId).Length
                        If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 0))) = regimeId Then
                            If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 1))) = 4 AndAlso CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 2))) = objId Then
                                value4 = value4 + CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 4)))
                            End If
                        End If
                    Next
                    value5 = 0
                    For h = 0 To game.Data.StringListObj(cashflowListId).Length
                        If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 0))) = regimeId Then
                            If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 1))) = 8 AndAlso CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 2))) = objId Then
                                value5 = value5 + CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 4)))
                            End If
                        End If
                    Next

                    ' A regime row is drawn only when at least one of the five values is positive,
                    ' so relations with no tariffs and no flows are hidden. If every counted
                    ' regime is hidden, the headers still print with only the Total line under
                    ' them.
                    If value1 > 0 Or value2 > 0 Or value3 > 0 Or value4 > 0 Or value5 > 0 Then
                        Text0 = Text0 & game.Data.RegimeObj(n).Name & vbNewLine
                        ColSalesTax1 = ColSalesTax1 & value1.ToString & "%" & vbNewLine
                        ColIncomeRevenue = ColIncomeRevenue & value2.ToString & "Cr" & vbNewLine
                        ColIncomeTax1 = ColIncomeTax1 & value3.ToString & "%" & vbNewLine
                        ColExpenditures1 = ColExpenditures1 & value4.ToString & "Cr" & vbNewLine
                        ColExpenditures2 = ColExpenditures2 & value5.ToString & "Cr" & vbNewLine

                        total1 = total1 + value1
                        total2 = total2 + value2
                        total3 = total3 + value3
                        total4 = total4 + value4
                        total5 = total5 + value5
                    End If
                End If
            End If
        Next
        Text0 = Text0 & "Total" & vbNewLine
        ColSalesTax1 = ColSalesTax1 & " " & vbNewLine
        ColIncomeRevenue = ColIncomeRevenue & total2.ToString & "Cr" & vbNewLine
        ColIncomeTax1 = ColIncomeTax1 & " " & vbNewLine
        ColExpenditures1 = ColExpenditures1 & total4.ToString & "Cr" & vbNewLine
        ColExpenditures2 = ColExpenditures2 & total5.ToString & "Cr" & vbNewLine

        ' Import revenue, export revenue and tribute totals all add to totalRevenue. The tariff
        ' rates are not amounts, so they are left out.
        totalRevenue = totalRevenue + total2
        totalRevenue = totalRevenue + total4
        totalRevenue = totalRevenue + total5

        IO_AddText("Import and export tariffs & Tribute Payments".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        posY = posY + 26

        If rowCount < 1 Then
            posY = posY + IO_AddTextAndReturnHeight("No other regimes", 0, posY, 800, IO_ColNr.Black, IO_FontNr.Small)
        Else

            Text0 = "REGIMES" & vbNewLine & Text0
            ColSalesTax1 = "IMP.TARIFF." & vbNewLine & ColSalesTax1
            ColIncomeRevenue = "REVENUE" & vbNewLine & ColIncomeRevenue
            ColIncomeTax1 = "EXP.TARIFF." & vbNewLine & ColIncomeTax1
            ColExpenditures1 = "REVENUE" & vbNewLine & ColExpenditures1
            ColExpenditures2 = "TRIBUTE" & vbNewLine & ColExpenditures2

            IO_AddText(Text0, 0, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColSalesTax1, 250, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColIncomeRevenue, 350, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColIncomeTax1, 450, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColExpenditures1, 550, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            posY = posY + IO_AddTextAndReturnHeight(ColExpenditures2, 650, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
        End If

        posY = posY + 15


        'Expenditures
        Text0 = ""
        ColSalesTax1 = ""
        ColIncomeRevenue = ""
        ColIncomeTax1 = ""
        ColExpenditures1 = ""
        total1 = 0
        total2 = 0
        total3 = 0
        total4 = 0
        rowCount = 0

        ' Fifth section: the loop runs groupType from 1 to 10, and the condition lets only groups
        ' 1, 3, 4, 5, 6 and 10 through. Those are the six groups that have a label below; any
        ' other value would produce a row with no name.
        groupType = 1
        Do
            If (groupType <= 6 Or groupType = 10) And Not (groupType = 2) Then
                ' value2 is the group's base salary, read from the regime salary list with this
                ' regime and the group number as keys. Every character of that group starts from
                ' this base.
                value2 = CInt(Val(game.Data.StringListObj(regimeSalaryListId).GetData2(0, regimeId, 1, groupType, 2)))
                groupSalaryDue = 0
                groupSalaryPaid = 0
                groupRate = 0
                groupCount = 0
                For k = 0 To game.Data.StringListObj(characterListId).Length
                    ' Character rows are matched on column 5 (regime) and column 6 (group). Column
                    ' 0 is the id used to fetch that character's salaryPaid from the character
                    ' variable list.
                    If CInt(Val(game.Data.StringListObj(characterListId).Data(k, 5))) = regimeId Then 'regime
                        If CInt(Val(game.Data.StringListObj(characterListId).Data(k, 6))) = groupType Then 'group
                            rowCount = rowCount + 1
                            groupCount = groupCount + 1
                            objId = CInt(Val(game.Data.StringListObj(characterListId).Data(k, 0))) 'Column Id
                            value3 = CInt(Val(game.Data.StringListObj(characterVarListId).GetData2(0, objId, 1, "salaryPaid", 2)))
                            salary = value2
                            ' When game.Data.Designer parses to 220 or more, column 83 selects a
                            ' tier that multiplies the base by a power of five: tier 1 gives ×5, 2
                            ' gives ×25, 3 gives ×125, 4 gives ×625. Other values leave the base
                            ' unchanged. For example, a base of 8 at tier 3 is due 1000.
                            If CInt(Val(game.Data.Designer)) >= 220 Then
                                salaryTier = CInt(Val(game.Data.StringListObj(characterListId).Data(k, 83)))
                                If (salaryTier > 0) Then
                                    If (salaryTier = 1) Then
                                        salary = salary * 5
                                    End If
                                    If (salaryTier = 2) Then
                                        salary = salary * 25
                                    End If
                                    If (salaryTier = 3) Then
                                        salary = salary * 125
                                    End If
                                    If (salaryTier = 4) Then
                                        salary = salary * 625
                                    End If
                                End If
                            End If
                            total1 = total1 + value1
                            ' The due salary, after the tier multiplier, and the paid salary add
                            ' into both the section totals and the per-group sums. The per-group
                            ' sums are reset for each groupType so they appear on that group's row
                            ' only.
                            total2 = total2 + salary
                            total3 = total3 + value3
                            groupRate = groupRate + value1
                            groupSalaryDue = groupSalaryDue + salary
                            groupSalaryPaid = groupSalaryPaid + value3
                        End If
                    End If
                Next
                ' Groups with no characters are skipped entirely. The label gets the member count
                ' in brackets, so three advisors read "Advisors [3]".
                If groupCount > 0 Then
                    ColSalesTax1 = ColSalesTax1 & vbNewLine
                    If groupType = 1 Then Text0 = Text0 & "Reserve Pool"
                    If groupType = 3 Then Text0 = Text0 & "OHQ Commanders"
                    If groupType = 4 Then Text0 = Text0 & "SHQ Commanders"
                    If groupType = 5 Then Text0 = Text0 & "Directors"
                    If groupType = 6 Then Text0 = Text0 & "Advisors"
                    If groupType = 10 Then Text0 = Text0 & "Governors"
                    Text0 = Text0 & " [" & groupCount.ToString & "]" & vbNewLine
                    ' The salary column shows the untiered base salary. The given column shows
                    ' paid/due for the whole group, where due includes the tier multipliers, so
                    ' the two figures can differ by more than the count times the base.
                    ColIncomeRevenue = ColIncomeRevenue & value2.ToString & "Cr" & vbNewLine
                    ColIncomeTax1 = ColIncomeTax1 & groupSalaryPaid.ToString & "/" & groupSalaryDue.ToString & "Cr" & vbNewLine
                End If
            End If

            groupType = groupType + 1
        Loop Until groupType > 10

        value3 = 0
        value2 = 0

        ' Soldiers are counted from the units of the current turn's regime that have PreDef -1 and
        ' a historical unit. Units whose historical variable 11 is 1 or more are skipped.
        ' Variables 82 and 83 are summed into value3 and value2, which are printed as paid/due in
        ' the same form as the groups.
        For k = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(k).PreDef = -1 And game.Data.UnitObj(k).Regime = game.Data.Turn And game.Data.UnitObj(k).Historical > -1 Then
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(k).Historical).GiveHisVarValue(11) < 1 Then
                    value3 = value3 + game.Data.HistoricalUnitObj(game.Data.UnitObj(k).Historical).GiveHisVarValue(82)
                    value2 = value2 + game.Data.HistoricalUnitObj(game.Data.UnitObj(k).Historical).GiveHisVarValue(83)
                End If
            End If
        Next

        Text0 = Text0 & "Soldiers" & vbNewLine
        ColSalesTax1 = ColSalesTax1 & vbNewLine
        ' The soldier salary is read from the regime salary list under key 101 and divided by 1000
        ' to three decimals. For example, a stored 2500 shows as "2.5Cr".
        ColIncomeRevenue = ColIncomeRevenue & Math.Round(CInt(Val(game.Data.StringListObj(regimeSalaryListId).GetData2(0, regimeId, 1, 101, 2))) / 1000, 3).ToString & "Cr" & vbNewLine
        ColIncomeTax1 = ColIncomeTax1 & value3.ToString & "/" & value2.ToString & "Cr" & vbNewLine

        ' The soldier due and paid sums join total2 and total3. Only total3, the paid amount, is
        ' printed on the Total line and added to totalExpenses. The due total is shown nowhere.
        total2 = total2 + value2
        total3 = total3 + value3

        Text0 = Text0 & "Total" & vbNewLine
        ColSalesTax1 = ColSalesTax1 & " " & vbNewLine
        ColIncomeRevenue = ColIncomeRevenue & vbNewLine
        ColIncomeTax1 = ColIncomeTax1 & total3.ToString & "Cr" & vbNewLine

        totalExpenses = totalExpenses + total3

        IO_AddText("Soldiers and Leader salaries".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        posY = posY + 26

        ' rowCount here counts only matching characters. A regime with soldiers but no characters
        ' in the listed groups gets the "No zones" line, and the Soldiers row is not drawn.
        If rowCount < 1 Then
            posY = posY + IO_AddTextAndReturnHeight("No zones", 0, posY, 800, IO_ColNr.Black, IO_FontNr.Small)
        Else

            Text0 = "POSITION" & vbNewLine & Text0
            ColIncomeRevenue = "SALARY" & vbNewLine & ColIncomeRevenue
            ColIncomeTax1 = "GIVEN" & vbNewLine & ColIncomeTax1

            ' Only the position, salary and given columns are drawn. ColSalesTax1 is padded each
            ' time a row is added, but it is never placed on the page in this section.
            IO_AddText(Text0, 0, posY, 340, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(ColIncomeRevenue, 250, posY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            posY = posY + IO_AddTextAndReturnHeight(ColIncomeTax1, 400, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
        End If

        posY = posY + 15


        'Income
        corpTax = CInt(Val(game.Data.StringListObj(regimeVarListId).GetData2(0, regimeId, 1, "corp_taxPaid", 2)))
        If corpTax > 0 Then

            IO_AddText("Aux Income".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Headline = ""
            posY = posY + 26

            'INCOME 
            value2 = 0
            ColSalesTax1 = ""
            ColIncomeRevenue = ""

            value2 = value2 + corpTax
            ColSalesTax1 = ColSalesTax1 & "Corporate Tax"
            ColIncomeRevenue = ColIncomeRevenue & corpTax.ToString & " Cr."
            totalRevenue = totalRevenue + value2

            ColSalesTax1 = "AUX SOURCE" & vbNewLine & ColSalesTax1
            ColIncomeRevenue = "INCOME" & vbNewLine & ColIncomeRevenue
            IO_AddText(ColSalesTax1, 0, posY, 280, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            posY = posY + IO_AddTextAndReturnHeight(ColIncomeRevenue, 300, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
            posY = posY + 15
        End If


        ' When politics is enabled, the law upkeep amount is read from the law list with this
        ' regime and key 33. It is always shown, even at zero, and is added to totalExpenses.
        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            value2 = CInt(Val(game.Data.StringListObj(lawListId).GetData2(0, regimeId, 1, 33, 4)))

            IO_AddText("Aux Spending".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Headline = ""
            posY = posY + 26


            ColSalesTax1 = ""
            ColIncomeRevenue = ""


            ColSalesTax1 = ColSalesTax1 & "Law Upkeep"
            ColIncomeRevenue = ColIncomeRevenue & value2.ToString & " Cr."
            totalExpenses = totalExpenses + value2

            ColSalesTax1 = "AUX SOURCE" & vbNewLine & ColSalesTax1
            ColIncomeRevenue = "GIVEN" & vbNewLine & ColIncomeRevenue
            IO_AddText(ColSalesTax1, 0, posY, 280, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            posY = posY + IO_AddTextAndReturnHeight(ColIncomeRevenue, 300, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
            posY = posY + 15
        End If

        ' Wealth tax is the sum of this regime's type 9 cashflow amounts. It is shown and added to
        ' revenue only when the sum is positive, so a net negative or zero total leaves no block.
        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            value2 = 0
            For h = 0 To game.Data.StringListObj(cashflowListId).Length
                If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 0))) = regimeId Then
                    If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 1))) = 9 Then
                        featId = CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 2)))
                        value1 = CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 4)))
                        value2 = value2 + value1
                    End If
                End If
            Next
            If value2 > 0 Then

                IO_AddText("Aux Income".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Headline = ""
                posY = posY + 26

                ColSalesTax1 = ""
                ColIncomeRevenue = ""

                ColSalesTax1 = ColSalesTax1 & "Wealth Tax"
                ColIncomeRevenue = ColIncomeRevenue & value2.ToString & " Cr."
                totalRevenue = totalRevenue + value2

                ColSalesTax1 = "AUX SOURCE" & vbNewLine & ColSalesTax1
                ColIncomeRevenue = "RECEIVED" & vbNewLine & ColIncomeRevenue
                IO_AddText(ColSalesTax1, 0, posY, 280, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                posY = posY + IO_AddTextAndReturnHeight(ColIncomeRevenue, 300, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
                posY = posY + 15
            End If
        End If

        If game.EventRelatedObj.Helper_NavyEnabled() Then

            ' Despite their names, targetRegimeId and sourceRegimeId hold string-list indices from
            ' the "SE_Trade" library, not regime ids. One list is scanned for rows, and the other
            ' is queried for the dividend.
            targetRegimeId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
            sourceRegimeId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))

            sourceEnum = 0
            dividenda = False

            For h = 0 To game.Data.StringListObj(sourceRegimeId).Length

                targetLocId = CInt(Val(game.Data.StringListObj(sourceRegimeId).Data(h, 0)))
                targetUnitId = CInt(Val(game.Data.StringListObj(sourceRegimeId).Data(h, 2)))

                ' Only rows with column 2 at 1 or more are considered. Column 0 gives the key for
                ' the dividend lookup, and column 3 gives the label shown before " MTH".
                If targetUnitId >= 1 Then

                    ColSalesTax2 = game.Data.StringListObj(sourceRegimeId).Data(h, 3)
                    dividend = CInt(Val(game.Data.StringListObj(targetRegimeId).GetData3(0, targetLocId, 1, regimeId, 2, "dividendReceived", 3)))

                    If dividend > 0 Then

                        ' The heading is drawn and the column strings cleared only when the first
                        ' positive dividend is found. This means no empty "Dividend Income" block
                        ' appears when nothing was received.
                        If Not dividenda Then
                            IO_AddText("Dividend Income".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            Headline = ""
                            posY = posY + 26

                            dividenda = True

                            value2 = 0
                            ColSalesTax1 = ""
                            ColIncomeRevenue = ""
                        End If

                        ' sourceEnum counts the lines already written, so a newline goes before
                        ' every line except the first. Without it the table would end with a
                        ' trailing blank line or start with an empty one.
                        If sourceEnum > 0 Then
                            ColSalesTax1 = ColSalesTax1 & vbNewLine
                            ColIncomeRevenue = ColIncomeRevenue & vbNewLine
                        End If

                        value2 = value2 + dividend
                        ColSalesTax1 = ColSalesTax1 & ColSalesTax2 & " MTH"
                        ColIncomeRevenue = ColIncomeRevenue & dividend.ToString & " Cr."
                        totalRevenue = totalRevenue + dividend
                        sourceEnum = sourceEnum + 1

                    End If
                End If
            Next

            If dividenda Then
                ColSalesTax1 = "DIVIDEND SOURCE" & vbNewLine & ColSalesTax1
                ColIncomeRevenue = "INCOME" & vbNewLine & ColIncomeRevenue
                IO_AddText(ColSalesTax1, 0, posY, 280, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                posY = posY + IO_AddTextAndReturnHeight(ColIncomeRevenue, 300, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
                posY = posY + 15
            End If

        End If

        ' From here on, the Regime Feat, Hex Perk and Forced Sales headings are always drawn, each
        ' with a fallback line when it has nothing to list.
        value2 = 0


        'Regime Feat
        IO_AddText("Regime Feat Income".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        Headline = ""
        posY = posY + 26

        'GATHER THE FEATS (THE PURPOSE OF THIS SECTION OF CODE: ADD ALL INDIVIDUAL FEATS WITH THE SAME ID)
        cfeats = New SimpleList
        ' Type 6 cashflow rows for this regime are passed to AddWeight keyed by the id in column
        ' 2, with the amount from column 4. As the comment above says, amounts with the same id
        ' are meant to be combined into one entry per id.
        For h = 0 To game.Data.StringListObj(cashflowListId).Length
            If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 0))) = regimeId Then
                If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 1))) = 6 Then
                    featId = CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 2)))
                    value1 = CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 4)))
                    cfeats.AddWeight(featId, value1, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next
        value2 = 0

        'CREATE THE FINAL STRING
        ColSalesTax1 = ""
        ColIncomeRevenue = ""
        ' Each entry gives one line: the name comes from column 3 of the regime feat list for that
        ' id, and the amount is the entry's weight. If ColSalesTax1 is still empty after the loop,
        ' the fallback message below replaces the table.
        For h = 0 To cfeats.Counter
            If (h > 0) Then
                ColSalesTax1 &= vbNewLine
                ColIncomeRevenue &= vbNewLine
            End If
            value2 += cfeats.Weight(h)
            ColSalesTax1 &= game.Data.StringListObj(regimeFeatListId).GetData(0, cfeats.Id(h), 3)
            ColIncomeRevenue &= cfeats.Weight(h).ToString & " Cr."
        Next
        totalRevenue = totalRevenue + value2

        'FINAL OUTPUT
        If (ColSalesTax1 = "") Then
            ColSalesTax1 = "No income from Regime Feats."
        Else
            ColSalesTax1 = "REGIME FEAT" & vbNewLine & ColSalesTax1
            ColIncomeRevenue = "INCOME" & vbNewLine & ColIncomeRevenue
        End If

        'IF THERE'S NOTHING THEN PRINT SOMETHING ACCORDINGLY
        IO_AddText(ColSalesTax1, 0, posY, 280, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        posY = posY + IO_AddTextAndReturnHeight(ColIncomeRevenue, 300, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
        posY = posY + 30


        'START OF A NEW SECTION
        'Hexperk
        value2 = 0
        IO_AddText("Hex Perk Income".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        Headline = ""
        posY = posY + 26

        'GATHER THE FEATS (THE PURPOSE OF THIS SECTION OF CODE: ADD ALL INDIVIDUAL FEATS WITH THE SAME ID)
        cfeats = New SimpleList
        ' Hex perk income follows the same pattern with type 7 cashflow rows. Here the name comes
        ' from column 1 of the hex perk type list for each id.
        For h = 0 To game.Data.StringListObj(cashflowListId).Length
            If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 0))) = regimeId Then
                If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 1))) = 7 Then
                    featId = CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 2)))
                    value1 = CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 4)))
                    cfeats.AddWeight(featId, value1, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next
        value2 = 0

        'CREATE THE FINAL STRING
        ColSalesTax1 = ""
        ColIncomeRevenue = ""
        For h = 0 To cfeats.Counter
            If (h > 0) Then
                ColSalesTax1 &= vbNewLine
                ColIncomeRevenue &= vbNewLine
            End If
            value2 += cfeats.Weight(h)
            ColSalesTax1 &= game.Data.StringListObj(hexPerkTypeListId).GetData(0, cfeats.Id(h), 1)
            ColIncomeRevenue &= cfeats.Weight(h).ToString & " Cr."
        Next
        totalRevenue = totalRevenue + value2

        'FINAL OUTPUT
        If (ColSalesTax1 = "") Then
            ColSalesTax1 = "No income from Hex Perks."
        Else
            ColSalesTax1 = "HEX PERK TYPE" & vbNewLine & ColSalesTax1
            ColIncomeRevenue = "INCOME" & vbNewLine & ColIncomeRevenue
        End If

        'IF THERE'S NOTHING THEN PRINT SOMETHING ACCORDINGLY
        IO_AddText(ColSalesTax1, 0, posY, 280, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        posY = posY + IO_AddTextAndReturnHeight(ColIncomeRevenue, 300, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
        posY = posY + 30

        'THEFT
        value2 = 0
        ' Theft gathers type 12 cashflow rows and takes their combined weight from totalWeight.
        ' The block is drawn and added to totalExpenses only when that total is positive. Its
        ' amount column sits at x 130, unlike the 300 used by the other two-column blocks.
        cfeats = New SimpleList
        For h = 0 To game.Data.StringListObj(cashflowListId).Length
            If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 0))) = regimeId Then
                If CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 1))) = 12 Then
                    featId = CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 2)))
                    value1 = CInt(Val(game.Data.StringListObj(cashflowListId).Data(h, 4)))
                    cfeats.AddWeight(featId, value1, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next
        value2 = cfeats.totalWeight()
        ColSalesTax1 = ""
        ColIncomeRevenue = ""

        If value2 > 0 Then

            Headline = ""
            IO_AddText("Theft".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            totalExpenses = totalExpenses + value2
            posY = posY + 26

            'theft
            ColSalesTax1 = "THEFT TYPE" & vbNewLine & "Zone Governors"
            ColIncomeRevenue = "CREDITS LOST" & vbNewLine & value2.ToString & " Cr"
            IO_AddText(ColSalesTax1, 0, posY, 280, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            posY = posY + IO_AddTextAndReturnHeight(ColIncomeRevenue, 130, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
            posY = posY + 10
        End If


        'other income
        value2 = 0

        IO_AddText("Forced sales Income".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        Headline = ""
        posY = posY + 26


        'SOLD THINGS
        sold = New SimpleStringList

        ' Forced sales are read from unit logs: only units of the current turn's regime whose
        ' historical unit is of type SHQ. Headline is reused to build each sale's label.
        For h = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(h).Regime = game.Data.Turn Then
                If game.Data.UnitObj(h).Historical > -1 Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(h).Historical).Type = tHistUnitType.SHQ Then
                        For logIndex = 0 To game.Data.UnitObj(h).LogCounter
                            ' Each log entry of type 304 gives one sale line: LogData3 is the
                            ' count, LogData1 selects the plural name, and the unit's name
                            ' follows. For example, a count of 3 reads "3x <plural> by SHQ: <unit
                            ' name>".
                            If game.Data.UnitObj(h).LogType(logIndex) = 304 Then
                                Headline = game.Data.UnitObj(h).LogData3(logIndex).ToString & "x " & game.Data.StringListObj(unitPluralListId).GetData(0, game.Data.UnitObj(h).LogData1(logIndex), 1) & " by SHQ: " & game.Data.UnitObj(h).Name
                                price = 0
                                'get the price
                                For priceIndex = 0 To game.Data.UnitObj(h).LogCounter
                                    If game.Data.UnitObj(h).LogType(priceIndex) = 305 And game.Data.UnitObj(h).LogData1(priceIndex) = game.Data.UnitObj(h).LogData1(logIndex) Then
                                        price = game.Data.UnitObj(h).LogData3(priceIndex)
                                        Exit For
                                    End If
                                Next

                                sold.AddWeight(Headline, price, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next
                    End If
                End If
            End If
        Next

        ' Zone sales use the same 304/305 log pairing on locations. A location counts when its hex
        ' on map 0 belongs to the current turn's regime, and its label ends with "by ZONE:" and
        ' the location name.
        For h = 0 To game.Data.LocCounter
            If game.Data.MapObj(0).HexObj(game.Data.LocObj(h).X, game.Data.LocObj(h).Y).Regime = game.Data.Turn Then
                For logIndex = 0 To game.Data.LocObj(h).LogCounter
                    If game.Data.LocObj(h).LogType(logIndex) = 304 Then
                        Headline = game.Data.LocObj(h).LogData3(logIndex).ToString & "x " & game.Data.StringListObj(unitPluralListId).GetData(0, game.Data.LocObj(h).LogData1(logIndex), 1) & " by ZONE: " & game.Data.LocObj(h).Name
                        price = 0
                        'get the price
                        For priceIndex = 0 To game.Data.LocObj(h).LogCounter
                            If game.Data.LocObj(h).LogType(priceIndex) = 305 And game.Data.LocObj(h).LogData1(priceIndex) = game.Data.LocObj(h).LogData1(logIndex) Then
                                price = game.Data.LocObj(h).LogData3(priceIndex)
                                Exit For
                            End If
                        Next

                        sold.AddWeight(Headline, price, 0, 0, 0, 0, 0, True, False)
                    End If
                Next
            End If
        Next
        value2 = 0

        'THEY WERE SOLD
        ColSalesTax1 = ""
        ColIncomeRevenue = ""

        ' Each gathered sale gives one line with its label and price. The prices add into value2,
        ' which then goes into totalRevenue.
        For h = 0 To sold.Counter
            If (h > 0) Then
                ColSalesTax1 = ColSalesTax1 & vbNewLine
                ColIncomeRevenue = ColIncomeRevenue & vbNewLine
            End If
            value2 = value2 + sold.Weight(h)
            ColSalesTax1 = ColSalesTax1 & sold.Id(h)
            ColIncomeRevenue = ColIncomeRevenue & sold.Weight(h).ToString & " Cr."
        Next

        totalRevenue = totalRevenue + value2
        If ColSalesTax1 = "" Then
            ColSalesTax1 = "No forced sales."
        Else
            ColSalesTax1 = "SALE" & vbNewLine & ColSalesTax1
            ColIncomeRevenue = "INCOME" & vbNewLine & ColIncomeRevenue
        End If
        IO_AddText(ColSalesTax1, 0, posY, 280, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        posY = posY + IO_AddTextAndReturnHeight(ColIncomeRevenue, 300, posY, 250, IO_ColNr.Black, IO_FontNr.Small)
        posY = posY + 10

        'concluzie'
        IO_AddText("Total in & outflow".ToUpper, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        posY = posY + 26
        ' The summary reports revenue and expenses as two separate figures, without computing a
        ' net balance. The totals cover only what the sections above added, so amounts that were
        ' only displayed (tax debt, investment budget, food, rates) are not included.
        Headline = totalRevenue.ToString & " credits of revenue. " & vbNewLine & totalExpenses.ToString & " credits of expenses."
        posY = posY + IO_AddTextAndReturnHeight(Headline, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Small)
        posY = posY + 3
        posY = posY + 2

        'Outro
        Headline = Helper_TextExtro(0, -1)
        IO_AddText(Headline, 0, posY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub


End Class
