' Resolves a new-organisation decision event for the regime whose turn it is. The player's choice
' is read from the "CHOICE" key, and a value of 0 means the offer was declined. When a choice was
' made, its ResPts cost is evaluated and then discounted by how many rounds have passed since the
' last founding. A row for the organisation is appended, and the per-regime counters in the names
' table are updated. In every case the confirmation round is stamped, the event row is removed and
' an acknowledgement is shown over the vidcom helpers.
Imports System.Math
Partial Public Class EventRelatedClass

    'hardcoded decision functions are run here

    Public Sub ExecHardcodedDecision_NewOrg(ByVal storyId As Integer)

        Dim StorySection As String = "SE_Data"

        Dim costHigh, costLow, costRel, achance, pc As Integer
        Dim txt, termid, job, title, name, fullname As String

        Dim bstr As Integer = CheckStringlistID("SE_IO", 158)
        pc = game.Data.RegimeObj(game.Data.Turn).id


        Dim tableid_nfolog As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 191))
        Dim tableid_trainings As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 196))
        Dim tableid_names As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 210))
        Dim tableid_orggroupids As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 204))

        tableid_nfolog = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 191))
        tableid_trainings = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 196))


        ' vars for accessing relevant stringlists
        Dim tableid_cz As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 123))
        Dim tableid_cc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 148))
        Dim tableid_ccp As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 144))
        Dim tableidnfo As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 184))
        Dim tableid_new_orgs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 188))
        Dim eventtableid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79))
        Dim tableid_ce As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 169))
        Dim tableid_ctype As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StorySection, 168))


        'get the relevant character
        Dim relchar As Integer = Helper_GetCharacterId(pc, 8)
        Dim rstr As SimpleList
        rstr = New SimpleList

        name = game.Data.StringListObj(tableid_trainings).GetData(0, relchar, 2)
        title = game.Data.StringListObj(tableid_trainings).GetData(0, relchar, 3)
        termid = game.Data.StringListObj(tableid_trainings).GetData(0, relchar, 4)
        job = Helper_GetCharacterJobTitle(relchar, False, False)
        fullname = title & " " & termid


        ' get the relevant choice
        Dim choiceid As Integer = CInt(Val(CheckUDSKey("CHOICE")))
        Dim choice, fxstr As String
        Dim costchoice As Integer = 0
        If choiceid > 0 Then
            choice = game.Data.StringListObj(tableid_new_orgs).GetData(0, choiceid, 5)
            costchoice = 0

            ' An empty column-5 logic string leaves the cost at 0, so the organisation is founded
            ' for free.
            If choice.Length > 0 Then
                costchoice = CheckLogicStringStart(game.Data.StringListObj(tableid_ctype).ID, game.Data.StringListObj(tableid_ce).ID, choice)
            End If

            ' The discount grows by 3% for each round past lastNewOrgRound+1 and is capped at 80%.
            ' For example, with a stored round of 5, a current round of 12 and a base cost of 200:
            ' level becomes 6, n=(12-6)*3=18, and the cost is 200-Floor(36)=164. The cap is
            ' reached once the gap is 27 rounds or more.
            Dim level As Integer = CInt(Val(game.Data.StringListObj(tableid_names).GetData2(0, pc, 1, "lastNewOrgRound", 2)))
            If level < 1 Then level = 1
            Dim n As Integer
            If level > 0 Then
                level += 1
                If level < game.Data.Round Then
                    n = (game.Data.Round - level) * 3
                    If n > 80 Then n = 80
                    costchoice -= CInt(Math.Floor(costchoice * n / 100))
                End If
            End If

            game.Data.RegimeObj(game.Data.Turn).ResPts -= costchoice
            game.Data.StringListObj(tableidnfo).AddRow(game.Data.StringListObj(tableidnfo).Length)
            ' The new id is the highest value in column 0 plus one, and a negative result is
            ' clamped so the first id is 1. The row holds the id, the choice id, the regime id and
            ' two zero fields.
            Dim orgid As Integer = game.Data.StringListObj(tableidnfo).GetHighestValue(0, False)
            If orgid < 0 Then orgid = 0
            orgid += 1
            game.Data.StringListObj(tableidnfo).SetRowData(game.Data.StringListObj(tableidnfo).Length, orgid.ToString, choiceid.ToString, pc.ToString, 0.ToString, 0.ToString)
            ' This stored round is the basis for the discount the next time an organisation is
            ' founded.
            game.Data.StringListObj(tableid_names).SetData2(0, pc, 1, "lastNewOrgRound", 2, game.Data.Round)
            ' A negative stored count is clamped to 0 before the increment.
            Dim nfocount As Integer = CInt(Val(game.Data.StringListObj(tableid_names).GetData2(0, pc, 1, "orgcount", 2)))
            If nfocount < 0 Then nfocount = 0
            nfocount += 1
            game.Data.StringListObj(tableid_names).SetData2(0, pc, 1, "orgcount", 2, nfocount)
            ' The budget is recalculated only after the new organisation row and the counters are
            ' in place.
            Helper_AutoBudget()
        End If
        ' Stamped even when the offer was declined.
        game.Data.StringListObj(tableid_names).SetData2(0, pc, 1, "newOrgConfirm", 2, game.Data.Round)

        ' Finds the row whose column 11 equals storyId and removes it from the event table.
        Dim nfx As Integer = game.Data.StringListObj(eventtableid).FindRow(11, storyId)
        game.Data.StringListObj(eventtableid).RemoveRow(nfx)

        If choiceid > 0 Then
            txt = "Copy that!" & vbCrLf & vbCrLf
            txt = txt & "Orders have been issued to get this new organisation from the ground." & vbCrLf
            txt = txt & "Please be patient while personnel is being recruited and offices are being acquired."

        Else
            txt = "Yes sir, we'll get back to you at a more appropriate time. "
        End If

        ' The acknowledgement sound plays first, then the vidcom is set up for the same character,
        ' then the text is shown, and the buttons are added last.
        Call Helper_PlayWav_Acknowledged(relchar, False)
        Call Helper_Vidcom_Setup(relchar, False)
        Call Helper_Vidcom_Text(txt)
        helper_vidcom_buttons()
    End Sub

End Class
