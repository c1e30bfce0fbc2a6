' Takes scenario units off the map during setup and later turns each group into an action card
' whose hover text names the units and says where they arrive, then marks the hexes where those
' units may be placed. The removal pass reads rows from a string list table, pulls each row's
' units off the map with a shared numeric tag in PreDef, and writes that tag into column 11 of the
' row. Once Round is above 0, every row whose column 11 holds a positive tag becomes a card for
' the regime whose turn it is, with the tag kept in the card's TempVar0. The pre-event method
' finds the row whose column 11 equals game.Data.TempVar(0), so the tag links all three steps. It
' sets AreaCode(0) and tempDc4_var1 on the hexes that pass its tests, using a supply layer it
' caches in class fields.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Partial Public Class EventRelatedClass

#Region "Event"

    ''' <summary>
    ''' Makes two separate passes over the table found through CheckStringlistID(libName, 76, 0, 0):
    ''' a removal pass that runs only in the setup window tested below, and a card pass that runs
    ''' whenever Round is above 0. Columns used: 0 is the logic string gating removal, 1 the logic
    ''' string gating the card, 2 to 4 Historical IDs, 5 placement text, 6 cost, 7 title, 8 text, 9
    ''' picture, 10 category, 11 tag, and 12 the extra slot when present.
    ''' </summary>
    Public Sub ExecHardcodedDC_UnitToTable_Remove(ByVal libName As String)
        Dim t As Integer
        Dim x As Integer
        Dim HitProba As Integer
        Dim HitDef As Integer
        Dim HitArmor As Integer
        Dim m As Integer
        Dim effectCalc As Integer
        Dim i As Integer
        Dim findUnitHistorical As Integer
        Dim removedFromGame As Integer
        Dim hasBeenFound As Boolean
        Dim BasicEffect As String
        Dim Description As String
        Dim CardTitle As String
        Dim CardText As String
        Dim BasicEventPicNr As Integer
        Dim tRow As Integer
        Dim newActionCardID As Integer
        Dim BasicArmy As Integer
        Dim BasicAreaSlot As Integer
        Dim BasicAreaValue As Integer
        Dim BasicAdditionalCardSlot As Integer
        Dim cardAdded As Integer
        Dim str As Integer
        Dim GC_Name As String
        Dim MouseOver As String

        Dim isCurRowEligible As Integer
        Dim eligibleStr() As String
        Dim newDelimChar() As String
        Dim tempIntHex As Integer
        Dim newCardAreaCoordinateX As Integer
        Dim newCardAreaCoordinateY As Integer
        Dim newCardAreaRange As Integer
        Dim unitMatch As Boolean
        Dim LogLibID As Integer
        Dim CheckText As String
        Dim GC_ID As Integer = VB.Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 76, 0, 0)))
        ' LibLoggerID and LibSubID are passed to CheckLogicStringStart to test each row's logic
        ' string.
        Dim LibLoggerID As Integer = VB.Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
        Dim LibSubID As Integer = VB.Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))
        ' BasicCommand2ID only chooses which setup window the removal pass runs in.
        Dim BasicCommand2ID As Integer = VB.Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Basic Lib", 80, 0, 0)))

        ' And binds tighter than Or, so this reads (ID > 0 And Round = 0) Or (ID < 1 And Turn = 0
        ' And Round = 1). With the basic command list present, for example ID 3, removal happens
        ' in round 0. Without it, for example ID 0, removal happens in round 1 on regime 0's turn.
        If BasicCommand2ID > 0 And game.Data.Round = 0 Or (BasicCommand2ID < 1 And game.Data.Turn = 0 And game.Data.Round = 1) Then
            ' The bound is inclusive, so the row at index Length is read as well.
            For x = 0 To game.Data.StringListObj(GC_ID).Length
                GC_Name = game.Data.StringListObj(GC_ID).Data(x, 0)
                Description = game.Data.StringListObj(GC_ID).Data(x, 1)

                ' Columns 2 to 4 each hold a Historical ID. Val turns blank or non-numeric text
                ' into 0, and a value of 0 or below is skipped by the loop below.
                HitProba = VB.Val(game.Data.StringListObj(GC_ID).Data(x, 2))
                HitDef = VB.Val(game.Data.StringListObj(GC_ID).Data(x, 3))
                HitArmor = VB.Val(game.Data.StringListObj(GC_ID).Data(x, 4))

                isCurRowEligible = 1

                ' A blank column 0 leaves the row eligible. Otherwise CheckLogicStringStart must
                ' return exactly 1, and any other return skips the row.
                If GC_Name.Length > 0 Then
                    isCurRowEligible = CheckLogicStringStart(game.Data.StringListObj(LibLoggerID).ID, game.Data.StringListObj(LibSubID).ID, GC_Name, 0, Nothing)
                Else
                    isCurRowEligible = 1
                End If

                If isCurRowEligible = 1 Then
                    unitMatch = False
                    ' -1 means no tag has been computed yet for this row. unitMatch records
                    ' whether any unit was pulled, so the tag is written back only when it is in
                    ' use.
                    removedFromGame = -1
                    effectCalc = 1
                    ' Visits the three Historical columns in order, with effectCalc running from 1
                    ' to 3. t stays -1 for a column whose value is not positive.
                    Do
                        t = -1
                        If effectCalc = 1 And HitProba > 0 Then t = HitProba
                        If effectCalc = 2 And HitDef > 0 Then t = HitDef
                        If effectCalc = 3 And HitArmor > 0 Then t = HitArmor
                        If t > -1 Then

                            ' The tag is computed once per row, before the first of the three
                            ' historical columns is handled, so every unit pulled by one row
                            ' shares a tag. It is the higher of 0 and the highest PreDef on any
                            ' unit, plus one, so it is at least 1 and above every tag in use.
                            ' Units tagged by this row raise the maximum, so the next row that
                            ' removes units gets a higher tag.
                            If removedFromGame = -1 Then
                                removedFromGame = 0
                                For i = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(i).PreDef > removedFromGame Then removedFromGame = game.Data.UnitObj(i).PreDef
                                Next i
                                removedFromGame = removedFromGame + 1
                            End If

                            If removedFromGame > -1 Then
                                findUnitHistorical = t
                                ' GetUnitByHistorical gives the unit whose chain is pulled. When
                                ' it returns -1, units whose own Historical equals t are not
                                ' searched for either, since the whole scan sits inside this
                                ' check.
                                tRow = game.HandyFunctionsObj.GetUnitByHistorical(findUnitHistorical)
                                If tRow > -1 Then
                                    For i = 0 To game.Data.UnitCounter
                                        ' Only units that are not yet tagged are considered, so a
                                        ' unit already pulled by an earlier row or column keeps
                                        ' its first tag.
                                        If game.Data.UnitObj(i).PreDef = -1 Then

                                            hasBeenFound = False
                                            ' A unit matches if it is the found unit, if
                                            ' IsUnitInHQChain(i, tRow) is true, or if its own
                                            ' Historical equals t. For example, with t = 12 every
                                            ' untagged unit carrying Historical 12 is pulled, not
                                            ' only the one returned.
                                            If i = tRow Or game.HandyFunctionsObj.IsUnitInHQChain(i, tRow) Then
                                                hasBeenFound = True
                                            End If
                                            If game.Data.UnitObj(i).Historical > -1 Then
                                                If game.Data.UnitObj(i).Historical = findUnitHistorical Then hasBeenFound = True
                                            End If

                                            If hasBeenFound Then

                                                ' The unit leaves its hex's unit list before X and Y
                                                ' are set to -1, because that hex is located through
                                                ' those coordinates.
                                                game.Data.UnitObj(i).PreDef = removedFromGame
                                                game.Data.MapObj(0).HexObj(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y).RemoveUnitFromList(i)
                                                game.Data.UnitObj(i).X = -1
                                                game.Data.UnitObj(i).Y = -1
                                                unitMatch = True

                                            End If

                                        End If
                                    Next
                                End If
                            End If

                        End If
                        effectCalc = effectCalc + 1
                    Loop Until effectCalc > 3

                    If unitMatch = True Then
                        ' Column 11 now holds the tag, which the card pass reads back as the area
                        ' value and uses to gather units by PreDef. If no unit matched, column 11
                        ' keeps its old text.
                        game.Data.StringListObj(GC_ID).Data(x, 11) = removedFromGame.ToString
                    End If

                End If

            Next x

        End If

        'trace card on MouseOver:
        If game.Data.Round > 0 Then
            ' With Turn 0, Round 1 and no basic command list, both passes run in the same call, so
            ' the tags just written become cards at once.
            For x = 0 To game.Data.StringListObj(GC_ID).Length
                GC_Name = game.Data.StringListObj(GC_ID).Data(x, 0)
                Description = game.Data.StringListObj(GC_ID).Data(x, 1)

                BasicEffect = game.Data.StringListObj(GC_ID).Data(x, 5)
                ' Column 5 is kept as text for the X,Y,range form and as a number for the border
                ' direction. Val reads only the leading number, so "4,7,2" gives 4.
                tempIntHex = VB.Val(game.Data.StringListObj(GC_ID).Data(x, 5))

                BasicArmy = VB.Val(game.Data.StringListObj(GC_ID).Data(x, 6))

                CardTitle = game.Data.StringListObj(GC_ID).Data(x, 7)
                CardText = game.Data.StringListObj(GC_ID).Data(x, 8)

                BasicEventPicNr = VB.Val(game.Data.StringListObj(GC_ID).Data(x, 9))

                BasicAreaSlot = VB.Val(game.Data.StringListObj(GC_ID).Data(x, 10))

                BasicAreaValue = VB.Val(game.Data.StringListObj(GC_ID).Data(x, 11))

                BasicAdditionalCardSlot = 0
                ' Column 12 is read only when Width is at least 12. Otherwise the extra slot stays
                ' 0.
                If game.Data.StringListObj(GC_ID).Width >= 12 Then
                    BasicAdditionalCardSlot = VB.Val(game.Data.StringListObj(GC_ID).Data(x, 12))
                End If

                ' Only rows that carry a positive tag become cards.
                If BasicAreaValue > 0 Then
                    isCurRowEligible = 1
                    If Description.Length > 0 Then
                        isCurRowEligible = CheckLogicStringStart(game.Data.StringListObj(LibLoggerID).ID, game.Data.StringListObj(LibSubID).ID, Description, 0, Nothing)
                    Else
                        isCurRowEligible = 1
                    End If

                    If isCurRowEligible = 1 Then
                        ' The template card is found in VR Basic Lib by FindActionCard and copied
                        ' to the slot after the last card. ActionCardCounter, read after the copy,
                        ' is taken as the new card's index.
                        cardAdded = game.Data.FindActionCard(Nothing, 2, "VR Basic Lib")

                        ExecCopyActionCard(cardAdded, game.Data.ActionCardCounter + 1, 0, 0, "")


                        newActionCardID = game.Data.ActionCardCounter
                        ' TempVar0 carries the tag, which ties the card to the units with that
                        ' PreDef. aILabel3 carries the extra slot.
                        game.Data.ActionCardObj(newActionCardID).TempVar0 = BasicAreaValue
                        game.Data.ActionCardObj(newActionCardID).aILabel3 = BasicAdditionalCardSlot

                        If BasicEventPicNr > 0 Then
                            game.Data.ActionCardObj(newActionCardID).EventPicNr = BasicEventPicNr
                            game.Data.ActionCardObj(newActionCardID).AlternateEventPicNr = BasicEventPicNr
                        End If
                        game.Data.ActionCardObj(newActionCardID).Title = CardTitle
                        game.Data.ActionCardObj(newActionCardID).AreaSlot = 0
                        game.Data.ActionCardObj(newActionCardID).AreaValue = 1
                        game.Data.ActionCardObj(newActionCardID).Text = CardText
                        game.Data.ActionCardObj(newActionCardID).AILabel = 1
                        ' The cost starts from column 6, and an AI regime whose turn it is pays
                        ' less the higher its AIHelpCombat is. With a cost of 40: 30 or more gives
                        ' 40/8+1 = 6, 20 to 29 gives 11, 10 to 19 gives 21, and below 10 gives
                        ' CInt(26.4)+1 = 27.
                        game.Data.ActionCardObj(newActionCardID).PPCost = BasicArmy
                        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                            If game.Data.RegimeObj(game.Data.Turn).AIHelpCombat >= 30 Then
                                game.Data.ActionCardObj(newActionCardID).PPCost = CInt(game.Data.ActionCardObj(newActionCardID).PPCost / 8) + 1
                            ElseIf game.Data.RegimeObj(game.Data.Turn).AIHelpCombat >= 20 Then
                                game.Data.ActionCardObj(newActionCardID).PPCost = CInt(game.Data.ActionCardObj(newActionCardID).PPCost / 4) + 1
                            ElseIf game.Data.RegimeObj(game.Data.Turn).AIHelpCombat >= 10 Then
                                game.Data.ActionCardObj(newActionCardID).PPCost = CInt(game.Data.ActionCardObj(newActionCardID).PPCost / 2) + 1
                            Else
                                game.Data.ActionCardObj(newActionCardID).PPCost = CInt(game.Data.ActionCardObj(newActionCardID).PPCost * 0.66) + 1
                            End If
                        End If

                        ' Category takes column 10 only when it is 2 to 5. Any other value,
                        ' including 0 from a blank column, falls back to 1.
                        game.Data.ActionCardObj(newActionCardID).Category = BasicAreaSlot
                        If BasicAreaSlot <= 1 Or BasicAreaSlot > 5 Then
                            game.Data.ActionCardObj(newActionCardID).Category = 1
                        End If
                        ' The card goes to the regime whose turn it is, not to a regime named in
                        ' the row.
                        game.Data.RegimeObj(game.Data.Turn).AddActionCard(newActionCardID)

                        ' Appends a line "* title" to the cards_message key of vr_logic_lib, so
                        ' each card made in this call adds one line. When CheckKey returns
                        ' KEY_NOT_FOUND, the text starts from empty.
                        LogLibID = VB.Val(CheckStringlistID("vr_logic_lib", 1, 0, 0))
                        If LogLibID > -1 Then
                            CheckText = CheckKey(LogLibID, "cards_message", 0, 0)
                            If CheckText = "KEY_NOT_FOUND" Then CheckText = ""
                            CheckText = CheckText & "* " + CardTitle
                            CheckText = CheckText & vbNewLine
                            ExecKey(LogLibID, "cards_message", CheckText, "", "")
                        End If

                        ' GC_Name is reused here to build the comma-separated names of every unit
                        ' whose PreDef equals this row's tag; two units A and B give "A, B".
                        str = newActionCardID
                        MouseOver = ""
                        GC_Name = ""

                        For m = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(m).PreDef = BasicAreaValue Then
                                If GC_Name.Length > 0 Then GC_Name = GC_Name + ", "
                                GC_Name = GC_Name + game.Data.UnitObj(m).Name
                            End If
                        Next m

                        ' These defaults apply when column 5 has no comma: X is -1, which selects
                        ' the border wording below, and the range is 1.
                        newCardAreaCoordinateX = -1
                        newCardAreaCoordinateY = -1
                        newCardAreaRange = 1
                        ' Split keeps empty entries, so "5,,3" gives a Y taken from an empty
                        ' string, which Val turns into 0.
                        If InStr(BasicEffect, ",") > 0 Then
                            newDelimChar = {","}
                            eligibleStr = BasicEffect.Split(newDelimChar, System.StringSplitOptions.None)
                            If eligibleStr.GetUpperBound(0) >= 0 Then newCardAreaCoordinateX = VB.Val(eligibleStr(0))
                            If eligibleStr.GetUpperBound(0) >= 1 Then newCardAreaCoordinateY = VB.Val(eligibleStr(1))
                            If eligibleStr.GetUpperBound(0) >= 2 Then newCardAreaRange = VB.Val(eligibleStr(2))
                        End If
                        ' When units are found, this text is followed by the names if the
                        ' direction is outside 1 to 8. It stands alone if X is below -1 or the
                        ' coordinates fall off the map.
                        MouseOver = "A card giving you extra unit(s)."
                        If GC_Name.Length > 0 Then
                            Select Case newCardAreaCoordinateX
                                Case -1
                                    ' With a comma present, tempIntHex equals X, which is -1 in
                                    ' this case. A direction therefore appears only when column 5
                                    ' is a plain number from 1 to 8, the same codes the pre-event
                                    ' uses for map borders.
                                    Select Case tempIntHex
                                        Case 1 : MouseOver = "On the northern map border will place the following units: "
                                        Case 2 : MouseOver = "On the north-eastern map border will place the following units: "
                                        Case 3 : MouseOver = "On the eastern map border will place the following units: "
                                        Case 4 : MouseOver = "On the south-eastern map border will place the following units: "
                                        Case 5 : MouseOver = "On the southern map border will place the following units: "
                                        Case 6 : MouseOver = "On the south-western map border will place the following units: "
                                        Case 7 : MouseOver = "On the western map border will place the following units: "
                                        Case 8 : MouseOver = "On the north-western map border will place the following units: "
                                    End Select
                                    MouseOver = MouseOver + GC_Name + "."
                                Case Is >= 0
                                    ' Both bounds are inclusive on MapWidth and MapHeight,
                                    ' matching the loops elsewhere that run 0 To MapWidth.
                                    If newCardAreaCoordinateX >= 0 And newCardAreaCoordinateY >= 0 And newCardAreaCoordinateX <= game.Data.MapObj(0).MapWidth And newCardAreaCoordinateY <= game.Data.MapObj(0).MapHeight Then
                                        ' A range below 1 gives the single-hex wording. A missing
                                        ' range counts as 1.
                                        If newCardAreaRange >= 1 Then
                                            MouseOver = "Within a range of " + newCardAreaRange.ToString + " hexes of " + game.HandyFunctionsObj.GetHexName(newCardAreaCoordinateX, newCardAreaCoordinateY, 0, False) + " (" + newCardAreaCoordinateX.ToString + "," + newCardAreaCoordinateY.ToString + ") " + GC_Name + " will arrive."
                                        Else
                                            MouseOver = "At " + game.HandyFunctionsObj.GetHexName(newCardAreaCoordinateX, newCardAreaCoordinateY, 0, False) + " (" + newCardAreaCoordinateX.ToString + "," + newCardAreaCoordinateY.ToString + ") " + GC_Name + " will arrive."
                                        End If
                                    End If
                            End Select
                        Else
                            ' Reached when no unit carries this row's tag.
                            MouseOver = "This card does not seem to place a unit... mmmm? whats up with this card?"
                        End If
                        ' str holds the new card index set above.
                        game.Data.ActionCardObj(str).MouseOver = MouseOver


                    End If


                End If

            Next x

        End If


    End Sub

    ''' <summary>
    ''' Marks the placement area for the row whose column 11 equals game.Data.TempVar(0). A hex gets
    ''' AreaCode(0) = 1 when it passes two tests, and the result is then copied into tempDc4_var1.
    ''' The first test, on ownership, supply and roads, picks hexes usable by the regime whose turn
    ''' it is. The second, driven by column 5, picks hexes in the card's area. Here column 5 is the
    ''' area text and column 13 is the extra slot when Width is at least 13.
    ''' </summary>
    Public Sub ExecHardcodedDC_UnitToTable_PreEvent(ByVal libName As String, ByVal varSlot As Integer)
        Dim BasicArea As Integer
        Dim BasicRadius As Integer
        Dim BasicLocation As Integer
        Dim BasicEventPicNr As Integer
        Dim BasicCardID As Integer
        Dim BasicAdditionalCardSlot As Integer
        Dim xN As Integer
        Dim t As Integer
        Dim m As Integer
        Dim isHexEligible As Integer
        Dim isCostEligible As Integer
        Dim Description As String
        Dim CardTitle As String
        Dim CardText As String
        Dim GC_Name As String
        Dim effectEligibleValue As String
        Dim valToSplit As String
        Dim eligibleStr() As String
        Dim newDelimChar() As String
        Dim randomsHexes As Integer
        Dim newCardAreaCoordinateX As Integer
        Dim newCardAreaCoordinateY As Integer
        Dim newCardAreaRange As Integer
        Dim tempBasicLibVarId As Integer
        Dim tempBasicLibVarValue As Integer
        Dim xc As Integer
        Dim yc As Integer
        Dim excludeHex As Boolean
        Dim isAdjacentOk As Boolean
        Dim isAdjacentBorder As Boolean
        Dim isAdjacentSea As Boolean
        Dim tempAdjacent As MapMatrix2
        Dim tempAdjacentCameFrom As MapMatrix2Coordinate
        Dim GC_ID As Integer = VB.Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 76, 0, 0)))
        Dim LibLoggerID As Integer = VB.Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
        Dim LibSubID As Integer = VB.Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))

        ' Clearing happens before the row lookup, so if no row matches and the method exits early,
        ' no hex is left marked from an earlier call.
        For xc = 0 To game.Data.MapObj(0).MapWidth
            For yc = 0 To game.Data.MapObj(0).MapHeight
                game.Data.MapObj(0).HexObj(xc, yc).AreaCode(0) = 0
            Next yc
        Next xc

        'getting current row to get variables
        t = game.Data.TempVar(0)
        ' FindRow matches TempVar(0) against column 11, the tag written by the removal pass. A
        ' result below 0 means no row carries it.
        t = game.Data.StringListObj(GC_ID).FindRow(11, t)
        If t < 0 Then Exit Sub
        GC_Name = game.Data.StringListObj(GC_ID).Data(t, 0)
        Description = game.Data.StringListObj(GC_ID).Data(t, 1)

        ' Column 5 is read as a number for the border code 0 to 8, and as text for the comma and #
        ' forms.
        BasicArea = VB.Val(game.Data.StringListObj(GC_ID).Data(t, 5))
        valToSplit = game.Data.StringListObj(GC_ID).Data(t, 5)

        BasicRadius = VB.Val(game.Data.StringListObj(GC_ID).Data(t, 6))

        CardTitle = game.Data.StringListObj(GC_ID).Data(t, 7)
        CardText = game.Data.StringListObj(GC_ID).Data(t, 8)

        BasicLocation = VB.Val(game.Data.StringListObj(GC_ID).Data(t, 9))

        BasicEventPicNr = VB.Val(game.Data.StringListObj(GC_ID).Data(t, 10))

        BasicCardID = VB.Val(game.Data.StringListObj(GC_ID).Data(t, 11))

        BasicAdditionalCardSlot = 0
        ' A positive extra slot lets any owned hex pass the first test, as shown in the hex loop.
        If game.Data.StringListObj(GC_ID).Width >= 13 Then BasicAdditionalCardSlot = VB.Val(game.Data.StringListObj(GC_ID).Data(t, 13))

        ' Keeps whatever supply layer is in TempSup(0), so it can be put back after the loop has
        ' used its own layer.
        If IsNothing(game.EditObj.TempSup(0)) = False Then
            tempAdjacent = game.EditObj.TempSup(0).Clone
            If IsNothing(game.EditObj.TempSupCameFrom(0)) = False Then
                tempAdjacentCameFrom = game.EditObj.TempSupCameFrom(0).Clone
            End If
        End If

        ' The layer from MakeSupplyLayer3 is stored in dc4_cardTab_TempSup and the flag is set.
        ' Later calls reuse the stored layer instead of computing it again, until
        ' Dc4_temp_cardtab_cache is set back to False.
        If game.EditObj.Dc4_temp_cardtab_cache = False Then
            game.HandyFunctionsObj.MakeSupplyLayer3(-1, -1, 0, False, True)
            dc4_cardTab_TempSup = game.EditObj.TempSup(0).Clone
            If IsNothing(game.EditObj.TempSupCameFrom(0)) = False Then
                dc4_cardTab_TempSupCameFrom = game.EditObj.TempSupCameFrom(0).Clone
            End If
            game.EditObj.Dc4_temp_cardtab_cache = True
        Else
            game.EditObj.TempSup(0) = dc4_cardTab_TempSup
            If IsNothing(dc4_cardTab_TempSupCameFrom) = False Then
                game.EditObj.TempSupCameFrom(0) = dc4_cardTab_TempSupCameFrom
            End If
        End If


        For m = 0 To game.Data.MapObj(0).MapWidth
            For xN = 0 To game.Data.MapObj(0).MapHeight
                game.Data.MapObj(0).HexObj(m, xN).AreaCode(0) = 0

                ' The order of the tests matters. Any of the ownership or supply tests sets 1, a
                ' hex without a road then drops back to 0, the extra-slot rule can raise any owned
                ' hex again regardless of roads, and sea or AIBlock landscape always ends at 0.
                isHexEligible = 0
                If game.Data.MapObj(0).HexObj(m, xN).UnitCounter > -1 Then
                    ' Only the first unit in the hex's list is checked for ownership.
                    If game.Data.UnitObj(game.Data.MapObj(0).HexObj(m, xN).UnitList(0)).Regime = game.Data.Turn Then isHexEligible = 1
                End If

                If game.Data.MapObj(0).HexObj(m, xN).VP > 0 And game.Data.MapObj(0).HexObj(m, xN).Regime = game.Data.Turn Then isHexEligible = 1
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(m, xN).LandscapeType).FuzzyOwnerAssured = True And game.Data.MapObj(0).HexObj(m, xN).Regime = game.Data.Turn Then isHexEligible = 1
                If game.Data.MapObj(0).HexObj(m, xN).Location2 > -1 And game.Data.MapObj(0).HexObj(m, xN).Regime = game.Data.Turn Then isHexEligible = 1
                If game.Data.MapObj(0).HexObj(m, xN).Location3 > -1 And game.Data.MapObj(0).HexObj(m, xN).Regime = game.Data.Turn Then isHexEligible = 1

                ' Unlike the tests above, this one ignores who owns the hex: a supply value below
                ' RuleVar(51) is enough.
                If game.EditObj.TempSup(0).Value(m, xN) < game.Data.RuleVar(51) Then isHexEligible = 1
                If game.HandyFunctionsObj.HasHexRoad(m, xN, 0) = False Then isHexEligible = 0

                ' Regime > -1 means any owner, not only the regime whose turn it is.
                If game.Data.MapObj(0).HexObj(m, xN).Regime > -1 AndAlso BasicAdditionalCardSlot >= 1 Then isHexEligible = 1
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(m, xN).LandscapeType).IsSea Then isHexEligible = 0
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(m, xN).LandscapeType).AIBlock > 0 Then isHexEligible = 0


                ' The form of column 5 selects one of three area tests, tried in order: a comma,
                ' then #, then a plain border code.
                isCostEligible = 0
                If isHexEligible = 1 Then
                    If InStr(valToSplit, ",") > 0 Then
                        newDelimChar = {","}
                        eligibleStr = valToSplit.Split(newDelimChar, System.StringSplitOptions.None)
                        newCardAreaCoordinateX = -1
                        newCardAreaCoordinateY = -1
                        newCardAreaRange = 1
                        randomsHexes = -1
                        If eligibleStr.GetUpperBound(0) >= 0 Then newCardAreaCoordinateX = VB.Val(eligibleStr(0))
                        If eligibleStr.GetUpperBound(0) >= 1 Then newCardAreaCoordinateY = VB.Val(eligibleStr(1))
                        If eligibleStr.GetUpperBound(0) >= 2 Then newCardAreaRange = VB.Val(eligibleStr(2))

                        ' In the X,Y,range form, both coordinates must be on the map and the hex
                        ' must be within range of that point. For example, "10,12,2" marks hexes
                        ' up to 2 away from (10,12) but not one 3 away.
                        If newCardAreaCoordinateX > -1 And newCardAreaCoordinateY > -1 Then
                            If newCardAreaCoordinateX <= game.Data.MapObj(0).MapWidth And newCardAreaCoordinateY <= game.Data.MapObj(0).MapHeight Then
                                If game.HandyFunctionsObj.Distance(m, xN, 0, newCardAreaCoordinateX, newCardAreaCoordinateY, 0, newCardAreaRange + 5) <= newCardAreaRange Then
                                    isCostEligible = 1
                                End If
                            End If
                        End If


                    ElseIf InStr(valToSplit, "#") > 0 Then
                        ' In the name#value form, the name is looked up with FindLibVar, and the
                        ' hex is marked when its value for that variable equals the number after
                        ' #. A negative number or a blank name marks nothing.
                        newDelimChar = {"#"}
                        eligibleStr = valToSplit.Split(newDelimChar, System.StringSplitOptions.None)
                        newCardAreaCoordinateX = -1
                        newCardAreaCoordinateY = -1
                        newCardAreaRange = 1
                        randomsHexes = -1
                        effectEligibleValue = ""
                        If eligibleStr.GetUpperBound(0) >= 0 Then effectEligibleValue = eligibleStr(0)
                        If eligibleStr.GetUpperBound(0) >= 1 Then newCardAreaCoordinateY = VB.Val(eligibleStr(1))
                        If effectEligibleValue.Length > 0 And newCardAreaCoordinateY > -1 Then
                            tempBasicLibVarId = game.Data.FindLibVar(effectEligibleValue, "")
                            If tempBasicLibVarId > -1 Then
                                tempBasicLibVarValue = game.Data.MapObj(0).HexObj(m, xN).GetHexLibVarValue(tempBasicLibVarId)
                                If tempBasicLibVarValue = newCardAreaCoordinateY Then isCostEligible = 1
                            End If
                        End If

                    Else

                        ' In the plain form, the four flags mark the map edges: excludeHex is the
                        ' row xN = 0, isAdjacentOk the row xN = MapHeight, isAdjacentBorder the
                        ' column m = 0, and isAdjacentSea the column m = MapWidth. Code 0 takes
                        ' any edge. Codes 1, 3, 5 and 7 each take one edge, matching the north,
                        ' east, south and west hover wording. Codes 2, 4, 6 and 8 each take two
                        ' half-edges.
                        excludeHex = False
                        isAdjacentOk = False
                        isAdjacentBorder = False
                        isAdjacentSea = False
                        If m = 0 Then isAdjacentBorder = True
                        If m = game.Data.MapObj(0).MapWidth Then isAdjacentSea = True
                        If xN = 0 Then excludeHex = True
                        If xN = game.Data.MapObj(0).MapHeight Then isAdjacentOk = True
                        isCostEligible = 0
                        If BasicArea = 0 And (excludeHex = True Or isAdjacentOk = True Or isAdjacentBorder = True Or isAdjacentSea = True) Then isCostEligible = 1
                        If BasicArea = 1 And excludeHex = True Then isCostEligible = 1
                        If BasicArea = 7 And isAdjacentBorder = True Then isCostEligible = 1
                        If BasicArea = 5 And isAdjacentOk = True Then isCostEligible = 1
                        If BasicArea = 3 And isAdjacentSea = True Then isCostEligible = 1
                        If BasicArea = 2 Then
                            ' The division gives a Double, so with MapWidth 21 the test m >= 10.5
                            ' marks the top row from m = 11 on. Code 2 also marks the right column
                            ' wherever xN is below half the height.
                            If excludeHex = True And (m >= game.Data.MapObj(0).MapWidth / 2) Then isCostEligible = 1
                            If isAdjacentSea = True And xN < game.Data.MapObj(0).MapHeight / 2 Then isCostEligible = 1
                        End If
                        If BasicArea = 4 Then
                            If isAdjacentOk = True And (m >= game.Data.MapObj(0).MapWidth / 2) Then isCostEligible = 1
                            If isAdjacentSea = True And (xN >= game.Data.MapObj(0).MapHeight / 2) Then isCostEligible = 1
                        End If
                        If BasicArea = 6 Then
                            If isAdjacentOk = True And (m < game.Data.MapObj(0).MapWidth / 2) Then isCostEligible = 1
                            If isAdjacentBorder = True And (xN >= game.Data.MapObj(0).MapHeight / 2) Then isCostEligible = 1
                        End If
                        If BasicArea = 8 Then
                            If excludeHex = True And (m < game.Data.MapObj(0).MapWidth / 2) Then isCostEligible = 1
                            If isAdjacentBorder = True And (xN < game.Data.MapObj(0).MapHeight / 2) Then isCostEligible = 1
                        End If
                    End If
                End If

                ' A hex that failed the first test is never marked, whatever column 5 says.
                If isCostEligible = 1 Then
                    game.Data.MapObj(0).HexObj(m, xN).AreaCode(0) = 1
                End If

            Next
        Next

        ' Puts back the supply layer saved at the start. If there was none, the layer used here
        ' stays in TempSup(0).
        If IsNothing(tempAdjacent) = False Then
            game.EditObj.TempSup(0) = tempAdjacent
            If IsNothing(tempAdjacentCameFrom) = False Then
                game.EditObj.TempSupCameFrom(0) = tempAdjacentCameFrom
            End If
        End If

        For m = 0 To game.Data.MapObj(0).MapWidth
            For xN = 0 To game.Data.MapObj(0).MapHeight
                ' Blacked-out landscape is cleared last, so it overrides every test above.
                ' tempDc4_var1 then holds 1 for each marked hex and 0 for the rest.
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(m, xN).LandscapeType).BlackedOut = True Then game.Data.MapObj(0).HexObj(m, xN).AreaCode(0) = 0
                game.Data.MapObj(0).HexObj(m, xN).tempDc4_var1 = 0
                If game.Data.MapObj(0).HexObj(m, xN).AreaCode(0) > 0 Then game.Data.MapObj(0).HexObj(m, xN).tempDc4_var1 = 1
            Next
        Next

    End Sub

#End Region

End Class
