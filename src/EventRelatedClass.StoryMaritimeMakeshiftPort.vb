' Builds a dialog in which a maritime trade house, chosen by instance1id, offers the regime whose
' turn it is a makeshift port near one zone. It first resolves string-list handles, then reads the
' house name, meeting zone, leader, the regime's credits and a panel number from those lists. Next
' it collects candidate hexes around the zone and, for each one, adds a 250-credit button, its
' coordinates as hidden values and a description line. A postpone button and closing text follow.
' Every element is placed vertically by the running total_already_added, which must grow by each
' element's returned height so that nothing overlaps.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' storyId and instance1id are written back as hidden values, and instance1id is also the row
    ''' key for the trade-house lookups below.
    ''' </summary>
    Public Sub ExecHardcodedStory_TradeContractMaritime_MakeshiftPort(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        '**********************************************************************************
        '* MTH offers to sign a Makeshift Port Trade Contract ******************************
        '**********************************************************************************
        Dim dataLib As String = "SE_Data"
        Dim targetLoc As Integer 'Target Location
        Dim techListID As Integer
        Dim libid As Integer, lib2id As Integer
        Dim rel As Integer
        Dim hextis As CoordList
        Dim tmp1 As Integer, tmp2 As Integer
        Dim tmp3 As Integer, tmp4 As Integer
        Dim tmp5 As Integer, tmp6 As Integer
        Dim tmp7 As Integer, tmp8 As Integer
        Dim text As String, hexInfoText As String
        Dim buttonText As String
        Dim mthName As String
        Dim popName As String
        Dim i As Integer
        Dim locZone As Integer, zoneName As String, clanName As String
        Dim orientationPanelNr As Integer
        Dim lColor As Integer
        Dim zoneListId As Integer
        Dim leaderListId As Integer, leaderList2Id As Integer
        Dim creditListId As Integer
        Dim mthLeaderListId As Integer, portMeetingListId As Integer
        Dim land As Integer, land1 As Integer, land2 As Integer
        Dim reg As Integer
        Dim eventId As Integer
        Dim total_already_added As Integer
        'Variables for this story
        Dim popID As Integer
        Dim mthMeetingID As Integer
        Dim playerCredits As Integer
        '************************
        '* Initialize Variables *
        '************************
        targetLoc = CheckStringlistID("SE_IO", 158, 0, 0)
        ' rel is the id of the regime whose turn it is; it keys the port-meeting, credit and
        ' leader lookups.
        rel = game.Data.RegimeObj(game.Data.Turn).id
        '***************************************
        '* Translate variables into
        '* usable form (RELATIVE VARIABLES)
        '***************************************
        land = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 191, 0, 0))
        land1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 196, 0, 0))
        land2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 204, 0, 0))
        land = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 191, 0, 0))
        land1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 196, 0, 0))
        zoneListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        reg = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 148, 0, 0))
        techListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 144, 0, 0))
        leaderListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 184, 0, 0))
        leaderList2Id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 185, 0, 0))
        tmp5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 189, 0, 0))
        tmp3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 188, 0, 0))
        tmp1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 187, 0, 0))
        tmp2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 190, 0, 0))
        tmp1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 187, 0, 0))
        tmp2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 190, 0, 0))
        tmp6 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 236, 0, 0))
        tmp4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 238, 0, 0))
        tmp7 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 169, 0, 0))
        tmp8 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 168, 0, 0))
        creditListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 210, 0, 0))
        lib2id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        libid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        mthLeaderListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        portMeetingListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        lColor = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))

        '****************************************
        '* Translate NON-player input variables
        '***************************************
        mthName = game.Data.StringListObj(libid).GetData(0, instance1id, 3)
        ' CInt(Val(...)) turns a non-numeric cell into 0, so a missing meeting gives zone 0.
        locZone = CInt(Val(game.Data.StringListObj(portMeetingListId).GetData3(0, instance1id, 1, rel, 2, "portMeeting", 3)))
        zoneName = game.Data.StringListObj(zoneListId).GetData(0, locZone, 7)
        mthMeetingID = CInt(Val(game.Data.StringListObj(mthLeaderListId).GetData2(0, instance1id, 1, "leader", 2)))
        clanName = Helper_GetCharacterName(mthMeetingID)
        ' The credit count read here decides later whether each port button is active.
        playerCredits = CInt(Val(game.Data.StringListObj(creditListId).GetData2(0, rel, 1, "credits", 2)))
        orientationPanelNr = -1
        popID = 1
        ' If the first leader lookup gives less than 1, a second lookup with another key is tried.
        orientationPanelNr = CInt(Val(game.Data.StringListObj(leaderListId).GetData2(1, 1, 2, rel, 0)))
        If orientationPanelNr < 1 Then
            orientationPanelNr = CInt(Val(game.Data.StringListObj(leaderListId).GetData2(1, 32, 2, rel, 0)))
        End If
        popName = game.Data.StringListObj(tmp3).GetData(0, popID, 1)
        '**************************
        '* Starts story execution
        '*************************
        '********************
        '* Hidden Variables
        '********************
        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)
        ' Helper_TextIntro returns the height it used; later elements are stacked below it by
        ' adding their heights to this total.
        total_already_added = Helper_TextIntro(zoneName + " Transport Contract with MTH", 7, orientationPanelNr, 0)
        text = ""
        text += "Sir," + vbNewLine + vbNewLine
        text += "We have started negotiations with" + vbNewLine
        text += mthName + " Maritime Trade House (MTH)." + vbNewLine
        text += "Their Clan Elder's name is " + clanName + "." + vbNewLine
        text += "We want them to build a makeshift port somehwere on a coastal hex around  '" + zoneName + "'." + vbNewLine
        text += "Viable hexes are those you control, that have no ports and that have logistical points leaving or entering. The following hexes are proposed by the MTH:"
        total_already_added += 20
        ' The text height is added between two 20-unit gaps, so the hex list starts below the
        ' whole introduction.
        total_already_added += IO_AddTextAndReturnHeight(text, 0, total_already_added, 800, IO_ColNr.Black, IO_FontNr.Regular)
        total_already_added += 20
        '*******************************
        '* Initializes Other Variables
        '*******************************
        eventId = CheckGetEventByLib("SE_Present", 517, 0, 0)
        '********************************************
        '* SELECTS DESIRED TARGET HEXES
        '********************************************
        hextis = Maritime_Ports_MakeShift_Around_Sea(locZone)
        ' The index of the "Zones" library variable is looked up once and then read on each
        ' candidate hex to find its zone.
        Dim makeShiftLibID As Integer = game.Data.FindLibVar("Zones", dataLib)
        For i = 0 To hextis.counter
            ' The tooltip ends with a MAP tag that carries the hex coordinates.
            buttonText = "Click to select " & hextis.coord(i).x.ToString & "," & hextis.coord(i).y.ToString & " as the target hex for the Transport Contract." & "<MAP," & hextis.coord(i).x.ToString & "," & hextis.coord(i).y.ToString & ",5,0>"
            hexInfoText = ""
            ' The zone name is read first and then replaced when the zone is under 1. A hex with
            ' zone 0 shows "(Zone: None".
            Dim eligibleLocZone As Integer = game.Data.MapObj(0).HexObj(hextis.coord(i).x, hextis.coord(i).y).GetHexLibVarValue(makeShiftLibID)
            hexInfoText = "(Zone: " + game.Data.StringListObj(zoneListId).GetData(0, eligibleLocZone, 7)
            If eligibleLocZone < 1 Then
                hexInfoText = "(Zone: None"
            End If
            ' A Regime of -1 means the hex has no owner, so the owner part is left out.
            If game.Data.MapObj(0).HexObj(hextis.coord(i).x, hextis.coord(i).y).Regime > -1 Then
                hexInfoText += ", Owner: " + game.Data.RegimeObj(game.Data.MapObj(0).HexObj(hextis.coord(i).x, hextis.coord(i).y).Regime).Name
            End If
            hexInfoText += ")"
            ' Hexes whose MaxRecon is under 1 get a trailing asterisk after the closing bracket.
            If game.Data.MapObj(0).HexObj(hextis.coord(i).x, hextis.coord(i).y).MaxRecon < 1 Then
                hexInfoText += "*"
            End If
            ' A hex with a location gets its name only when it has no port. A hex with a port, or
            ' with no location, is shown by its coordinates alone.
            If game.Data.MapObj(0).HexObj(hextis.coord(i).x, hextis.coord(i).y).Location > -1 Then
                If Maritime_Ports_Hex_Has_Port(hextis.coord(i).x, hextis.coord(i).y) = True Then
                    text = "Makeshift Port in " + hextis.coord(i).x.ToString + "," + hextis.coord(i).y.ToString + "."
                Else
                    text = "Makeshift Port in " + game.Data.LocObj(game.Data.MapObj(0).HexObj(hextis.coord(i).x, hextis.coord(i).y).Location).Name + "(" + hextis.coord(i).x.ToString + "," + hextis.coord(i).y.ToString + ")."
                End If
            Else
                text = "Makeshift Port in " + hextis.coord(i).x.ToString + "," + hextis.coord(i).y.ToString + "."
            End If
            text += hexInfoText
            ' When credits are 250 or more, the button fires eventId. When they are lower, it is
            ' added with the flag set to 1, a shortfall tooltip and event -1, so a player with 249
            ' credits still sees every hex.
            If playerCredits >= 250 Then
                ' The button value is i + 1, which matches the PORTX/PORTY key suffix. The first
                ' hex (i = 0) sends PORT value 1 and stores PORTX1 and PORTY1.
                IO_AddButton("250 Cr", 0, total_already_added, 200, "PORT", i + 1, 0, buttonText, eventId, 0)
            Else
                IO_AddButton("250 Cr", 0, total_already_added, 200, "PORT", i + 1, 1, "You do not have sufficient Credits to sign this contract", -1, 0)
            End If
            IO_AddHidden("PORTX" + (i + 1).ToString, hextis.coord(i).x)
            IO_AddHidden("PORTY" + (i + 1).ToString, hextis.coord(i).y)
            ' The description starts at x 204, just right of the 200-wide button, and sits 3 units
            ' lower. The row then grows by the text height plus 45.
            total_already_added += IO_AddText(text, 204, total_already_added + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            total_already_added += 45
        Next
        ' This extra gap separates the hex list from the postpone option.
        total_already_added += 45
        '********************************************
        '* Outcomes
        '********************************************
        '* RefuseText
        IO_AddHidden("DECISION_TYPE", 3)
        ' LATERPLEASE with value 1 is the only choice that does not depend on the credit count.
        IO_AddButton("POSTPONE", 0, total_already_added, 160, "LATERPLEASE", 1, 0, "Tell them we have no interest right now.", eventId, 0)
        total_already_added += IO_AddText("Let's cancel this negotiations for now and get back to them at a later time.", 164, total_already_added + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        total_already_added += 50
        '**********************
        '* Ends story execution
        '**********************
        text = Helper_TextExtro(1, orientationPanelNr)
        IO_AddText(text, 0, total_already_added, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub


End Class
