' Builds an on-screen trade report for the regime whose turn it is, using the game's string list
' tables. The method first resolves table indices and a label for each trade partner, then clears
' the page and adds an emblem, a character intro and a greeting. It then adds sections for public
' trading, private trading, an optional worker/soldier/leader section, and per-partner exports and
' imports. Each section re-scans the trading table with the same round filter and own-entry check,
' collects amounts per resource in SimpleList objects, and prints rows in resource-table order.
' Every section shares one running y position, tempy, so each must add the height it draws and
' they stack in code order.
Partial Public Class EventRelatedClass
	Inherits Object


    ''' <summary>
    ''' The body only reads the string list tables. Its output goes to the page through IO_ calls,
    ''' plus a reset of game.EditObj.se1_ExecReturnValue, and the SimpleList objects it fills are
    ''' local to this call.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_TradeReport(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim tst3 As String = "SE_Data"
        ' Each table here is found in two steps: CheckStringlistID takes a library name and a
        ' number, then GetStringListByID turns that result into an index into
        ' game.Data.StringListObj. All later Data and GetData reads go through these indices.
        Dim rid_RegDesignTrading As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 144, 0, 0))
        ' The shared return value is set to 0 for this run, and nothing later in this method
        ' changes it.
        game.EditObj.se1_ExecReturnValue = 0
        Dim rid_WorkerAmount As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tst3, 388, 0, 0))
        Dim rid_Recruits As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 190, 0, 0))
        Dim sid_TradeGoods As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim rid_ReconByRegion As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tst3, 297, 0, 0))
        Dim rid_GlobalLeaderRecruiting As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 143, 0, 0))
        Dim sid_GlobalRegimeName As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 123, 0, 0))
        Dim rid_GlobalLoyaltyBoosterLeaderID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 160, 0, 0))
        Dim rid_GlobalNonleaderName As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 157, 0, 0))
        Dim rid_GlobalTrainingFacility As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 210, 0, 0))
        Dim rid_GlobalResourceType As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 149, 0, 0))
        Dim rid_Trading As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 400, 0, 0))
        Dim sid_TradeGoodsSub9 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim sid_TradeGoodsSub0 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim sid_GoodsEntryAllImport As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 254, 0, 0))
        Dim rid_RegimeInfo As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 196, 0, 0))
        Dim sid_TorturedTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 148, 0, 0))
        Dim rid_FOW As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tst3, 275, 0, 0))
        Dim GID_Region As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tst3, 202, 0, 0))
        Dim stringlistID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim p As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim holderRegime As Integer = game.HandyFunctionsObj.GetRegimeByID(p)
        Dim regime As Integer = holderRegime
        Dim k As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim provinceInfoRID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim workerAmountSID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 388, 0, 0))
        Dim rid_FOW_nr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 275, 0, 0))
        ' Reads column 3 of the fog-of-war row where column 0 is p, column 1 is the regime's id
        ' and column 2 is "recon". Val turns a non-numeric result into 0.
        Dim recon As Integer = Val(game.Data.StringListObj(rid_FOW_nr).GetData3(0, p, 1, game.Data.RegimeObj(regime).id, 2, "recon", 3))
        ' With fog of war switched off, recon is forced to 999 whatever the table holds.
        If game.Data.FOWOn = False Then recon = 999
        ' Looks up column 1 of the leader-recruiting row whose column 0 is this regime's id.
        Dim rid_GlobalNonleaderRecruiting As Integer = Val(game.Data.StringListObj(rid_GlobalLeaderRecruiting).GetData(0, game.Data.RegimeObj(regime).id, 1))
        Dim regimeID As Integer = game.Data.RegimeObj(regime).id
        Dim regimeName As String = game.Data.RegimeObj(regime).Name
        ' Starts at -1. It keeps that value until the intro code below picks a character.
        Dim displaymoderID As Integer = -1
        ' The upper bound is the GetHighestValue result plus 3. For example, a result of 5 gives a
        ' label array with indices 0 to 8. Slots that no row fills stay Nothing, and a later "&"
        ' joins Nothing as an empty string.
        Dim recGoods(game.Data.StringListObj(sid_TradeGoods).GetHighestValue(0, False) + 3) As String
        ' The loop runs 0 To Length inclusive. In each row, column 0 is a key into the regime-name
        ' table and column 1 is the slot in recGoods that receives the label.
        For i As Integer = 0 To game.Data.StringListObj(sid_TradeGoodsSub9).Length
            Dim goodid As Integer = Val(game.Data.StringListObj(sid_TradeGoodsSub9).Data(i, 0))
            Dim tradingGood As Integer = Val(game.Data.StringListObj(sid_TradeGoodsSub9).Data(i, 1))
            ' Only slots 1 up to the array's upper bound get a label. A value of 0 or below, or
            ' one past the end, is skipped, so recGoods is never indexed out of range here.
            If tradingGood > 0 And tradingGood <= recGoods.GetUpperBound(0) Then
                If IsNothing(recGoods(tradingGood)) = True Then recGoods(tradingGood) = ""
                ' Column 8 of the regime-name row whose column 0 is goodid holds the regime id
                ' used for the label.
                Dim npcestablishingID As Integer = Val(game.Data.StringListObj(sid_GlobalRegimeName).GetData(0, goodid, 8))
                ' GetRegimeByID turns the id from column 8 into an index. Only an index of 0 or
                ' above gives a name, for example "Name (#7)". Anything else gives "Unknown".
                Dim establishingregime As Integer = game.HandyFunctionsObj.GetRegimeByID(npcestablishingID)
                If establishingregime > -1 Then
                    recGoods(tradingGood) = game.Data.RegimeObj(establishingregime).Name & " (#" & tradingGood.ToString & ")"
                Else
                    recGoods(tradingGood) = "Unknown"
                End If
            End If
        Next i

        ' Starts a fresh page. Every IO_ call below adds to it, so this call has to come first.
        IO_AddClear()
        'add image
        If InStr(game.Data.RegimeObj(regime).SymbolSpriteName, "trans.") <= 0 Then
            ' The 240 by 240 shadow at (510, 0) frames the 160 by 160 emblem at (550, 40). That
            ' gives a 40-pixel margin on each side, since 510 + 40 = 550 and 40 + 160 + 40 = 240.
            IO_AddTemporaryPic(510, 0, 240, 240, "shadow/interface/stamp1.png", Color.FromArgb(58, 0, 0, 0), 15)
            IO_AddTemporaryPic(550, 40, 160, 160, game.Data.RegimeObj(regime).SymbolSpriteName, Color.FromArgb(58, 0, 0, 0), 15)
        End If

        Dim temptext1 As String = "Trade Report"
        Dim rid_Characters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tst3, 184, 0, 0))
        ' Takes column 0 of the character row whose column 1 is 30 and column 2 is p. If that
        ' gives less than 1, the next line tries 32 in column 1 instead.
        Dim tempvalue As Integer = Val(game.Data.StringListObj(rid_Characters).GetData2(1, 30, 2, p, 0))
        If tempvalue < 1 Then tempvalue = Val(game.Data.StringListObj(rid_Characters).GetData2(1, 32, 2, p, 0))
        Dim tempheight As Integer
        ' When a character value is found, the character id and the intro both use that value.
        If tempvalue > 0 Then
            displaymoderID = Helper_GetCharacterId(p, 5, tempvalue, -1, -1)
            tempheight = Helper_TextIntro(temptext1, 1, tempvalue, 1)
        ElseIf displaymoderID < 1 Then
            tempheight = Helper_TextIntro(temptext1, 0, -1, 1)
            displaymoderID = Helper_GetCharacterId(p, 8, 0, 0, -1)
        End If
        Dim characterid As Integer = displaymoderID

        Dim storyfocus As Integer = 0
        ' Every block in the report starts at x 0. The tables use fixed column offsets of 200 and
        ' 400 from this value.
        Dim tempx As Integer = storyfocus
        ' Text starts at x 0 and y 50 (30 + 20), or 20 below a taller intro. Each block below adds
        ' its returned height to tempy, so the blocks stack without overlapping.
        Dim tempy As Integer = Math.Max(tempheight, 30)
        tempy += 20
        ' The two vbNewLine values put a blank line between the salutation and the body text.
        Dim temptext As String = "Sir," & vbNewLine & vbNewLine
        temptext &= "Our trade analysts have compiled you the following report."
        ' The text wraps at width 800. The returned height moves tempy below the greeting.
        tempy += IO_AddTextAndReturnHeight(temptext, tempx, tempy, 800, IO_ColNr.Black, IO_FontNr.Regular)

        'Global
        Dim localProvinces As New SimpleList
        ' This loop splits the rows of the Sub9 table into two SimpleLists by the regime id in
        ' column 8 of the regime-name table. Rows owned by p go to localProvinces, the rest go to
        ' foreignProvinces, and each list records column 1 of the row.
        Dim foreignProvinces As New SimpleList
        For j As Integer = 0 To game.Data.StringListObj(sid_TradeGoodsSub9).Length
            Dim goodid As Integer = Val(game.Data.StringListObj(sid_TradeGoodsSub9).Data(j, 0))
            Dim establishingregime As Integer = Val(game.Data.StringListObj(sid_GlobalRegimeName).GetData(0, goodid, 8))
            If establishingregime = p Then
                localProvinces.AddWeight(Val(game.Data.StringListObj(sid_TradeGoodsSub9).Data(j, 1)), 1, 0, 0, 0, 0, 0, True, False, False)
            ElseIf establishingregime <> game.Data.RegimeObj(game.Data.Turn).id Then
                foreignProvinces.AddWeight(Val(game.Data.StringListObj(sid_TradeGoodsSub9).Data(j, 1)), 1, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next j

        'Public Trading
        tempy += 10
        ' Each section heading sits between 10-pixel gaps above and below it, all added to tempy.
        tempy += IO_AddTextAndReturnHeight("Public Trading", tempx, tempy, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        tempy += 10
        Dim startx As Integer = tempy
        Dim linecounter As Integer = 0
        ' These two lists collect amounts keyed by resource id: one for rows of type 23 and one
        ' for rows of type 24 in column 3 of the trading table.
        Dim goodprocessedbuy As New SimpleList
        Dim goodprocessedsell As New SimpleList
        ' In each trading row, column 0 is the partner, columns 1 and 2 are tested against Round
        ' and Turn, column 3 is the type, column 5 is the resource and column 6 is the amount.
        For i As Integer = 0 To game.Data.StringListObj(rid_Trading).Length
            Dim tradingpartner As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 0))
            Dim tradingrichtung As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 1))
            Dim lastround As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 2))

            ' And binds tighter than Or, so a row matches in one of two ways. It matches when Turn
            ' is at least column 2 and Round equals column 1, or when Turn is below column 2 and
            ' Round equals column 1 plus 1. For example, with column 1 = 4 and column 2 = 2, a
            ' Turn of 3 matches in round 4 and a Turn of 1 matches in round 5.
            If game.Data.Turn >= lastround And game.Data.Round = tradingrichtung Or game.Data.Turn < lastround And game.Data.Round = tradingrichtung + 1 Then
                ' Only rows whose column 0 appears in localProvinces count. A FindNr result above
                ' -1 is treated as found.
                If localProvinces.FindNr(tradingpartner, -1, -1, -1, -1, -1) > -1 Then
                    Dim tradingtarget As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 1))
                    Dim tradingResourceType As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 3))
                    Dim tradingResource As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 5))
                    Dim tradingAmount As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 6))
                    If tradingResourceType = 23 Then goodprocessedbuy.AddWeight(tradingResource, tradingAmount, 0, 0, 0, 0, 0, True, False, False)
                    If tradingResourceType = 24 Then goodprocessedsell.AddWeight(tradingResource, tradingAmount, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If

        Next i
        linecounter = 0
        ' The rows are printed in the order of the resource-type table, not the order of the
        ' trading rows. A resource appears only when one of its two totals is above 0, so zero or
        ' negative totals are hidden.
        For i As Integer = 0 To game.Data.StringListObj(rid_GlobalResourceType).Length
            Dim resID As Integer = Val(game.Data.StringListObj(rid_GlobalResourceType).Data(i, 0))
            Dim resName As String = game.Data.StringListObj(rid_GlobalResourceType).Data(i, 1)
            If goodprocessedbuy.FindWeight(resID, -1, -1, -1, -1, -1) > 0 Or goodprocessedsell.FindWeight(resID, -1, -1, -1, -1, -1) > 0 Then
                linecounter += 1
                If linecounter = 1 Then
                    ' The three columns start at x 0, 200 and 400, each 200 wide. Only the last
                    ' call returns a height, so the row moves tempy once, by the height of that
                    ' column.
                    IO_AddText("Resource Type", tempx, tempy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    IO_AddText("Bought from Traders", tempx + 200, tempy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    tempy += IO_AddTextAndReturnHeight("Sold to Traders", tempx + 400, tempy, 200, IO_ColNr.Black, IO_FontNr.RegularBold)
                End If
                Dim soldto As Integer = goodprocessedsell.FindWeight(resID, -1, -1, -1, -1, -1)
                Dim boughtfrom As Integer = goodprocessedbuy.FindWeight(resID, -1, -1, -1, -1, -1)
                IO_AddText(resName, tempx, tempy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                IO_AddText(soldto.ToString, tempx + 200, tempy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                tempy += IO_AddTextAndReturnHeight(boughtfrom.ToString, tempx + 400, tempy, 200, IO_ColNr.Black, IO_FontNr.Regular)
            End If

        Next i
        If linecounter = 0 Then tempy += IO_AddTextAndReturnHeight("No public trading reported", tempx, tempy, 800, IO_ColNr.Black, IO_FontNr.Regular)

        'Private Trading
        tempy += 10
        tempy += IO_AddTextAndReturnHeight("Private Trading", tempx, tempy, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        tempy += 10
        startx = tempy
        linecounter = 0
        ' New lists are created so that public-trading amounts do not carry into the private
        ' section.
        goodprocessedbuy = New SimpleList
        goodprocessedsell = New SimpleList
        ' This is the same scan and filters as the public section, but it collects rows of type 21
        ' into the buy list and type 22 into the sell list.
        For i As Integer = 0 To game.Data.StringListObj(rid_Trading).Length
            Dim tradingpartner As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 0))
            Dim tradingrichtung As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 1))
            Dim lastround As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 2))

            If game.Data.Turn >= lastround And game.Data.Round = tradingrichtung Or game.Data.Turn < lastround And game.Data.Round = tradingrichtung + 1 Then
                If localProvinces.FindNr(tradingpartner, -1, -1, -1, -1, -1) > -1 Then
                    Dim tradingtarget As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 1))
                    Dim tradingResourceType As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 3))
                    Dim tradingResource As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 5))
                    Dim tradingAmount As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 6))
                    If tradingResourceType = 21 Then goodprocessedbuy.AddWeight(tradingResource, tradingAmount, 0, 0, 0, 0, 0, True, False, False)
                    If tradingResourceType = 22 Then goodprocessedsell.AddWeight(tradingResource, tradingAmount, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If

        Next i
        linecounter = 0
        ' The printing follows the public section: resource-table order, a header on the first
        ' printed row, and a message if none qualify.
        For i As Integer = 0 To game.Data.StringListObj(rid_GlobalResourceType).Length
            Dim resID As Integer = Val(game.Data.StringListObj(rid_GlobalResourceType).Data(i, 0))
            Dim resName As String = game.Data.StringListObj(rid_GlobalResourceType).Data(i, 1)
            If goodprocessedbuy.FindWeight(resID, -1, -1, -1, -1, -1) > 0 Or goodprocessedsell.FindWeight(resID, -1, -1, -1, -1, -1) > 0 Then
                linecounter += 1
                If linecounter = 1 Then
                    IO_AddText("Resource Type", tempx, tempy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    IO_AddText("Bought from Traders", tempx + 200, tempy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    tempy += IO_AddTextAndReturnHeight("Sold to Traders", tempx + 400, tempy, 200, IO_ColNr.Black, IO_FontNr.RegularBold)
                End If
                Dim soldto As Integer = goodprocessedsell.FindWeight(resID, -1, -1, -1, -1, -1)
                Dim boughtfrom As Integer = goodprocessedbuy.FindWeight(resID, -1, -1, -1, -1, -1)
                IO_AddText(resName, tempx, tempy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                IO_AddText(soldto.ToString, tempx + 200, tempy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                tempy += IO_AddTextAndReturnHeight(boughtfrom.ToString, tempx + 400, tempy, 200, IO_ColNr.Black, IO_FontNr.Regular)
            End If

        Next i
        If linecounter = 0 Then tempy += IO_AddTextAndReturnHeight("No private trading reported", tempx, tempy, 800, IO_ColNr.Black, IO_FontNr.Regular)

        'Worker/Soldier/Leader trading reported
        If CInt(Val(game.Data.Designer)) >= 243 Or game.SuperAdminRights = True Then
            tempy += 10
            tempy += IO_AddTextAndReturnHeight("Worker/Soldier/Leader Trading", tempx, tempy, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            tempy += 10
            startx = tempy
            linecounter = 0
            goodprocessedbuy = New SimpleList
            goodprocessedsell = New SimpleList
            For i As Integer = 0 To game.Data.StringListObj(rid_Trading).Length
                Dim tradingpartner As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 0))
                Dim tradingrichtung As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 1))
                Dim lastround As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 2))

                If game.Data.Turn >= lastround And game.Data.Round = tradingrichtung Or game.Data.Turn < lastround And game.Data.Round = tradingrichtung + 1 Then
                    If localProvinces.FindNr(tradingpartner, -1, -1, -1, -1, -1) > -1 Then
                        Dim tradingtarget As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 1))
                        Dim tradingResourceType As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 3))
                        Dim tradingResource As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 5))
                        Dim tradingAmount As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 6))
                        If tradingResourceType = 30 Then goodprocessedsell.AddWeight(tradingResource, tradingAmount, 0, 0, 0, 0, 0, True, False, False)
                    End If
                End If

            Next i
            linecounter = 0
            For i As Integer = 0 To game.Data.StringListObj(rid_GlobalResourceType).Length
                Dim resID As Integer = Val(game.Data.StringListObj(rid_GlobalResourceType).Data(i, 0))
                Dim resName As String = game.Data.StringListObj(rid_GlobalResourceType).Data(i, 1)
                If goodprocessedbuy.FindWeight(resID, -1, -1, -1, -1, -1) > 0 Or goodprocessedsell.FindWeight(resID, -1, -1, -1, -1, -1) > 0 Then
                    linecounter += 1
                    ' This table has only two columns, at x 0 and x 200. The height returned by
                    ' the second column moves tempy once per row.
                    If linecounter = 1 Then
                        IO_AddText("Resource Type", tempx, tempy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                        tempy += IO_AddTextAndReturnHeight("Bought from Traders", tempx + 200, tempy, 200, IO_ColNr.Black, IO_FontNr.RegularBold)
                    End If
                    Dim soldto As Integer = goodprocessedsell.FindWeight(resID, -1, -1, -1, -1, -1)
                    IO_AddText(resName, tempx, tempy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    tempy += IO_AddTextAndReturnHeight(soldto.ToString, tempx + 200, tempy, 200, IO_ColNr.Black, IO_FontNr.Regular)
                End If

            Next i
            If linecounter = 0 Then tempy += IO_AddTextAndReturnHeight("No Worker/Soldier/Leader trading reported", tempx, tempy, 800, IO_ColNr.Black, IO_FontNr.Regular)
        End If

        'reset variables
        Dim exportAll As Integer = 0
        ' These lists record type-14 rows by resource, amount and the id in column 10 of the
        ' trading row. That id is the second key later used to group the rows into one section per
        ' partner.
        Dim processedlocal As New SimpleList
        Dim processedforeign As New SimpleList
        'process variables
        For i As Integer = 0 To game.Data.StringListObj(rid_Trading).Length
            Dim tradingpartner As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 0))
            Dim tradingrichtung As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 1))
            Dim lastround As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 2))

            If game.Data.Turn >= lastround And game.Data.Round = tradingrichtung Or game.Data.Turn < lastround And game.Data.Round = tradingrichtung + 1 Then
                If localProvinces.FindNr(tradingpartner, -1, -1, -1, -1, -1) > -1 Then
                    Dim tradingtarget As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 1))
                    Dim tradingResourceType As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 3))
                    Dim tradingResource As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 5))
                    Dim tradingAmount As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 6))
                    ' Column 10 is the id that the export sections below match against column 0 of
                    ' the trade-goods table.
                    Dim tradingnpcid As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 10))
                    If tradingResourceType = 14 Then
                        ' A row goes to processedlocal if its column-10 id is in foreignProvinces,
                        ' and to processedforeign otherwise. The output adds both lists together,
                        ' so this split does not change any printed amount.
                        If foreignProvinces.FindNr(tradingnpcid, -1, -1, -1, -1, -1) > -1 Then
                            processedlocal.AddWeight(tradingResource, tradingAmount, tradingnpcid, 0, 0, 0, 0, True, False, False)
                        Else
                            processedforeign.AddWeight(tradingResource, tradingAmount, tradingnpcid, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                End If
            End If

        Next i
        'output all exports
        For i As Integer = 0 To game.Data.StringListObj(sid_TradeGoods).Length
            ' exportAll holds a partner key from column 0 of the trade-goods table. It indexes
            ' recGoods for the heading and is the second key searched in both lists.
            exportAll = Val(game.Data.StringListObj(sid_TradeGoods).Data(i, 0))
            ' A section is added only for a partner that has at least one recorded row in either
            ' list.
            If processedlocal.FindNr(-1, exportAll, -1, -1, -1, -1) > -1 Or processedforeign.FindNr(-1, exportAll, -1, -1, -1, -1) > -1 Then
                linecounter = 0
                tempy += 10
                ' The heading uses the label built at the top of the method, for example "Exports
                ' to Name (#7)" or "Exports to Unknown".
                tempy += IO_AddTextAndReturnHeight("Exports to " & recGoods(exportAll), tempx, tempy, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
                tempy += 10
                startx = tempy
                linecounter = 0
                For i2 As Integer = 0 To game.Data.StringListObj(rid_GlobalResourceType).Length
                    Dim resID As Integer = Val(game.Data.StringListObj(rid_GlobalResourceType).Data(i2, 0))
                    Dim resName As String = game.Data.StringListObj(rid_GlobalResourceType).Data(i2, 1)
                    ' The test uses the same positive-total check as the earlier sections, but for
                    ' the pair of resource and partner.
                    If processedlocal.FindWeight(resID, exportAll, -1, -1, -1, -1) > 0 Or processedforeign.FindWeight(resID, exportAll, -1, -1, -1, -1) > 0 Then
                        linecounter += 1
                        If linecounter = 1 Then
                            tempy += IO_AddTextAndReturnHeight("Resource Type", tempx, tempy, 200, IO_ColNr.Black, IO_FontNr.RegularBold)
                        End If
                        ' The printed amount is the sum from both lists. For example, 5 in
                        ' processedlocal and 3 in processedforeign print as 8.
                        Dim amount As Integer = processedlocal.FindWeight(resID, exportAll, -1, -1, -1, -1) + processedforeign.FindWeight(resID, exportAll, -1, -1, -1, -1)
                        IO_AddText(resName, tempx, tempy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        tempy += IO_AddTextAndReturnHeight(amount.ToString, tempx + 200, tempy, 200, IO_ColNr.Black, IO_FontNr.Regular)
                    End If

                Next i2
                ' This message can appear only when the partner had rows but none of their
                ' resource totals was above 0.
                If linecounter = 0 Then tempy += IO_AddTextAndReturnHeight("No exports reported", tempx, tempy, 800, IO_ColNr.Black, IO_FontNr.Regular)
            End If
        Next i

        'reset variables
        processedlocal = New SimpleList
        ' New lists are created so that export amounts do not mix into the import sections.
        processedforeign = New SimpleList
        'process variables
        For i As Integer = 0 To game.Data.StringListObj(rid_Trading).Length
            Dim tradingpartner As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 0))
            Dim tradingrichtung As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 1))
            Dim lastround As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 2))

            If game.Data.Turn >= lastround And game.Data.Round = tradingrichtung Or game.Data.Turn < lastround And game.Data.Round = tradingrichtung + 1 Then
                If localProvinces.FindNr(tradingpartner, -1, -1, -1, -1, -1) > -1 Then
                    Dim tradingtarget As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 1))
                    Dim tradingResourceType As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 3))
                    Dim tradingResource As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 5))
                    Dim tradingAmount As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 6))
                    Dim tradingnpcid As Integer = Val(game.Data.StringListObj(rid_Trading).Data(i, 10))
                    If tradingResourceType = 13 Then
                        If foreignProvinces.FindNr(tradingnpcid, -1, -1, -1, -1, -1) > -1 Then
                            processedlocal.AddWeight(tradingResource, tradingAmount, tradingnpcid, 0, 0, 0, 0, True, False, False)
                        Else
                            processedforeign.AddWeight(tradingResource, tradingAmount, tradingnpcid, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                End If
            End If

        Next i
        'output all imports
        For i As Integer = 0 To game.Data.StringListObj(sid_TradeGoods).Length
            ' exportAll is reused here as the partner key for imports. It is matched the same way
            ' as in the export sections.
            exportAll = Val(game.Data.StringListObj(sid_TradeGoods).Data(i, 0))
            If processedlocal.FindNr(-1, exportAll, -1, -1, -1, -1) > -1 Or processedforeign.FindNr(-1, exportAll, -1, -1, -1, -1) > -1 Then
                linecounter = 0
                tempy += 10
                ' The import sections stack below all export sections because they share the same
                ' tempy.
                tempy += IO_AddTextAndReturnHeight("Imports from " & recGoods(exportAll), tempx, tempy, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
                tempy += 10
                startx = tempy
                linecounter = 0
                For i2 As Integer = 0 To game.Data.StringListObj(rid_GlobalResourceType).Length
                    Dim resID As Integer = Val(game.Data.StringListObj(rid_GlobalResourceType).Data(i2, 0))
                    Dim resName As String = game.Data.StringListObj(rid_GlobalResourceType).Data(i2, 1)
                    If processedlocal.FindWeight(resID, exportAll, -1, -1, -1, -1) > 0 Or processedforeign.FindWeight(resID, exportAll, -1, -1, -1, -1) > 0 Then
                        linecounter += 1
                        If linecounter = 1 Then
                            tempy += IO_AddTextAndReturnHeight("Resource Type", tempx, tempy, 200, IO_ColNr.Black, IO_FontNr.RegularBold)
                        End If
                        ' As with exports, the local and foreign totals are added into one printed
                        ' figure.
                        Dim amount As Integer = processedlocal.FindWeight(resID, exportAll, -1, -1, -1, -1) + processedforeign.FindWeight(resID, exportAll, -1, -1, -1, -1)
                        IO_AddText(resName, tempx, tempy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        tempy += IO_AddTextAndReturnHeight(amount.ToString, tempx + 200, tempy, 200, IO_ColNr.Black, IO_FontNr.Regular)
                    End If

                Next i2
                ' This runs when the partner had rows but no resource total above 0.
                If linecounter = 0 Then tempy += IO_AddTextAndReturnHeight("No imports reported", tempx, tempy, 800, IO_ColNr.Black, IO_FontNr.Regular)
            End If
        Next i

    End Sub
End Class
