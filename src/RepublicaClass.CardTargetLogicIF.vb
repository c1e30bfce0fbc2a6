' Decides whether a Republica card may be played on a target. In mouse-over mode it instead
' collects the card's target requirements for display. It resolves string-list indexes and maps
' the card to a possible replacement card. Then a series of card-number blocks each append a
' message and force the result to 0 when a rule fails. Callers get the outcome from the return
' value and read the text from game.EventRelatedObj.localTempText. Several cards match more than
' one block, so their requirements stack.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Partial Public Class RepublicaClass


    ''' <summary>
    ''' Returns 1 when the target is acceptable and 0 otherwise. targetId is read as a regime id,
    ''' character id or unit id, depending on the card's block. When JustMouseOver is True no rule
    ''' is evaluated, so the result stays 1 unless the card has no row in the card list.
    ''' </summary>
    Function CheckRepublicaCard_TargetLogicIF(ByVal regNr As Integer, ByVal card As Integer, ByVal targetId As Integer, Optional ByVal JustMouseOver As Boolean = False) As Integer

        ' Starts permissive. Blocks only ever lower it to 0 and nothing raises it again, so
        ' failing any one block rejects the card whatever the block order.
        Dim result As Integer = 1
        Dim i As Integer
        Dim regID As Integer
        Dim dataTable As String
        Dim stringlistID As Integer, regimeID As Integer, stringID As Integer, rowNr As Integer, loopRowNr As Integer, trgRegimeID As Integer, secondRegimeID As Integer, targetRegID As Integer, regRelation As Integer, targetSystem As Integer
        Dim EXPforTECHSID As Integer, RESOURCE2ID As Integer, SUPPLYID As Integer, ANIMALCHARID As Integer, PARTYCHIEFID As Integer, POLICYID As Integer, OPENBORDERSID As Integer, ADMATRIXID As Integer, UHMATRIXID As Integer, AGREEMENTSID As Integer, LEADERID As Integer, NODIPID As Integer, UNITFEATLISTID As Integer
        Dim localError As String = ""
        Dim localText As String = ""
        Dim strTarget As String
        Dim tempString As String
        Dim rnd As System.Random
        Dim diceroll As Integer


        ' Cleared before any return, so the early exit for an unknown card leaves no text from an
        ' earlier call.
        game.EventRelatedObj.localTempText = ""

        dataTable = "SE_Data"

        tempString = ":Card"
        ' Each ID below is a string-list index resolved from a table name and a fixed number.
        ' EXPforTECHSID is the card list, keyed by card number in column 0. OPENBORDERSID rows are
        ' matched by regime id, target id and a key name, with the value in column 3.
        EXPforTECHSID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataTable, 277))
        UHMATRIXID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataTable, 345))
        ADMATRIXID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataTable, 278))
        AGREEMENTSID = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataTable, 210))
        ANIMALCHARID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataTable, 123))
        PARTYCHIEFID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataTable, 160))
        RESOURCE2ID = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 253))
        SUPPLYID = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 254))
        POLICYID = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 252))
        OPENBORDERSID = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 275))
        LEADERID = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 288))
        NODIPID = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataTable, 203))
        ' Id of the regime at index regNr. Only the dipClear lookup for cards 2211 and 2709 uses
        ' it; the contact checks use the regime at index game.Data.Turn.
        regimeID = game.Data.RegimeObj(regNr).id


        rnd = New System.Random(CInt(game.Data.GameID / 1000) * card)

        strTarget = game.Data.StringListObj(EXPforTECHSID).GetData(0, card, 1)


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'random identical cards
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        rowNr = game.Data.StringListObj(EXPforTECHSID).FindRow(0, card)
        ' A positive column 30 in the card's own row replaces the card with that number. A
        ' blank or non-numeric cell gives 0, and the card is kept.
        If rowNr > -1 Then rowNr = CInt(Val(game.Data.StringListObj(EXPforTECHSID).Data(rowNr, 30)))
        If rowNr > 0 Then card = rowNr

        ' Looked up again because rowNr was overwritten with the replacement card number. For
        ' example, a card whose column 30 holds 2105 is checked under the 2105 rules, and if 2105
        ' has no row the call returns 0.
        rowNr = game.Data.StringListObj(EXPforTECHSID).FindRow(0, card)
        If rowNr = -1 Then Return 0


        If card = 2105 Then
            If JustMouseOver = True Then
                localText = localText & "• Major must have a line of communications open with you."
            Else
                ' GetData3 matches three key columns (acting regime id, target id, "dipRel") and
                ' returns column 3. A blank or non-numeric value converts to 0 and fails the
                ' check.
                secondRegimeID = CInt(Val(game.Data.StringListObj(OPENBORDERSID).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, targetId, 2, "dipRel", 3)))
                If secondRegimeID < 1 Then
                    localError = localError & "You are not in contact with this Regime."
                    result = 0
                End If
            End If
        End If

        If card = 2211 Or card = 2709 Then
            If JustMouseOver = True Then
                localText = localText & "• Minor must not be Protectorate or Client of other Regime." & vbNewLine
                localText = localText & "• Minor must not be at war with a Major Regime (or with you)."
            Else

                ' The code treats any Helper_CheckLogic result above 0 as true. These four values
                ' feed the protector/master, client and war checks below.
                regID = game.EventRelatedObj.Helper_CheckLogic("(TARGETREGKEY.protector>0 | TARGETREGKEY.protector==REGIMEID)")
                secondRegimeID = game.EventRelatedObj.Helper_CheckLogic("(TARGETREGKEY.master>0 & TARGETREGKEY.master!=REGIMEID)")
                trgRegimeID = game.EventRelatedObj.Helper_CheckLogic("TARGETREGKEY.master==REGID")
                rowNr = game.EventRelatedObj.Helper_CheckLogic("chk(249,40,TARGETREGIMEID)")
                loopRowNr = game.HandyFunctionsObj.GetRegimeByID(targetId)
                targetSystem = 0
                ' dipClear is read only when the target resolves to a regime index. If it stays 0,
                ' a minor at war with you is not blocked by the relation check.
                If loopRowNr > -1 Then targetSystem = CInt(Val(game.Data.StringListObj(OPENBORDERSID).GetData3(0, regimeID, 1, targetId, 2, "dipClear", 3)))
                Dim sID As Integer
                Dim targetNodipValue As Integer
                Dim SYSTEMPREFID As Integer
                SYSTEMPREFID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataTable, 308))
                Dim targetVariantRegimeID As Integer
                targetVariantRegimeID = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataTable, 143))
                ' Column 2 of the target's row in list 143 gives an id, and that id's "nodip"
                ' entry in list 308 marks minors that refuse diplomacy.
                sID = CInt(Val(game.Data.StringListObj(targetVariantRegimeID).GetData(0, targetId, 2)))
                targetNodipValue = CInt(Val(game.Data.StringListObj(SYSTEMPREFID).GetData2(0, sID, 1, "nodip", 2)))


                ' Checked in priority order. A nodip minor reports only that message. Otherwise a
                ' found regime fails only when its relation is below 1 and dipClear is positive.
                ' An id with no regime fails with no message.
                If targetNodipValue > 0 Then
                    localError = localError & "Impossible to perform diplomacy with this type of Minor. "
                    result = 0
                ElseIf loopRowNr > -1 Then
                    If game.Data.RegimeObj(loopRowNr).RegimeRel(game.Data.Turn) < 1 And targetSystem > 0 Then
                        localError = localError & "You are not at peace with this Regime. "
                        result = 0
                    End If
                ElseIf loopRowNr = -1 Then
                    result = 0
                End If


                ' Only the first matching condition adds a message. A minor that is both protected
                ' and at war with a major reports just the protector text; the result is 0 either
                ' way.
                If regID > 0 Or secondRegimeID > 0 Then
                    localError = localError & "Minor already has a Protector or Master. "
                    result = 0
                ElseIf trgRegimeID > 0 Then
                    localError = localError & "Minor is already your Client State. "
                    result = 0
                ElseIf rowNr > 0 Then
                    localError = localError & "Minor is already at war with a Major. "
                    result = 0
                End If

            End If
        End If

        If card = 2408 Then
            If JustMouseOver = True Then
                localText = localText & "• Target must be a Governor."
            Else
                Dim CHSTAT As Integer
                CHSTAT = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataTable, 196))
                ' A result below 1 means the target's character stat 6 is not 10, so it is not a
                ' governor.
                regID = game.EventRelatedObj.Helper_CheckLogic("TARGETCHARSTAT.6==10")
                If regID < 1 Then
                    localError = localError & "Leader is not a Governor."
                    result = 0
                End If
            End If
        End If

        If card = 2606 Then
            If JustMouseOver = True Then
                localText = localText & "• Target must not be a Dynastic Faction Member."
            Else
                Dim CHCHGID As Integer
                Dim DYNASTICPOLID As Integer
                CHCHGID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataTable, 196))
                ' Column 13 of the target character's row links to a row in list 200. The
                ' character counts as a dynastic member only when that link is positive and column
                ' 16 of the linked row is positive too.
                regID = CInt(Val(game.Data.StringListObj(CHCHGID).GetData(0, targetId, 13)))
                If regID > 0 Then
                    DYNASTICPOLID = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 200))
                    secondRegimeID = CInt(Val(game.Data.StringListObj(DYNASTICPOLID).GetData(0, regID, 16)))
                    If secondRegimeID > 0 Then
                        localError = localError & "Leader is Dynastic Faction Member."
                        result = 0
                    End If
                End If

            End If
        End If

        If card = 2608 Then
            If JustMouseOver = True Then
                localText = localText & "• Target must not have a Syndic or a Fanatic Political System."
            Else
                ' Rejects targets whose currentSystem is 3 or 9, the two systems named in the
                ' message.
                regID = game.EventRelatedObj.Helper_CheckLogic("TARGETREGKEY.currentSystem==3|TARGETREGKEY.currentSystem==9")
                If regID > 0 Then
                    localError = localError & "Their Political System is not compatible with feudal marriage."
                    result = 0
                End If

            End If
        End If

        ' Card 2608 also matches the blocks before and after this one, so its texts and failures
        ' accumulate. A regime with no contact gets only the contact message here, because the
        ' peace check is skipped.
        If card = 2608 Then
            If JustMouseOver = True Then
                localText = localText & "• Must have open line of communication and be at peace."
            Else
                secondRegimeID = CInt(Val(game.Data.StringListObj(OPENBORDERSID).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, targetId, 2, "dipRel", 3)))
                If secondRegimeID < 1 Then
                    localError = localError & "You are not in contact with this Regime."
                    result = 0
                Else
                    regID = game.HandyFunctionsObj.GetRegimeByID(targetId)
                    If regID > -1 Then
                        ' Relation of the target regime to the regime at index game.Data.Turn.
                        ' Throughout this method, below 1 counts as war.
                        If game.Data.RegimeObj(regID).RegimeRel(game.Data.Turn) < 1 Then
                            localError = localError & "You are not at peace with this Regime."
                            result = 0
                        End If
                    Else
                        result = 0
                    End If
                End If
            End If
        End If

        If card = 2601 Then
            If JustMouseOver = True Then
                localText = localText & "• Target Unit must have Great Knight Unit Feat."
            Else
                ' A feat count of 0 or less on the target unit rejects the card.
                secondRegimeID = game.EventRelatedObj.CheckHardcoded_UnitFeatCount(targetId, 162, False)
                If secondRegimeID <= 0 Then
                    localError = localError & "Target Unit does not have Great Knight Unit Feat."
                    result = 0
                End If
            End If
        End If

        If card = 2609 Then
            If JustMouseOver = True Then
                localText = localText & "• Target Unit must have Feudal Knight Unit Feat."
            Else
                secondRegimeID = game.EventRelatedObj.CheckHardcoded_UnitFeatCount(targetId, 161, False)
                If secondRegimeID <= 0 Then
                    localError = localError & "Target Unit does not have Feudal Knight Unit Feat."
                    result = 0
                End If
            End If
        End If

        ' Mirrors the peace checks: a relation of 0 passes here while 1 or more fails. An id with
        ' no regime fails with the same message.
        If card = 2603 Or card = 2411 Then
            If JustMouseOver = True Then
                localText = localText & "• Target Regime must be at war with us."
            Else
                trgRegimeID = game.HandyFunctionsObj.GetRegimeByID(targetId)

                If trgRegimeID > -1 Then
                    regID = game.Data.RegimeObj(trgRegimeID).RegimeRel(game.Data.Turn)
                    If regID >= 1 Then
                        localError = localError & "Target Regime is not at war with us."
                        result = 0
                    End If
                Else
                    localError = localError & "Target Regime is not at war with us."
                    result = 0
                End If
            End If
        End If

        ' Cards 2105 and 2608 also pass through here, so one failed earlier check plus this one
        ' leaves two appended messages. Relation 0 fails and relation 1 passes.
        If card = 2706 Or card = 2608 Or card = 2105 Then
            If JustMouseOver = True Then
                localText = localText & "• Target Regime must be at peace with us."
            Else
                trgRegimeID = game.HandyFunctionsObj.GetRegimeByID(targetId)

                If trgRegimeID > -1 Then
                    regID = game.Data.RegimeObj(trgRegimeID).RegimeRel(game.Data.Turn)
                    If regID <= 0 Then
                        localError = localError & "Target Regime is not at peace with us."
                        result = 0
                    End If
                Else
                    localError = localError & "Target Regime is not at peace with us."
                    result = 0
                End If
            End If
        End If


        ' In mouse-over mode this holds the requirement text; otherwise it is empty when every check passed.
        If JustMouseOver Then game.EventRelatedObj.localTempText = localText Else game.EventRelatedObj.localTempText = localError
        ' In mouse-over mode this is 1 for any card that has a row, since every check was skipped.
        Return result

    End Function

End Class
