' Runs the per-turn advanced-politics pass for the regime whose turn it is, and supplies helpers
' for character profile values and the regime's "compu" row. AdvPol_FactionRelatedStuff first
' raises one regime-form round counter, chosen from rows found in the imperium list. AI regimes
' then get aiRules and CompuForeignRelations and stop. Human regimes run the coup, uprising,
' syndic, upheaval and level events in a fixed order, followed by a pass that clears stale
' historical-unit var 61 links. The profile helpers convert stored 1..6 values to -3..+3 and back,
' and the two compu helpers scan list 196 for the same row.
Option Strict On
Imports WindowsApplication1.DrawMod


Partial Public Class RepublicaClass

    ''' <summary>
    ''' Depends on game.Data.Turn naming the acting regime: its id and its AI flag decide everything
    ''' below.
    ''' </summary>
    Public Sub AdvPol_FactionRelatedStuff()
        '+++++++++++++++++++++
        'advanced politics-faction-proximity related stuff
        Dim regId As Int32 = game.Data.RegimeObj(game.Data.Turn).id
        Dim ff As Int32
        Dim stri As String = "SE_Data"
        Dim strapolis As String = "SE_Politics"
        Dim regIntId As Int32
        Dim imperium As Int32

        'part1: "proximity"
        regIntId = 10 'design, influence
        Dim listy2 As Int32
        Dim le As Int32


        listy2 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stri, 210, 0, 0))
        imperium = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stri, 388, 0, 0))

        Dim demCheck As Boolean
        Dim meritokCheck As Boolean
        Dim autoCheck As Boolean

        ' The three lookups differ only in the code searched for in list 388 (11, 28 or 29). A
        ' result above -1 sets the matching check flag below.
        Dim tmpval As Int32 = CType(Val(game.Data.StringListObj(imperium).FindRow2(1, 11, 0, regId)), Int32)
        Dim tmpval2 As Int32 = CType(Val(game.Data.StringListObj(imperium).FindRow2(1, 28, 0, regId)), Int32)
        Dim tmpval3 As Int32 = CType(Val(game.Data.StringListObj(imperium).FindRow2(1, 29, 0, regId)), Int32)

        If tmpval > -1 Then demCheck = True
        If tmpval2 > -1 Then meritokCheck = True
        If tmpval3 > -1 Then autoCheck = True


        Dim currentDemRounds As Int32
        Dim currentMeritRounds As Int32
        Dim currentAutoRounds As Int32

        currentDemRounds = CInt(Val(game.Data.StringListObj(listy2).GetData2(0, regId, 1, "currentDemocracyRounds", 2)))
        currentMeritRounds = CInt(Val(game.Data.StringListObj(listy2).GetData2(0, regId, 1, "currentMeritocracyRounds", 2)))
        currentAutoRounds = CInt(Val(game.Data.StringListObj(listy2).GetData2(0, regId, 1, "currentAutocracyRounds", 2)))


        ' The ElseIf chain raises at most one counter per turn, and democracy takes precedence
        ' over meritocracy, then autocracy. If rows for both 11 and 28 exist, only
        ' currentDemocracyRounds rises, say from 4 to 5, and the meritocracy count stays where it
        ' was.
        If demCheck = True Then
            currentDemRounds += 1
            game.Data.StringListObj(listy2).SetData2(0, regId, 1, "currentDemocracyRounds", 2, currentDemRounds, True)
        ElseIf meritokCheck = True Then
            currentMeritRounds += 1
            game.Data.StringListObj(listy2).SetData2(0, regId, 1, "currentMeritocracyRounds", 2, currentMeritRounds, True)
        ElseIf autoCheck = True Then
            currentAutoRounds += 1
            game.Data.StringListObj(listy2).SetData2(0, regId, 1, "currentAutocracyRounds", 2, currentAutoRounds, True)

        End If

        '++++++++++++++++++++++++++

        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            ' For AI regimes these are the only rules run here: the Return skips every event below
            ' and the unit loop at the end.
            aiRules()
            CompuForeignRelations() 'calling these two routines for AI-regs
            'only now, because AI can have apolitical rules
            Return
        End If

        MilitaryCoupEvent(regId, False, False, False)
        PopularUprisingEvent(regId, False, False, False)
        PalaceRevolutionEvent(regId, False, False, False)
        DynasticUprising(regId)

        'the following events are alternatives:
        ff = Helper_FindFacThatCanBecomeSyndic(regId)
        ' A positive result is a faction id that is able to become syndic. Converting it takes
        ' this turn's syndic branch, so the existing syndic's events run only when no faction
        ' converted.
        If ff > 0 Then
            Helper_TransformIntoSyndicFaction(ff, False)
        Else
            ' This chain of syndic level, self-reinforcement, foreign relations, merger,
            ' apparatchik and accident steps runs only when the regime already has a syndic
            ' faction.
            ff = Helper_GetSyndicFactionID(regId)
            If ff > 0 Then
                SyndicLevelEvent(regId, False)
                CompuSelfReinfEffect()
                CompuForeignRelations()
                Helper_SyndicMerger(regId)
                CompuApparatchikEffect()
                CompuAccidents(regId)
            End If
        End If


        ' These run on every human-regime turn, whichever syndic branch was taken.
        UpheavalEvent_Landslide(regId)
        UpheavalEvent_Purge(regId, False)
        UpheavalEvent_Crusade(regId)
        Oligarchy_BasicRules(regId)
        Autocracy_BasicRules(regId)
        FeudalLevelEvent(regId, False)
        Feudal_BasicRules(regId, False)
        FanaticalLevelEvent(regId, False)
        Fanatic_BasicRules(regId)
        DoWealthStats()
        DoOtherLeaderStuff()

        '** Following part is just a fix for a bug in turn numbers who have been off by 1 **
        '###########
        Dim lll As Int32 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stri, 196, 0, 0))

        ' UnitCounter is an inclusive bound. Only non-predefined units of the acting regime are
        ' checked. A historical unit's var 61 is reset to 0 when the list-196 row it points to
        ' fails any of these tests: column 5 must equal the regime, column 7 must be at least 1,
        ' and column 6 must be 3 or 4. For example, var 61 = 12 with row 12, column 6 = 2 is
        ' cleared.
        For ff = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(ff).Regime = game.Data.Turn And game.Data.UnitObj(ff).Regime = game.Data.Turn And game.Data.UnitObj(ff).PreDef = -1 Then
                le = game.Data.UnitObj(ff).Historical
                If le > -1 Then
                    tmpval = game.Data.HistoricalUnitObj(le).GiveHisVarValue(61)
                    If tmpval > 0 Then
                        Dim tmpval2a, tmpval4a, tmpval5a As Int32
                        tmpval2a = CInt(Val(game.Data.StringListObj(lll).GetData(0, tmpval, 5)))
                        tmpval4a = CInt(Val(game.Data.StringListObj(lll).GetData(0, tmpval, 6)))
                        tmpval5a = CInt(Val(game.Data.StringListObj(lll).GetData(0, tmpval, 7)))
                        If tmpval2a <> regId Or tmpval5a < 1 Or (tmpval4a <> 3 And tmpval4a <> 4) Then
                            game.Data.HistoricalUnitObj(le).SetHisVarValue(61, 0)
                        End If
                    End If
                End If
            End If
        Next ff

        '###########


    End Sub
    ''' <summary>
    ''' Stored values skip zero. 1, 2 and 3 map to -3, -2 and -1, while 4, 5 and 6 map to 1, 2 and
    ''' 3. For example, stored 2 gives -4+2 = -2 and stored 5 gives 2. A stored value of 0 or below,
    ''' including a missing or non-numeric entry after Val, returns 0.
    ''' </summary>
    Public Function Helper_CharProfilePlusMinus3(ByVal charId As Int32, ByVal profiley As String) As Int32
        Dim listy As Int32
        Dim lokval2 As Int32
        listy = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 197, 0, 0))
        lokval2 = CInt(Val(game.Data.StringListObj(listy).GetData2(0, charId, 1, profiley, 2)))
        If lokval2 > 0 Then
            If lokval2 <= 3 Then
                Return -4 + lokval2
            Else
                Return lokval2 - 3
            End If
        End If
        Return 0

    End Function
    ''' <summary>
    ''' Reverses Helper_CharProfilePlusMinus3: a negative value adds 4 and any other adds 3, so -2
    ''' stores 2 and 2 stores 5. Results are clamped: -10 becomes -6 and then 1, and 9 becomes 12
    ''' and then 6. A value of -4 gives 0, which is not below 0 and is stored as 0.
    ''' </summary>
    Public Sub Helper_SetCharProfilePlusMinus3(ByVal charId As Int32, ByVal profiley As String, ByVal newValue As Int32)
        Dim listy As Int32
        Dim setval As Int32
        listy = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 197, 0, 0))
        setval = newValue + 3
        If newValue < 0 Then setval = newValue + 4
        If setval < 0 Then setval = 1
        If setval > 6 Then setval = 6

        game.Data.StringListObj(listy).SetData2(0, charId, 1, profiley, 2, setval, False)
    End Sub


    ''' <summary>
    ''' The effective level is compuMaintenance when positive, otherwise compuLevel, and a level
    ''' below 1 returns 0. Otherwise the first list-196 row, scanned inclusively up to Length, with
    ''' column 5 equal to regId and column 8 equal to 21 supplies column 20. When no row matches,
    ''' the result is -1.
    ''' </summary>
    Public Function Helper_CompuRelation(ByVal regId As Int32) As Int32


        Dim ff, listy2str, lastUnit, compuLevel, compuMaintenance As Int32
        listy2str = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(
            DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        compuLevel = CInt(Val(game.Data.StringListObj(listy2str).GetData2(0, regId, 1, "compuLevel", 2)))
        compuMaintenance = CInt(Val(game.Data.StringListObj(listy2str).GetData2(0, regId, 1, "compuMaintenance", 2)))
        If compuMaintenance > 0 Then compuLevel = compuMaintenance
        If compuLevel < 1 Then Return 0
        lastUnit = game.HandyFunctionsObj.GetStringListByID(
            game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim vv As Int32
        For ff = 0 To game.Data.StringListObj(lastUnit).Length
            vv = CInt(Val(game.Data.StringListObj(lastUnit).Data(ff, 5)))
            If vv = regId AndAlso CInt(Val(game.Data.StringListObj(lastUnit).Data(ff, 8))) = 21 Then
                Dim vv2 As Int32
                vv2 = CInt(Val(game.Data.StringListObj(lastUnit).Data(ff, 20)))
                Return vv2
            End If
        Next ff

        Return -1
    End Function





    ''' <summary>
    ''' Uses the same level check and the same row scan as Helper_CompuRelation but returns column 0
    ''' of the matched row. A result of 0 means no active compu, and -1 means an active compu with
    ''' no matching row.
    ''' </summary>
    Public Function Helper_CompuChar(ByVal regId As Int32) As Int32


        Dim ff, vv, listy2str, lastUnit, compuLevel, compuMaintenance As Int32
        listy2str = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(
            DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        compuLevel = CInt(Val(game.Data.StringListObj(listy2str).GetData2(0, regId, 1, "compuLevel", 2)))
        compuMaintenance = CInt(Val(game.Data.StringListObj(listy2str).GetData2(0, regId, 1, "compuMaintenance", 2)))
        If compuMaintenance > 0 Then compuLevel = compuMaintenance
        If compuLevel < 1 Then Return 0
        lastUnit = game.HandyFunctionsObj.GetStringListByID(
            game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        For ff = 0 To game.Data.StringListObj(lastUnit).Length
            vv = CInt(Val(game.Data.StringListObj(lastUnit).Data(ff, 5)))
            If vv = regId AndAlso CInt(Val(game.Data.StringListObj(lastUnit).Data(ff, 8))) = 21 Then
                Dim vv2 As Int32
                vv2 = CInt(Val(game.Data.StringListObj(lastUnit).Data(ff, 0)))
                Return vv2
            End If
        Next ff
        Return -1


    End Function


End Class
