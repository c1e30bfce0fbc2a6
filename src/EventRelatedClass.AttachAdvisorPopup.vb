' Builds a popup that lists the current regime's eligible leaders, each with an attach button,
' plus a cancel option. It scans the character string list for rows owned by the regime whose turn
' it is, skips excluded regime types, and collects and sorts the ids. It then lays out a portrait,
' name text and attach button per leader in a grid, and a cancel button below. The two buttons
' fire the library events looked up from SE_Present.
Option Strict Off
Option Explicit On

Imports Newtonsoft.Json
Imports System.Drawing
Imports System.Web

Partial Public Class EventRelatedClass


#Region "Drawing functions"

    Sub Hardcoded_Gui_Attach_Popup(ByVal feedback As Integer)
        Dim regimeid As Integer
        Dim regime_typeid As Integer
        Dim provinceowner As Integer
        Dim sd As String = "SE_Data"

        Dim listid_characters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sd, 196, 0, 0))
        Dim listid_contacts As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sd, 204, 0, 0))
        Dim listid_regimes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sd, 197, 0, 0))
        Dim listid_provinces As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sd, 199, 0, 0))
        Dim listid_mapmodes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sd, 198, 0, 0))
        Dim listid_list203 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sd, 203, 0, 0))
        Dim listid_list258 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sd, 258, 0, 0))

        Dim se_io_listid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim se_present_listid As Integer = CheckStringlistID("SE_Present", 165, 0, 0)

        Dim backgroundcolor As IO_ColNr = IO_ColNr.White
        Dim portraitpic As Integer = game.Data.FindEventPic("", 1, "SE_Present")
        ' The CHOICE value is read from the UDS key and stored again as a hidden field, so the
        ' event a button fires receives the same choice together with DECISION 12.
        Dim choiceid As Integer = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))
        Dim i As Integer
        Dim regimeid2 As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim turn2 As Integer = game.Data.Turn
        Dim dot As Integer
        Dim st As String

        SetUDSKey("POPUP", 1)
        SetUDSKey("BACKUPSKIP", 1)
        IO_AddClear()
        IO_AddHidden("CHOICE", choiceid)
        IO_AddHidden("DECISION", 12)

        Dim eventid_cancel As Integer = CheckGetEventByLib("SE_Present", 546, 0, 0)
        Dim eventid_attach As Integer = CheckGetEventByLib("SE_Present", 547, 0, 0)

        Dim charid As Integer
        Dim startx As Integer

        Dim xl As Integer = 50
        Dim y As Integer = 50

        Dim sortlist1 As New SimpleList

        ' Column 5 holds the owning regime id and is compared with the regime whose turn it is.
        ' Column 6 holds the type tested below. Column 0 is the character id that gets collected.
        For i = 0 To game.Data.StringListObj(listid_characters).Length
            charid = CInt(Val(game.Data.StringListObj(listid_characters).Data(i, 5)))
            If charid = regimeid2 Then
                regime_typeid = CInt(Val(game.Data.StringListObj(listid_characters).Data(i, 6)))
                'Skip regime type 1, 6, 8, but also anything else <1 or >10.
                If regime_typeid = 1 Or regime_typeid = 6 Or regime_typeid = 8 Or regime_typeid < 1 Or regime_typeid > 10 Then GoTo skipper
                provinceowner = CInt(Val(game.Data.StringListObj(listid_characters).Data(i, 0)))
                sortlist1.Add(provinceowner, 0, 0, 0, 0, 0, 0, True, False)
            End If
skipper:
        Next

        sortlist1.Sort()

        y = 50
        st = "Sir," & vbCrLf & vbCrLf
        st &= "Please select the leader you want to attach the advisor too."
        IO_AddText(st, xl, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 60

        y += 20

        startx = xl

        ' Each leader takes a 380-pixel-wide cell. With xl starting at 50, cells sit at 50, 430
        ' and 810. The next step, 1190, exceeds 900, so xl resets to 50 and y drops by 110, giving
        ' three leaders per row.
        For i = 0 To sortlist1.Counter
            provinceowner = sortlist1.Id(i)
            Dim firstname, nickname, surname, title As String
            ' GetData(0, id, col) finds the row whose column 0 equals the id and returns the given
            ' column, so names come from the same row the id was read from.
            firstname = game.Data.StringListObj(listid_characters).GetData(0, provinceowner, 2)
            nickname = game.Data.StringListObj(listid_characters).GetData(0, provinceowner, 3)
            surname = game.Data.StringListObj(listid_characters).GetData(0, provinceowner, 4)
            title = Helper_GetCharacterJobTitle(provinceowner, False, False)
            regimeid = CInt(Val(game.Data.StringListObj(listid_characters).GetData(0, provinceowner, 12)))
            Helper_AddPortraitUdsCode(provinceowner, xl, y, 71, 100, regimeid2, 0, "", -1, -1, False, "", "", 0, 0)

            st = ""
            If firstname.Length > 0 Then st &= firstname & " "
            ' Only the first letter of the nickname is used. For example, first name "Anna",
            ' nickname "Red", surname "Vos" and title "General" give "Anna R. Vos, General". An
            ' empty first name is left out entirely.
            st = st & Left(nickname, 1) & ". " & surname
            st = st & ", " + title
            dot = IO_AddTextAndReturnHeight(st, xl + 80, y, 250, IO_ColNr.Black, IO_FontNr.Small)
            ' The button's TARGETCHARID value carries this leader's id to the attach event. It is
            ' placed just below the name text, using the height that IO_AddTextAndReturnHeight
            ' returned.
            IO_AddButton("ATTACH", xl + 80, y + dot + 4, 150, "TARGETCHARID", provinceowner, 0, "Click to attach advisor to this leader", eventid_attach, 0)
            xl += 380
            If xl > 900 Then xl = startx : y += 110
        Next
        ' xl is greater than 300 only when the current row already holds a cell. In that case the
        ' cancel text starts on a new row; right after a wrap, xl is back at 50, so no blank row
        ' is added.
        If xl > 300 Then xl = startx : y += 110
        st = "Or cancel attaching the advisor."
        IO_AddText(st, xl, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 30
        ' The cancel button sends CHARID 1 to the cancel event.
        IO_AddButton("CANCEL", xl, y, 150, "CHARID", 1, 0, "Click to cancel chosing a leader to attach our advisor too", eventid_cancel, 0)

    End Sub

#End Region

End Class
