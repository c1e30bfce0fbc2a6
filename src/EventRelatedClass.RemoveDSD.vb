' Deletes every row tagged "DSD" from one string list, along with the rows that depend on it in
' other lists, but only when the current turn belongs to a regime that is not AI, not asleep and
' has politics enabled. Helper_RemoveDSD first resolves string list indices from numbered ids in
' the "SE_Data" and "SE_Politics" libraries. It then runs a three-level cascade: a "DSD" row in
' list 191 yields an id, and rows in list 261 matching that id yield further ids. Matching rows
' are removed from the deepest lists first and the parent rows last. All changes go straight into
' game.Data.StringListObj, which is the state this routine shares with the rest of the game.
Partial Public Class EventRelatedClass
    Sub Helper_RemoveDSD()
        ' The regime id is read from the slot for the current turn and then converted back into an
        ' index, so R is negative when no regime carries that id.
        Dim RegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim R = game.HandyFunctionsObj.GetRegimeByID(RegimeID)
        ' A negative R means the lookup failed, and indexing RegimeObj with it would throw, so the
        ' routine stops here. AI and sleeping regimes are also skipped, which limits the cleanup
        ' to turns played by an active human regime.
        If R < 0 Then Exit Sub
        If game.Data.RegimeObj(R).AI = True Then Exit Sub
        If game.Data.RegimeObj(R).Sleep = True Then Exit Sub

        ' With politics disabled the routine does nothing, so every politics list below is left as
        ' it is.
        If game.EventRelatedObj.Helper_PolticsEnabled = False Then Exit Sub

        Dim RParam_StringList As String = "SE_Data"
        Dim RParam_StringListE As String = "SE_Politics"

        Dim SL_RegimeID As Integer = 200
        Dim SL_PartyID As Integer = 202
        Dim SL_LeaderID As Integer = 143
        Dim SL_OrdID As Integer = 210
        Dim SL_DeputyOrdID As Integer = 306

        Dim SL_DeputyNameID As Integer = 572
        Dim SL_DeputyPartyID As Integer = 573

        Dim SL_Personality As Integer = 197

        Dim LeaderID As Integer = 169
        Dim LeaderPartyID As Integer = 168

        Dim DeputyPersonality As Integer = 189

        Dim LeaderName As Integer = 184
        Dim LeaderParty As Integer = 185
        Dim RegimeCulture As Integer = 196
        Dim RegimeReligion As Integer = 376
        Dim RegimeType As Integer = 199
        Dim RegimeTradition As Integer = 198
        Dim RegimePrestige As Integer = 288

        ' Each lookup has two steps: CheckStringlistID maps a library name and a numbered entry to
        ' a string list id, and GetStringListByID turns that id into an index into
        ' game.Data.StringListObj, which the loops below use directly.
        Dim SL_RegimeIDs2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, SL_RegimeID, 0, 0))
        Dim SL_PartyIDs2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, SL_PartyID, 0, 0))
        Dim SL_LeaderIDs2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, SL_LeaderID, 0, 0))
        Dim SL_OrdIDs2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, SL_OrdID, 0, 0))
        Dim SL_PoliticalIDs2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, SL_DeputyOrdID, 0, 0))
        Dim SL_PoliticalIDL2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringListE, SL_DeputyNameID, 0, 0))
        Dim SL_PoliticalDPIDs2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringListE, SL_DeputyPartyID, 0, 0))
        Dim LeaderIDs2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(RParam_StringList, LeaderID, 0, 0))
        Dim LeaderPartyIDs2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(RParam_StringList, LeaderPartyID, 0, 0))
        Dim SL_List372 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(RParam_StringList, 372, 0, 0))
        Dim SL_List255 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(RParam_StringList, 255, 0, 0))
        Dim SL_Personalities2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(RParam_StringList, SL_Personality, 0, 0))
        Dim DeputyPersonalities2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(RParam_StringList, DeputyPersonality, 0, 0))
        Dim LeadersName2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(RParam_StringList, LeaderName, 0, 0))
        Dim LeadersParty2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(RParam_StringList, LeaderParty, 0, 0))
        Dim SL_CultureIDs2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", RegimeCulture, 0, 0))
        Dim SL_ReligionIDs2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", RegimeReligion, 0, 0))
        Dim SL_TypeIDs2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", RegimeType, 0, 0))
        Dim SL_TraditionIDs2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", RegimeTradition, 0, 0))
        Dim SL_PrestigeIDs2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", RegimePrestige, 0, 0))
        Dim SL_List292 As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, 292, 0, 0))
        Dim SL_List191 As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, 191, 0, 0))
        Dim SL_List260 As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, 260, 0, 0))
        Dim SL_List359 As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, 359, 0, 0))
        Dim SL_List261 As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, 261, 0, 0))
        Dim SL_List262 As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, 262, 0, 0))
        Dim SL_List263 As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, 263, 0, 0))
        Dim SL_List264 As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, 264, 0, 0))
        Dim SL_List265 As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, 265, 0, 0))
        Dim SL_List300 As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(RParam_StringList, 300, 0, 0))

        Dim id As Integer
        Dim id2 As Integer
        Dim rid As Integer
        Dim o As Integer
        Dim j As Integer
        Dim k As Integer
        Dim kid As Integer
        Dim code As String

        ' The loop walks from Length down to 0. When a row is removed, only the rows after it
        ' shift, and those have already been checked, so j stays valid and no row is skipped. The
        ' same downward pattern is used in every loop below.
        For j = game.Data.StringListObj(SL_List191).Length To 0 Step -1
            code = game.Data.StringListObj(SL_List191).Data(j, 9)
            ' Column 9 holds the tag, and the match is an exact, case-sensitive string comparison
            ' against "DSD".
            If code = "DSD" Then
                ' Column 0 holds this row's id. Val turns the text into a number, and text that
                ' does not start with a number gives 0, so such rows would match child rows whose
                ' key is also 0. For example, Data(j, 0) = "7" gives id = 7.
                id = Val(game.Data.StringListObj(SL_List191).Data(j, 0))

                ' Column 1 of list 261 links a row to its parent id in list 191, and one parent
                ' may own several rows here, so the whole list is scanned rather than stopping at
                ' the first match.
                For o = game.Data.StringListObj(SL_List261).Length To 0 Step -1
                    id2 = Val(game.Data.StringListObj(SL_List261).Data(o, 1))
                    If id2 = id Then
                        ' Column 0 of the matching 261 row is its own id (rid), which keys the
                        ' rows in lists 262 through 265 and 300. Continuing the example, a 261 row
                        ' "12","7" gives rid = 12, and every row in those lists whose column 0 is
                        ' 12 is deleted.
                        rid = Val(game.Data.StringListObj(SL_List261).Data(o, 0))

                        ' The child rows keyed by rid are deleted before the 261 row itself, so
                        ' rid is still read from a row that exists.
                        For k = game.Data.StringListObj(SL_List262).Length To 0 Step -1
                            kid = Val(game.Data.StringListObj(SL_List262).Data(k, 0))
                            If kid = rid Then
                                game.Data.StringListObj(SL_List262).RemoveRow(k)
                            End If
                        Next
                        For k = game.Data.StringListObj(SL_List263).Length To 0 Step -1
                            kid = Val(game.Data.StringListObj(SL_List263).Data(k, 0))
                            If kid = rid Then
                                game.Data.StringListObj(SL_List263).RemoveRow(k)
                            End If
                        Next
                        For k = game.Data.StringListObj(SL_List262).Length To 0 Step -1
                            kid = Val(game.Data.StringListObj(SL_List262).Data(k, 0))
                            If kid = rid Then
                                game.Data.StringListObj(SL_List262).RemoveRow(k)
                            End If
                        Next
                        For k = game.Data.StringListObj(SL_List264).Length To 0 Step -1
                            kid = Val(game.Data.StringListObj(SL_List264).Data(k, 0))
                            If kid = rid Then
                                game.Data.StringListObj(SL_List264).RemoveRow(k)
                            End If
                        Next
                        For k = game.Data.StringListObj(SL_List265).Length To 0 Step -1
                            kid = Val(game.Data.StringListObj(SL_List265).Data(k, 0))
                            If kid = rid Then
                                game.Data.StringListObj(SL_List265).RemoveRow(k)
                            End If
                        Next
                        For k = game.Data.StringListObj(SL_List300).Length To 0 Step -1
                            kid = Val(game.Data.StringListObj(SL_List300).Data(k, 0))
                            If kid = rid Then
                                game.Data.StringListObj(SL_List300).RemoveRow(k)
                            End If
                        Next

                        ' The 261 row is removed only after its child lists are cleared. Those
                        ' loops never touch list 261, so index o still points at the same row.
                        game.Data.StringListObj(SL_List261).RemoveRow(o)
                    End If
                Next

                ' Lists 260 and 359 are keyed directly by the parent id from list 191, not by rid,
                ' so they are cleared once per "DSD" row, after all of its 261 rows are gone.
                For k = game.Data.StringListObj(SL_List260).Length To 0 Step -1
                    kid = Val(game.Data.StringListObj(SL_List260).Data(k, 0))
                    If kid = id Then
                        game.Data.StringListObj(SL_List260).RemoveRow(k)
                    End If
                Next
                For k = game.Data.StringListObj(SL_List359).Length To 0 Step -1
                    kid = Val(game.Data.StringListObj(SL_List359).Data(k, 0))
                    If kid = id Then
                        game.Data.StringListObj(SL_List359).RemoveRow(k)
                    End If
                Next
                ' The parent row is removed last. Every dependent row has already been deleted
                ' using id, and because j is counted downward, the remaining rows below it are
                ' still checked in order.
                game.Data.StringListObj(SL_List191).RemoveRow(j)
            End If
        Next

    End Sub
End Class
