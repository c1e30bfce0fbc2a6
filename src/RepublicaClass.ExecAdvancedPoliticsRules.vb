' Runs a regime's advanced politics step. At the start of that regime's own turn it resets the
' per-round political data, then reads any pending voting-system change stored for the regime and
' passes it to ExecPoliticalSystemChangeFx. A pending change is cleared after being applied, and
' with none pending the same routine is still called with zeros.
Partial Public Class RepublicaClass

#Region "Politics"


#Region "Advanced Rules"


    Public Sub ExecAdvancedPoliticsRules(useRegNr As Integer)

        Dim useDataSrg As String = "SE_Data"
        Dim useConstSrg As String = "SE_Politics"

        ' The regime index is turned into its ID; the string-list lookups and the per-round setup
        ' use the ID, while the change routine receives the index.
        Dim useRegID As Integer = game.Data.RegimeObj(useRegNr).ID
        Dim iPlayer As Integer = useRegID

        ' And does not short-circuit, so all three tests are evaluated; the setup runs only once a
        ' round has begun and the processed regime is the one whose turn it is.
        If game.Data.Round > 0 And game.Data.Turn > -1 And useRegNr = game.Data.Turn Then 'at turnStart
            MakePoliticsDSD_Virtus(iPlayer) 'initialize for beginning of round.
            MakePoliticsDSD_Apparatchik(iPlayer)
            MakePoliticsDSD_Momentum_Imperfection(iPlayer)
        End If

        'ideal stringlists first
        Dim iStrList_Plebiscite As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(useDataSrg, 200, 0, 0))
        Dim iStrList_Priorities As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(useDataSrg, 143, 0, 0))
        Dim iStrList_PoliticalSystem As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(useDataSrg, 210, 0, 0))
        Dim iStrList_ElectionYear As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(useDataSrg, 306, 0, 0))
        Dim iStrList_Strength As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(useConstSrg, 572, 0, 0))
        Dim iStrList_Support As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(useConstSrg, 573, 0, 0))
        Dim iStrList_Culture As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(useDataSrg, 169, 0, 0))
        Dim iStrList_EventsFired As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(useDataSrg, 168, 0, 0))
        Dim iStrList_PartyAlign As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Random", 86, 0, 0))

        'variables
        Dim votingChange As Integer
        Dim votingChangeValue As Integer
        Dim wasForced As Boolean
        With game.Data.StringListObj(iStrList_PoliticalSystem)
            ' Val yields 0 for non-numeric text, which the check below treats as no pending
            ' change.
            votingChange = Val(.GetData2(0, iPlayer, 1, "voteChangeType", 2))
            votingChangeValue = Val(.GetData2(0, iPlayer, 1, "voteChangeValue", 2))
        End With

        ' For example, a stored type of 2 with value 5 is applied once, and both fields are then
        ' reset to 0, so the next call takes the else branch.
        If votingChange > 0 Then
            Call ExecPoliticalSystemChangeFx(useRegNr, votingChange, votingChangeValue, wasForced)

            With game.Data.StringListObj(iStrList_PoliticalSystem)
                .SetData2(0, iPlayer, 1, "voteChangeType", 2, 0, False)
                .SetData2(0, iPlayer, 1, "voteChangeValue", 2, 0, False)
            End With
        Else
            Call ExecPoliticalSystemChangeFx(useRegNr, 0, 0, wasForced)
        End If

    End Sub


#End Region
#End Region
End Class
