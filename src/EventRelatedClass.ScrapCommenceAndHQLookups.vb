' Carries out soldier scrapping ordered from the GUI: either a chosen quantity of one SF in one
' unit, or every matching SF across a group of units. Both entry points read their parameters from
' UDS keys. They pick the speaking character through GetSHQ, GetOHQ and Helper_GetCharacterId, and
' pass each SF to Helper_ScrapTroops. That helper cuts the unit's supply stock in proportion to
' the scrapped share and adds the recovered items. It routes the items to the zone location or
' back to an SHQ, sends released population to the zone or to a Free Folk hex, and then shrinks or
' removes the SF and possibly the unit. Items come back through a ByRef list and population
' through a ByRef counter, which the callers turn into a vidcom report.
Option Explicit On
Imports Newtonsoft.Json
Imports Interops = System.Runtime.InteropServices

Partial Public Class EventRelatedClass
    Inherits Object

#Region "Soldiers_Scrap_Events"

#Region "Soldiers_Scrap_Events_OneUnit"

    ''' <summary>
    ''' Scraps the QTY given in the UDS keys from SF SFNR in unit UNR, then shows the outcome as a
    ''' vidcom message from the unit's SHQ character or a fallback character.
    ''' </summary>
    Public Sub Hardcoded_Gui_Scrap_Commence(ByVal feedback As Integer)

        Dim IO_NameSpace As String
        Dim SE_NameSpace As String
        Dim Code As String
        Dim Eme As String

        SE_NameSpace = "SE_Data"

        Dim LOCAL_ITEMLISTS As List(Of List(Of Integer))


        Dim TV1 As Integer
        Dim TV2 As Integer
        Dim TV3 As Integer
        Dim TV4 As Integer
        Dim TV5 As Integer

        Dim Varnr As Integer
        Dim VarNr2 As Integer
        Dim Loc As Integer
        Dim Ort As Integer
        Dim Siz As Integer
        Dim Temp As Integer
        Dim TempStr As String
        Dim T As Integer

        Dim Popup As Boolean
        Dim Headline As String = ""
        Dim Maintext As String = ""

        Dim SFnr As Integer
        Dim SFT As Integer
        Dim SFQty As Integer
        Dim SFold As Integer
        Dim SFnew As Integer
        Dim Choice As Integer
        Dim PrevChoice As Integer
        Dim Hit As Integer
        Dim ID As Integer
        Dim SFHQ As Integer
        Dim SFpeople As Integer

        Dim Item As Integer
        Dim StrTemp As String
        Dim ValTemp As Integer
        Dim CharID As Integer
        Dim CharIDOHQ As Integer
        Dim Scrap As Integer
        Dim scrapvoice As String
        Dim Marker As Integer

        Dim OHQ As Integer
        Dim SHQ As Integer
        Dim OHQID As Integer
        Dim SHQID As Integer

        Dim OL As SimpleList
        Dim IL As SimpleList
        Dim REMAININGSFQTY As SFREMAINING()


        Dim ZONE_NR As Integer = -1
        Dim Free_Folk_Only As Boolean
        Dim Vidnr As Integer
        Dim nr As Integer
        Dim Regnr As Integer

        Dim LoopT As Integer
        Dim X As Integer
        Dim Y As Integer
        Dim TheSFID As Integer
        Dim SFRemainingV As Integer
        Dim RecallSF As Integer
        Dim RecallQty As Integer
        Dim LoopSF As Integer

        Dim Temps As Integer
        Dim StringIDList As Integer

        ' Each CheckStringlistID call finds a library string list by namespace and number, and
        ' GetStringListByID maps it to an index into game.Data.StringListObj; TV3 later supplies
        ' item names and Loc receives the event context.
        StringIDList = CheckStringlistID("SE_IO", 158, 0, 0)
        Vidnr = CheckStringlistID("SE_Present", 165, 0, 0)
        Code = game.HandyFunctionsObj.GetStringListByID(Vidnr)
        ' look up indicated variables to see if present
        IO_NameSpace = SE_NameSpace
        Eme = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 123, 0, 0))
        Temps = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 160, 0, 0))
        TV1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_NameSpace, 148, 0, 0))
        TV2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_NameSpace, 144, 0, 0))
        TV3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_NameSpace, 149, 0, 0))
        TV4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_NameSpace, 166, 0, 0))
        TV5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_NameSpace, 225, 0, 0))
        Temp = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 228, 0, 0))
        T = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 228, 0, 0))
        Temp = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 236, 0, 0))
        VarNr2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 238, 0, 0))
        Varnr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 237, 0, 0))
        Loc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 169, 0, 0))
        Ort = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 168, 0, 0))
        'SETREGIMEID need this in here as well not just popup!!!!!

        Regnr = game.Data.RegimeObj(game.Data.Turn).id
        ' The regime on turn is stored as both owner and target, with the current round, in the
        ' keyed rows of the Loc list, value in column 1.
        game.Data.StringListObj(Loc).SetData(0, "REGID", 1, Regnr, True) 'Owner of Event
        game.Data.StringListObj(Loc).SetData(0, "REGIMEID", 1, Regnr, True) 'Target of Event
        game.Data.StringListObj(Loc).SetData(0, "ROUND", 1, game.Data.Round, True)
        ' Parameters arrive as UDS strings and go through Val, so a missing or non-numeric key
        ' yields 0.
        SFnr = Val(CheckUDSKey("SFNR", "", 0, 0))
        Hit = Val(CheckUDSKey("UNR", "", 0, 0))
        Scrap = Val(CheckUDSKey("QTY", "", 0, 0))
        Choice = Val(CheckUDSKey("CHOICE", "", 0, 0))
        PrevChoice = Val(CheckUDSKey("PREVCHOICE", "", 0, 0))
        ' A choice below 1 falls back to the previous choice when a positive one was stored.
        If Choice < 1 And PrevChoice > 0 Then Choice = PrevChoice
        ' check whether necessary variables are available and perform intronr
        Vidnr = CheckGetEventByLib("SE_Present", 582, 0, 0)
        nr = CheckGetEventByLib("SE_Present", 581, 0, 0)
        SetUDSKey("POPUP", 1)

        Dim L_unit_item_list As New SimpleList

        ' X is the SF quantity to scrap and Y the unit count shown in the report, fixed at 1 here;
        ' SFT is read now, while the SF still exists, because Helper_ScrapTroops may remove it.
        X = Scrap
        SFT = game.Data.SFObj(SFnr).Type
        ' The HQ comes from GetSHQ, meaning the unit itself, its HQ or its HQ's HQ;
        ' Helper_GetCharacterId is tried with 4 and that HQ's historical ID, then with 8 and no ID
        ' when the first attempt yields -1.
        OHQ = GetSHQ(Hit)
        Y = 1

        CharIDOHQ = -1
        If OHQ > -1 Then
            CharIDOHQ = Helper_GetCharacterId(Regnr, 4, game.Data.HistoricalUnitObj(game.Data.UnitObj(OHQ).Historical).ID, -1, -1)
        End If

        If CharIDOHQ = -1 Then
            CharIDOHQ = Helper_GetCharacterId(Regnr, 8, -1, -1, -1)
        End If

        ' The figure shown is SF quantity times the type's Ratio, e.g. scrapping 3 of a type with
        ' Ratio 100 reports 300.
        Maintext = "We scrapped " & X * game.Data.SFTypeObj(SFT).Ratio & " " & game.Data.SFTypeObj(SFT).Name & " in " & Y.ToString & " Units." & vbCrLf


        ' All game-state changes happen here; Marker starts at 0 and receives the released
        ' population, and L_unit_item_list receives every item amount the helper moved.
        Helper_ScrapTroops(SFnr, Hit, Scrap, scrapvoice, Marker, L_unit_item_list)

        ' Entries of zero or less are dropped so the report lists only items actually obtained.
        L_unit_item_list.removeWeight0orLower()

        ' Entries are joined with commas, with " and " before the last one, e.g. three entries
        ' give "5 A, 2 B and 7 C"; each name is column 1 of the TV3 row keyed by item id.
        If L_unit_item_list.Counter > -1 Then
            Maintext = Maintext & "Scrapping gave the following Items: "
            For i As Integer = 0 To L_unit_item_list.Counter
                StrTemp = game.Data.StringListObj(TV3).GetData(0, L_unit_item_list.Id(i), 1)
                If L_unit_item_list.Counter = i And i > 0 Then
                    Maintext = Maintext & " and "
                End If
                If L_unit_item_list.Counter <> i And i > 0 Then
                    Maintext = Maintext & ", "
                End If
                Maintext = Maintext & L_unit_item_list.Weight(i).ToString & " " & StrTemp
            Next
            Maintext = Maintext & "." & vbCrLf
            Maintext = Maintext & "Note that these Items are given to Zone inventory unless the Troops scrapped were in a SHQ." & vbCrLf
            Maintext = Maintext & "Note that if the Scrapping takes place outside a Zone the Items are LOST and the men will join the Free Folk." & vbCrLf
        End If

        ' Marker is printed followed by a literal 00, so a Marker of 4 reads as 400 Population.
        If Marker > 0 Then Maintext = Maintext & Marker.ToString & "00 Population has been returned to Zone(s) or to Free Folk."


        ' The IO list is cleared and a hidden CLOSEPOPUP value is added before the acknowledgment
        ' sound, vidcom setup, text and buttons are issued for the chosen character.
        IO_AddClear()
        IO_AddHidden("CLOSEPOPUP", 1)

        Helper_PlayWav_Acknowledged(CharIDOHQ, False)
        Helper_Vidcom_Setup(CharIDOHQ, False)
        Helper_Vidcom_Text(Maintext, False)
        helper_vidcom_buttons(Nothing, False)

    End Sub


    ''' <summary>
    ''' Returns unr when its historical type is OHQ, else its direct HQ when that HQ's historical
    ''' type is OHQ, else -1; only one level above the unit is checked, and a unit without a
    ''' historical record gives -1 even when its HQ is an OHQ.
    ''' </summary>
    Public Function GetOHQ(unr As Integer) As Integer
        If game.Data.UnitObj(unr).Historical > -1 Then

            If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).Type = tHistUnitType.OHQ Then
                Return unr
            ElseIf game.Data.UnitObj(unr).HQ > -1 Then
                If game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Historical > -1 Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Historical).Type = tHistUnitType.OHQ Then
                        Return game.Data.UnitObj(unr).HQ
                    End If
                End If

            End If

        End If
        Return -1
    End Function

    ''' <summary>
    ''' Checks the unit, then its HQ, then its HQ's HQ, returning the first one whose historical
    ''' type matches, or -1; as in GetOHQ, a unit with no historical record ends the search at once.
    ''' </summary>
    Public Function GetSHQ(ByVal unr As Integer) As Integer

        If game.Data.UnitObj(unr).Historical > -1 Then

            If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).Type = tHistUnitType.SHQ Then
                Return unr
            ElseIf game.Data.UnitObj(unr).HQ > -1 Then

                If game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Historical > -1 Then

                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Historical).Type = tHistUnitType.SHQ Then
                        Return game.Data.UnitObj(unr).HQ
                    ElseIf game.Data.UnitObj(game.Data.UnitObj(unr).HQ).HQ > -1 Then

                        If game.Data.UnitObj(game.Data.UnitObj(game.Data.UnitObj(unr).HQ).HQ).Historical > -1 Then

                            ' At the grandparent level the historical type is compared with the
                            ' value 8 rather than with tHistUnitType.SHQ.
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitObj(game.Data.UnitObj(unr).HQ).HQ).Historical).Type = 8 Then
                                Return game.Data.UnitObj(game.Data.UnitObj(unr).HQ).HQ
                            End If
                        End If
                    End If
                End If
            End If

        End If

        Return -1


    End Function

    ''' <summary>
    ''' Scraps curQty of SF sfNr in unit unr and routes what the troops leave behind. Supply stock
    ''' is cut by the scrapped share and recovered items are added to it; both then go to the zone
    ''' location or back into an SHQ, and are otherwise only reported. Released population goes to
    ''' the zone or to a nearby Free Folk hex. ref_IL and ref_pop are added to, not replaced, so
    ''' callers must pass initialised values.
    ''' </summary>
    Public Function Helper_ScrapTroops(ByVal sfNr As Integer, ByVal unr As Integer, ByVal curQty As Integer, ByRef ref_texty As String, ByRef ref_pop As Integer, ByRef ref_IL As SimpleList) As String
        Dim ZONE_NR As Integer
        Dim [NameSpace] As String

        Dim i As Integer
        Dim j As Integer
        Dim t As Integer
        Dim z As Integer
        Dim x As Integer
        Dim y As Integer
        Dim ItemList As SimpleList
        Dim textRes As String


        Dim r As Integer
        Dim b As Integer

        Dim Regnr As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim SFT As Integer


        Dim TV1 As Integer
        Dim TV2 As Integer
        Dim TV3 As Integer
        Dim TV4 As Integer
        Dim TV5 As Integer

        Dim Varnr As Integer
        Dim VarNr2 As Integer
        Dim Loc As Integer
        Dim Ort As Integer
        Dim Siz As Integer
        Dim Eme As Integer
        Dim Temps As Integer

        Dim easytempint As Integer
        Dim tempint As Integer
        Dim tempSF As Integer


        Dim Item As Integer
        Dim CharID As Integer
        Dim CharIDUnnr As Integer


        ' The string lists are resolved by the same numbers as in the GUI methods; Eme holds a
        ' per-zone location ID and Temps holds the per-zone city, pop and freefolk columns used
        ' below.
        [NameSpace] = "SE_Data"
        Eme = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 123, 0, 0))
        Temps = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 160, 0, 0))
        TV1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 148, 0, 0))
        TV2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 144, 0, 0))
        TV3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 149, 0, 0))
        TV4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 166, 0, 0))
        TV5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 225, 0, 0))
        Varnr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 228, 0, 0))
        Varnr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 228, 0, 0))
        VarNr2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 236, 0, 0))
        Loc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 238, 0, 0))
        Siz = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 237, 0, 0))
        Ort = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 169, 0, 0))
        Varnr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([NameSpace], 168, 0, 0))
        SFT = game.Data.SFObj(sfNr).Type

        ' y and z are the unit's hex X and Y, used for the zone lookup and the Free Folk search.
        y = game.Data.UnitObj(unr).X
        z = game.Data.UnitObj(unr).Y

        Dim FREEFOLKVAR As Integer
        Dim ZONE_POPV As Integer
        Dim ZONE_POP As Integer
        Dim ZONE_COUNTRY As Integer
        Dim COUNTRYREGNR As Integer
        Dim ZONE_XYSTRING As String
        Dim COUNTRY_ZONESTRING As String
        Dim COUNTRY_FREEFOLKSTRING As String

        Dim direction As Integer
        Dim direction2 As Integer
        Dim x1 As Integer
        Dim y1 As Integer
        Dim popmove As Integer
        Dim maxmove As Integer
        Dim BestHex As Coordinate
        Dim REGIMEBESTHEX As Coordinate
        Dim HEX As Coordinate

        Dim ZONENRVAR As Integer
        Dim MAXPOP As Integer
        Dim CITY_VAR As Integer
        Dim TargetLocV As Integer
        Dim TargetLoc As Integer

        ' The zone number is a hex library variable of the unit's hex; 0 or less means no zone,
        ' which leaves ZONE_COUNTRY and ZONE_POP at 0 and TargetLoc at -1.
        FREEFOLKVAR = game.Data.FindLibVar("freeFolk", "SE_Data")
        ZONENRVAR = game.Data.FindLibVar("zones", "SE_Data")
        ZONE_NR = game.Data.MapObj(0).HexObj(y, z).GetHexLibVarValue(ZONENRVAR)

        ZONE_POP = 0
        ZONE_COUNTRY = 0
        TargetLoc = -1
        If ZONE_NR > 0 Then

            ' ZONE_COUNTRY is column 2 of the Temps row whose column 0 is the zone and whose
            ' column 1 is city; ZONE_POP is column 6 of the zone's Eme row and is resolved as a
            ' location ID into TargetLoc when positive.
            ZONE_COUNTRY = Val(game.Data.StringListObj(Temps).GetData2(0, ZONE_NR, 1, "city", 2))
            ZONE_POP = Val(game.Data.StringListObj(Eme).GetData(0, ZONE_NR, 6))

            If ZONE_POP > 0 Then TargetLoc = game.HandyFunctionsObj.GetLocationByID(ZONE_POP)
        End If


        ' troopsscrapped lists type and quantity for every SF in the unit (SFCount is the last
        ' index), while ItemList holds only the scrapped part; both are built before the SF is
        ' reduced at the end.
        ItemList = New SimpleList
        Dim troopsscrapped As New SimpleList
        For i = 0 To game.Data.UnitObj(unr).SFCount
            tempSF = game.Data.UnitObj(unr).SFList(i)
            troopsscrapped.Add(game.Data.SFObj(tempSF).Type, game.Data.SFObj(tempSF).Qty, 0, 0, 0, 0, 0, True, False)
        Next

        ItemList.Add(SFT, curQty, 0, 0, 0, 0, 0, True, False)

        Dim items As SimpleList
        Dim resSupList As SimpleList
        Dim totalSupList As SimpleList
        ' items are what the scrapped troops yield; resSupList and totalSupList are the supply
        ' needs of the scrapped part and of the whole unit, and their ratio decides how much stock
        ' leaves with the troops.
        items = Helper_ItemList_ForSFTypeList(ItemList, False, 1.0F, -1)
        resSupList = Helper_SupplyItemList_ForSFTypeList(ItemList)
        totalSupList = Helper_SupplyItemList_ForSFTypeList(troopsscrapped)

        Dim popresult As Integer
        popresult = 0
        Dim totalSF As Integer = 0
        ' A unit whose own historical type is SHQ keeps its stock: no share is removed, and
        ' recovered items go back into it.
        Dim isSHQ As Boolean = False
        If game.Data.UnitObj(unr).Historical > -1 Then
            If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).Type = tHistUnitType.SHQ Then isSHQ = True
        End If

        Dim SFToLose As New SimpleList
        If isSHQ = False Then
            ' For each supply item the scrapped share is r0 = 100*part/total, capped at 100, and
            ' that percentage of the unit's stock is taken; e.g. part 30, total 120 and 80 in
            ' stock give r0 25 and toLose 20. Integer assignment rounds to the nearest value, with
            ' halves to even.
            For j = 0 To resSupList.Counter
                Dim tID As Integer = resSupList.Id(j)
                Dim tQty As Integer = resSupList.Weight(j)
                Dim tQtyTot As Integer = totalSupList.FindWeight(resSupList.Id(j), -1, -1, -1, -1, -1)
                If tQty > 0 Then
                    Dim r0 As Integer
                    r0 = 100 * tQty / tQtyTot
                    If r0 > 100 Then r0 = 100

                    Dim instock As Integer = game.Data.UnitObj(unr).items.list.FindWeight(resSupList.Id(j), -1, -1, -1, -1, -1)
                    Dim toLose As Integer = instock * r0 / 100
                    SFToLose.AddWeight(resSupList.Id(j), toLose, 0, 0, 0, 0, 0, True, False, False)
                End If
            Next
        End If

        If isSHQ = False Then
            ' The removed share stays in SFToLose and follows the recovered items to the same
            ' destination below.
            game.Data.UnitObj(unr).items.list.RemoveWeight(SFToLose)
        End If
        ' Recovered items are added to SFToLose by item id; id 9 is not added as an item but
        ' counted as population.
        For j = 0 To items.Counter
            Dim tID As Integer = items.Id(j)
            Dim tQty As Integer = items.Weight(j)


            If tID = 9 Then popresult = popresult + tQty

            ' AI regimes get two thirds of ids 2, 3, 4, 13 and 14 and one third of id 8; other
            ' regimes get half of ids 2, 3, 4, 13 and 14 and nothing of id 8; all other ids are
            ' dropped. Rounding goes to even on halves, e.g. 7 at 0.5 gives 4 and 5 at 0.5 gives
            ' 2.
            If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                If tID = 2 Or tID = 3 Or tID = 4 Or tID = 13 Or tID = 14 Or tID = 8 Then
                    Dim r0 As Integer
                    r0 = tQty * 0.666
                    If tID = 8 Then r0 = tQty * 0.333 'less iron returned to help manage AIs 
                    SFToLose.AddWeight(tID, r0, 0, 0, 0, 0, 0, True, False, False)
                End If
            Else
                If tID = 2 Or tID = 3 Or tID = 4 Or tID = 13 Or tID = 14 Then
                    Dim r0 As Integer
                    r0 = tQty * 0.5
                    SFToLose.AddWeight(tID, r0, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next

        Dim dropPop As Integer
        Dim DropSFstaffed As Integer

        dropPop = popresult
        DropSFstaffed = 0

        ' With SFTypeVar(68) above 1, only 1/var of the population returns, and the fraction of
        ' the dropped part is settled by a random roll; e.g. 10 pop with var 3 gives 6.67 to drop,
        ' so 6 or 7 are dropped and 4 or 3 return.
        If dropPop > 0 And game.Data.SFTypeObj(SFT).SFTypeVar(68) > 1 Then
            Dim dPop2 As Single
            'drop a percentage pop if Staffing Var used
            dPop2 = dropPop - CSng(dropPop / game.Data.SFTypeObj(SFT).SFTypeVar(68))
            DropSFstaffed = Int(dPop2)
            dPop2 = dPop2 - DropSFstaffed
            If dPop2 > 0 Then
                If Rnd() < dPop2 Then DropSFstaffed = DropSFstaffed + 1 'roll a playout
            End If
            popresult = popresult - DropSFstaffed 'remove pop from scrap operations (but unit won't be dissolved)
            If popresult < 0 Then popresult = 0
        End If


        ' Non-SHQ items reach the zone location only when the zone has both a location and a
        ' country value; otherwise they have already left the unit and are placed nowhere, which
        ' the report's lost-items note states.
        If isSHQ = False Then
            If ZONE_POP > 0 And ZONE_COUNTRY > 0 Then
                game.Data.LocObj(TargetLoc).items.list.AddWeight(SFToLose)
            End If

        Else
            game.Data.UnitObj(unr).items.list.AddWeight(SFToLose)
        End If
        ' The caller's list gets the amounts whatever their destination, so the report also names
        ' items that were lost.
        ref_IL.AddWeight(SFToLose)

        ' ref_pop accumulates across calls, which lets the mass scrap report one total.
        ref_pop += popresult

        If popresult > 0 Then

            ' With a zone location and country, the population is added to the zone's pop column
            ' in Temps; otherwise it becomes Free Folk on a map hex.
            If ZONE_POP > 0 And ZONE_COUNTRY > 0 Then
                Dim tmp_pop As Integer
                tmp_pop = Val(game.Data.StringListObj(Temps).GetData2(0, ZONE_NR, 1, "pop", 2))
                tmp_pop = tmp_pop + popresult
                game.Data.StringListObj(Temps).SetData2(0, ZONE_NR, 1, "pop", 2, tmp_pop, False)
            Else
                ' Scans the six neighbours and each of their six neighbours, a radius-two area
                ' with repeats, and keeps the hex with the largest Free Folk value; because the
                ' comparison is strict, the first hex found wins a tie.
                For direction = 1 To 6
                    HEX = game.HandyFunctionsObj.HexNeighbour(y, z, 0, direction)
                    If HEX.onmap = True Then
                        maxmove = game.Data.MapObj(0).HexObj(HEX.x, HEX.y).GetHexLibVarValue(FREEFOLKVAR)

                        If maxmove > BestHex.data1 Then
                            BestHex = HEX
                            BestHex.data1 = maxmove
                        End If

                        For direction2 = 1 To 6
                            REGIMEBESTHEX = game.HandyFunctionsObj.HexNeighbour(HEX.x, HEX.y, 0, direction2)
                            If REGIMEBESTHEX.onmap = True Then
                                maxmove = game.Data.MapObj(0).HexObj(REGIMEBESTHEX.x, REGIMEBESTHEX.y).GetHexLibVarValue(FREEFOLKVAR)

                                If maxmove > BestHex.data1 Then
                                    BestHex = REGIMEBESTHEX
                                    BestHex.data1 = maxmove
                                End If
                            End If
                        Next
                    End If
                Next

                ' The unit's own hex wins if its value is higher or if the best neighbour has less
                ' than 1, so population joins existing Free Folk nearby or stays at the unit's
                ' hex.
                HEX.x = game.Data.UnitObj(unr).X
                HEX.y = game.Data.UnitObj(unr).Y
                HEX.onmap = True
                maxmove = game.Data.MapObj(0).HexObj(HEX.x, HEX.y).GetHexLibVarValue(FREEFOLKVAR)
                If maxmove > BestHex.data1 Or BestHex.data1 < 1 Then
                    BestHex = HEX
                    BestHex.data1 = maxmove
                End If

                If BestHex.onmap = True Then
                    maxmove = game.Data.MapObj(0).HexObj(BestHex.x, BestHex.y).GetHexLibVarValue(FREEFOLKVAR)
                    maxmove = maxmove + popresult
                    game.Data.MapObj(0).HexObj(BestHex.x, BestHex.y).SetHexLibVarValue(FREEFOLKVAR, maxmove)

                    ' Inside a zone without a location or country, the zone's freefolk column in
                    ' Temps is raised by the same amount as the hex.
                    If ZONE_NR > 0 Then
                        tempint = Val(game.Data.StringListObj(Temps).GetData2(0, ZONE_NR, 1, "freefolk", 2))
                        tempint = tempint + popresult
                        game.Data.StringListObj(Temps).SetData2(0, ZONE_NR, 1, "freefolk", 2, tempint, False)
                    End If
                End If

            End If

        End If

        ' Feats are trimmed before the SF changes. The SF is then removed when curQty covers its
        ' whole quantity, and a unit left with no SFs is removed unless it is an HQ; otherwise
        ' only the quantity is lowered.
        Helper_RemoveExcessUnitFeats(unr)
        If game.Data.SFObj(sfNr).Qty <= curQty Then
            game.Data.RemoveSF(sfNr)
            If game.Data.UnitObj(unr).SFCount = -1 Then
                If game.Data.UnitObj(unr).IsHQ = False Then
                    game.Data.RemoveUnit(unr, game, False)
                End If
            End If
        Else
            game.Data.SFObj(sfNr).Qty -= curQty
        End If

        Return textRes

    End Function

#End Region

#Region "Soldiers_Scrap_Events_UnitGroup"
    ''' <summary>
    ''' Scraps every matching SF across a group chosen by MASSKEY around unit UNR. Level 1 is the
    ''' unit only; 2 adds its OHQ and the OHQ's direct subordinates; 3 adds its SHQ and the units
    ''' one and two levels below it. Each SF is scrapped in full through Helper_ScrapTroops, and one
    ''' report sums the men, units, items and population.
    ''' </summary>
    Public Sub Hardcoded_Gui_MassScrap_Commence(ByVal feedback As Integer)
        Dim IO_NameSpace As String
        Dim SE_NameSpace As String
        Dim Code As String
        Dim Eme As String

        SE_NameSpace = "SE_Data"

        Dim LOCAL_ITEMLISTS As List(Of List(Of Integer))

        Dim TV1 As Integer
        Dim TV2 As Integer
        Dim TV3 As Integer
        Dim TV4 As Integer
        Dim TV5 As Integer

        Dim Varnr As Integer
        Dim VarNr2 As Integer
        Dim Loc As Integer
        Dim Ort As Integer
        Dim Siz As Integer
        Dim Temp As Integer
        Dim TempStr As String
        Dim T As Integer

        Dim Popup As Boolean
        Dim Headline As String = ""
        Dim Maintext As String = ""

        Dim SFnr As Integer
        Dim SFT As Integer
        Dim SFQty As Integer
        Dim SFold As Integer
        Dim SFnew As Integer
        Dim Choice As Integer
        Dim PrevChoice As Integer
        Dim Hit As Integer
        Dim ID As Integer
        Dim SFHQ As Integer
        Dim SFpeople As Integer

        Dim Item As Integer
        Dim StrTemp As String
        Dim ValTemp As Integer
        Dim CharID As Integer
        Dim CharIDOHQ As Integer
        Dim Scrap As Integer
        Dim scrapvoice As String
        Dim Marker As Integer

        Dim OHQ As Integer
        Dim SHQ As Integer
        Dim OHQID As Integer
        Dim SHQID As Integer

        Dim OL As SimpleList
        Dim IL As SimpleList
        Dim REMAININGSFQTY As SFREMAINING()


        Dim ZONE_NR As Integer = -1
        Dim Free_Folk_Only As Boolean
        Dim Vidnr As Integer
        Dim nr As Integer
        Dim Regnr As Integer

        Dim LoopT As Integer
        Dim LocCt As Integer
        Dim X As Integer
        Dim Y As Integer
        Dim TheSFID As Integer
        Dim SFRemainingV As Integer
        Dim MassKey As Integer
        Dim RecallSF As Integer
        Dim RecallQty As Integer
        Dim LoopSF As Integer

        Dim Temps As Integer
        Dim StringIDList As Integer


        ' Resolves the same string lists as the single-unit scrap; TV3 names the items and Loc
        ' receives the event context.
        StringIDList = CheckStringlistID("SE_IO", 158, 0, 0)
        Vidnr = CheckStringlistID("SE_Present", 165, 0, 0)
        Code = game.HandyFunctionsObj.GetStringListByID(Vidnr)
        ' look up indicated variables to see if present
        IO_NameSpace = SE_NameSpace
        Eme = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 123, 0, 0))
        Temps = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 160, 0, 0))
        TV1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_NameSpace, 148, 0, 0))
        TV2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_NameSpace, 144, 0, 0))
        TV3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_NameSpace, 149, 0, 0))
        TV4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_NameSpace, 166, 0, 0))
        TV5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_NameSpace, 225, 0, 0))
        Temp = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 228, 0, 0))
        T = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 228, 0, 0))
        Temp = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 236, 0, 0))
        VarNr2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 238, 0, 0))
        Varnr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 237, 0, 0))
        Loc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 169, 0, 0))
        Ort = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(IO_NameSpace, 168, 0, 0))
        Regnr = game.Data.RegimeObj(game.Data.Turn).id
        game.Data.StringListObj(Loc).SetData(0, "REGID", 1, Regnr, True) 'Owner of Event
        game.Data.StringListObj(Loc).SetData(0, "REGIMEID", 1, Regnr, True) 'Target of Event
        game.Data.StringListObj(Loc).SetData(0, "ROUND", 1, game.Data.Round, True)
        ' SFNR names the template SF whose type, and possibly people, the group scrap matches.
        SFnr = Val(CheckUDSKey("SFNR", "", 0, 0))
        SFT = game.Data.SFObj(SFnr).Type
        Hit = Val(CheckUDSKey("UNR", "", 0, 0))
        Scrap = Val(CheckUDSKey("QTY", "", 0, 0))
        Choice = Val(CheckUDSKey("CHOICE", "", 0, 0))
        PrevChoice = Val(CheckUDSKey("PREVCHOICE", "", 0, 0))
        MassKey = Val(CheckUDSKey("MASSKEY", "", 0, 0))
        If Choice < 1 And PrevChoice > 0 Then Choice = PrevChoice


        scrapvoice = ""
        SFRemainingV = 0
        Dim UnitCount As Integer = 0
        Dim ValueHis As Integer
        ' Popup is set when historical variable 11 of the clicked unit is positive; it switches
        ' matching from any SF whose people tv1 is below 11 to SFs of the template's people whose
        ' tv1 is above 10.
        Popup = False
        ValueHis = game.Data.UnitObj(Hit).Historical
        If game.Data.HistoricalUnitObj(ValueHis).GiveHisVarValue(11) > 0 Then
            Popup = True
        End If
        Dim Temp_Int As Integer
        SetUDSKey("POPUP", 1)
        IO_AddClear()
        ' The HQs are kept as historical IDs so that the current unit index can be found again on
        ' each pass after scrapping has removed units.
        OHQ = GetOHQ(Hit)
        SHQ = GetSHQ(Hit)
        SHQID = -1
        If SHQ > -1 Then
            If game.Data.UnitObj(SHQ).Historical > -1 Then
                SHQID = game.Data.HistoricalUnitObj(game.Data.UnitObj(SHQ).Historical).ID
            End If
        End If

        OHQID = -1
        If OHQ > -1 Then
            If game.Data.UnitObj(OHQ).Historical > -1 Then
                OHQID = game.Data.HistoricalUnitObj(game.Data.UnitObj(OHQ).Historical).ID
            End If


        End If
        Dim TV As Integer
        Dim SFQty1 As Integer
        SFT = game.Data.SFObj(SFnr).Type
        SFpeople = game.Data.SFObj(SFnr).People
        Dim easytempint As Integer

        Dim L_chosenSFs As New SimpleList
        Dim L_chosenUnits As New SimpleList
        Dim L_Items As New SimpleList


        ' Only units of the regime on turn that have a historical record are considered; units and
        ' SFs are walked from the highest index down while Helper_ScrapTroops may remove SFs and
        ' units.
        For LoopT = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(LoopT).Historical > -1 Then
                If game.Data.UnitObj(LoopT).Regime = game.Data.Turn Then
                    If SHQID > -1 Then
                        SHQ = game.HandyFunctionsObj.GetHistoricalUnitByID(SHQID)
                        SHQ = game.HandyFunctionsObj.GetUnitByHistorical(SHQ)
                    End If
                    If OHQID > -1 Then
                        OHQ = game.HandyFunctionsObj.GetHistoricalUnitByID(OHQID)
                        OHQ = game.HandyFunctionsObj.GetUnitByHistorical(OHQ)
                    End If

                    ' Key levels are cumulative, each adding members on top of the lower ones;
                    ' with MassKey 0 nothing is scrapped, and a level whose HQ is -1 adds nothing.
                    Dim AllowScrap As Boolean = False
                    If MassKey >= 1 Then
                        If LoopT = Hit Then AllowScrap = True
                    End If
                    If MassKey >= 2 And OHQ > -1 Then
                        If game.Data.UnitObj(LoopT).HQ = OHQ Or LoopT = OHQ Then AllowScrap = True
                    End If
                    If MassKey >= 3 And SHQ > -1 Then
                        If game.Data.UnitObj(LoopT).HQ = SHQ Or LoopT = SHQ Then AllowScrap = True
                        If game.Data.UnitObj(LoopT).HQ > -1 Then
                            If game.Data.UnitObj(game.Data.UnitObj(LoopT).HQ).HQ = SHQ Then AllowScrap = True
                        End If
                    End If

                    For LocCt = game.Data.UnitObj(LoopT).SFCount To 0 Step -1
                        SFnr = game.Data.UnitObj(LoopT).SFList(LocCt)
                        TV = game.Data.SFObj(SFnr).Type
                        ' A match needs the template's SF type plus the people test chosen by
                        ' Popup, and AllowScrap then decides whether this unit is in the group.
                        If TV = SFT And ((Popup = False And game.Data.PeopleObj(game.Data.SFObj(SFnr).People).tv1 < 11) Or (Popup = True And SFpeople = game.Data.SFObj(SFnr).People And game.Data.PeopleObj(game.Data.SFObj(SFnr).People).tv1 > 10)) Then

                            If AllowScrap = True Then
                                ' The men count (Qty times Ratio) is taken before the scrap, and
                                ' the whole Qty is passed so each matching SF is scrapped
                                ' completely.
                                SFRemainingV = SFRemainingV + (game.Data.SFObj(SFnr).Qty * game.Data.SFTypeObj(SFT).Ratio)
                                L_chosenSFs.AddWeight(SFnr, game.Data.SFObj(SFnr).Qty, 0, 0, 0, 0, 0, True, False, False)
                                L_chosenUnits.AddWeight(LoopT, game.Data.SFObj(SFnr).Qty, 0, 0, 0, 0, 0, True, False, False)
                                Helper_ScrapTroops(SFnr, LoopT, game.Data.SFObj(SFnr).Qty, scrapvoice, Marker, L_Items)
                            End If
                        End If
                    Next
                End If
            End If
        Next
        ' UnitCount is the number of entries in L_chosenUnits, which gets one AddWeight per
        ' scrapped SF keyed by its unit index.
        UnitCount = L_chosenUnits.Counter + 1

        ' The character comes from the SHQ, found again by its historical ID, with value 8 and no
        ' unit as the fallback; the OHQ is not consulted for this.
        CharIDOHQ = -1
        If SHQID > -1 Then
            SHQ = game.HandyFunctionsObj.GetHistoricalUnitByID(SHQID)
            SHQ = game.HandyFunctionsObj.GetUnitByHistorical(SHQ)
        End If
        If SHQ > -1 Then
            CharIDOHQ = Helper_GetCharacterId(Regnr, 4, game.Data.HistoricalUnitObj(game.Data.UnitObj(SHQ).Historical).ID, -1, -1)
        End If
        If CharIDOHQ = -1 Then
            CharIDOHQ = Helper_GetCharacterId(Regnr, 8, -1, -1, -1)
        End If
        ' SFRemainingV already includes Ratio, so the report shows men rather than SF quantity.
        Maintext = "We scrapped " & SFRemainingV.ToString & " " & game.Data.SFTypeObj(SFT).Name & " in " & UnitCount.ToString & " Units." & vbCrLf
        L_Items.removeWeight0orLower()

        If L_Items.Counter > -1 Then
            Maintext = Maintext & "We recuperated: "
            For i As Integer = 0 To L_Items.Counter
                ' Item names come from column 1 of the TV3 row for each id, joined with commas and
                ' a final " and ", as in the single-unit report.
                StrTemp = game.Data.StringListObj(TV3).GetData(0, L_Items.Id(i), 1)
                If L_Items.Counter = i And i > 0 Then Maintext = Maintext & " and "
                If L_Items.Counter <> i And i > 0 Then Maintext = Maintext & ", "
                Maintext = Maintext & L_Items.Weight(i).ToString & " " & StrTemp
            Next
            Maintext = Maintext & "." & vbCrLf
            Maintext = Maintext & "Note that these Items are given to Zone inventory unless the Troops scrapped were in a SHQ." & vbCrLf
        End If
        ' Marker holds the population summed over all scraps and is shown with 00 appended, so 4
        ' reads as 400.
        If Marker > 0 Then Maintext = Maintext & Marker.ToString & "00 Population has been returned to Zone(s)."
        IO_AddHidden("CLOSEPOPUP", 1)
        Helper_PlayWav_Acknowledged(CharIDOHQ, False)
        Helper_Vidcom_Setup(CharIDOHQ, False)
        Helper_Vidcom_Text(Maintext, False)
        helper_vidcom_buttons(Nothing, False)
    End Sub

#End Region

#End Region
End Class
