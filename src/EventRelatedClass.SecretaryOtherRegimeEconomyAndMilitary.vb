' Builds two secretary report screens about a regime: an economy report with population totals and
' counts of public and private assets, and a military report with troop quantities per group and
' per troop type plus unit counts per category. Both methods turn instance1id into a regime, draw
' an apology and stop if that regime cannot be found, then clear the IO canvas, stamp the regime
' symbol and write an intro through Helper_TextIntro. Layout uses a running y coordinate that each
' IO_AddTextAndReturnHeight call advances by the height it drew, so the draw calls must stay in
' their current order. Option Strict Off lets the Double results of Val be assigned straight to
' Integer variables.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Draws the economy report. Population figures come from the location and urban string lists.
    ''' Asset counts come from the zone notes returned by Helper_Get_Zone_Key_Note, grouped by their
    ''' Id text.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_OtherRegimeEconomy(ByVal storyId As Int32, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim temp2 As Integer = 0
        Dim i2 As Integer = 0
        Dim x2 As Integer = 0
        Dim objectTxt As String

        Dim sourceKey As String = "SE_Data"

        Dim drawString As String = ""

        ' Each list lookup passes a source key and number to CheckStringlistID and gives the
        ' result to GetStringListByID, which returns the index used with game.Data.StringListObj.
        Dim langstringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))
        ' Reset before anything is drawn, so the early return for a missing regime also leaves it
        ' at 0.
        game.EditObj.se1_ExecReturnValue = 0
        Dim tempStringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sourceKey, 388, 0, 0))
        temp2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 190, 0, 0))
        Dim stringlistId3 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sourceKey, 297, 0, 0))
        Dim character_list As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 143, 0, 0))
        Dim pop_list As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 123, 0, 0))
        Dim urbanList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 160, 0, 0))
        Dim PopList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 157, 0, 0))
        Dim regimeInsightList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 210, 0, 0))
        Dim expTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 196, 0, 0))
        Dim systemList As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 148, 0, 0))
        Dim newsList As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 144, 0, 0))
        Dim playerIntListID As Int32 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sourceKey, 275, 0, 0))
        Dim characterListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sourceKey, 202, 0, 0))
        Dim ioListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim regimeId As Integer = instance1id
        ' An instance1id of 0 or below means the regime whose turn it is, so opening the report
        ' without a target shows the player's own regime.
        If instance1id < 1 Then regimeId = game.Data.RegimeObj(game.Data.Turn).id

        ' GetRegimeByID turns the id into an index into RegimeObj, or -1 when no regime has that
        ' id; r and rNew are indexes, while regimeId and rId are ids.
        Dim r As Integer = game.HandyFunctionsObj.GetRegimeByID(regimeId)
        If r = -1 Then
            Dim lTempX As Integer = 0
            Dim lTempY As Integer = 50
            ' The canvas is cleared and only the apology is drawn at y 50, so no partial report is
            ' left behind.
            IO_AddClear()
            drawString = "Sir,"
            drawString += vbCrLf
            drawString += vbCrLf
            drawString += "This Regime seems to exist no longer... our apologies."
            IO_AddText(drawString, lTempX, lTempY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Return
        End If

        Dim rNew As Integer = r
        Dim myEpId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim expTblId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim charList2Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 388, 0, 0))
        Dim jobStringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 275, 0, 0))

        'get intel level
        Dim int As Int32 = Val(game.Data.StringListObj(jobStringListId).GetData3(0, regimeId, 1, game.Data.RegimeObj(rNew).id, 2, "recon", 3))
        ' The recon value is a row lookup on regime id, target id and the key "recon". It is
        ' overridden to 999 when fog of war is off, and on the next line when the report is about
        ' the player's own regime.
        If game.Data.FOWOn = False Then int = 999
        If regimeId = game.Data.RegimeObj(game.Data.Turn).id Then int = 999

        'get contact level
        Dim posMemory As Int32 = Val(game.Data.StringListObj(character_list).GetData(0, game.Data.RegimeObj(rNew).id, 1))

        'get variables needed
        Dim rId As Int32 = game.Data.RegimeObj(rNew).id
        Dim regimeName2 As String = game.Data.RegimeObj(rNew).Name
        Dim characterId As Integer = -1
        IO_AddClear()

        ' InStr returns 0 when "trans." is absent, so symbols whose sprite name contains it get no
        ' stamp. The symbol sits 40 px inside the 240 px stamp at 550,40 with size 160, which
        ' centres it because (240 - 160) / 2 = 40.
        If InStr(game.Data.RegimeObj(rNew).SymbolSpriteName, "trans.") < 1 Then
            IO_AddTemporaryPic(510, 0, 240, 240, "shadow/interface/stamp1.png", System.Drawing.Color.FromArgb(58, 0, 0, 0), 15)
            IO_AddTemporaryPic(550, 40, 160, 160, game.Data.RegimeObj(rNew).SymbolSpriteName, System.Drawing.Color.FromArgb(58, 0, 0, 0), 15)
        End If

        Dim reportHeader As String = regimeName2 + " Economy Report"

        ' The list is searched for a row with column 1 = 30 and column 2 = regimeId, and column 0
        ' is returned. When that gives nothing positive, the search is repeated with 32.
        Dim oListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 184, 0, 0))
        Dim characterId2 As Integer = Val(game.Data.StringListObj(oListId).GetData2(1, 30, 2, regimeId, 0))

        If characterId2 < 1 Then characterId2 = Val(game.Data.StringListObj(oListId).GetData2(1, 32, 2, regimeId, 0))

        ' characterId is still -1 here, so the ElseIf branch always runs when characterId2 is not
        ' positive. Helper_TextIntro returns the y position below the intro, and that value is
        ' stored in i2.
        If characterId2 > 0 Then
            characterId = Helper_GetCharacterId(regimeId, 5, characterId2, -1, -1)
            i2 = Helper_TextIntro(reportHeader, 1, characterId2, 1)
        ElseIf characterId < 1 Then
            i2 = Helper_TextIntro(reportHeader, 0, -1, 1)
            characterId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
        End If


        Dim charResultId2 As Integer = characterId

        Dim i5 As Integer = 0

        ' x2 is the left margin for the whole report and stays 0.
        x2 = i5
        ' The y position is at least 30 (plus the 20 below), and below the intro text when that is
        ' taller.
        i2 = Math.Max(i2, 30)

        i2 = i2 + 20


        drawString = "Sir,"
        drawString += vbCrLf
        drawString += vbCrLf
        ' The wording depends on whether the report covers the player's own regime or another one.
        If regimeId = game.Data.RegimeObj(game.Data.Turn).id Then
            drawString += "Here we provide you with some complementary info on our own regime as well."
        Else
            drawString += "Spies and diplomatic staff have supplied us with some intell on the economy of this regime."
        End If
        ' i2 always holds the next free y, and each block adds its own height plus a gap of 10 px.
        i2 = i2 + IO_AddTextAndReturnHeight(drawString, x2, i2, 800, IO_ColNr.Black, IO_FontNr.Regular)
        i2 = i2 + 10
        i2 = i2 + IO_AddTextAndReturnHeight("Economic Base Stats", x2, i2, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        i2 = i2 + 10
        temp2 = i2

        Dim locationCounter As Integer = 0
        Dim popTotal As Integer = 0
        Dim workerTotal As Integer = 0
        Dim freefolkTotal As Integer = 0
        Dim j5 As Integer = 0
        ' Every row of the location list is read, from 0 up to and including Length. Column 0
        ' holds the location id and column 8 the regime that owns it.
        Dim j6 As Integer = game.Data.StringListObj(pop_list).Length
        While j5 <= j6
            'get planet/city id
            Dim planetId As Integer = Val(game.Data.StringListObj(pop_list).Data(j5, 0))
            Dim locationRegimeId As Integer = Val(game.Data.StringListObj(pop_list).Data(j5, 8))

            ' Only locations owned by the report's regime are counted. For each one, the urban
            ' list row whose column 0 is the location id and whose column 1 is "pop", "worker" or
            ' "freefolk" gives its value in column 2.
            If regimeId = locationRegimeId Then
                'get pop data
                popTotal += CInt(Val(game.Data.StringListObj(urbanList).GetData2(0, planetId, 1, "pop", 2)))
                workerTotal += CInt(Val(game.Data.StringListObj(urbanList).GetData2(0, planetId, 1, "worker", 2)))
                freefolkTotal += CInt(Val(game.Data.StringListObj(urbanList).GetData2(0, planetId, 1, "freefolk", 2)))
            End If

            j5 = j5 + 1
        End While


        ' The sums are displayed multiplied by 100. For example, stored pops of 12 and 3 give 15,
        ' which is shown as 1500. A summed value above 21,474,836 would go beyond Integer range
        ' after this step.
        popTotal *= 100
        workerTotal *= 100
        freefolkTotal *= 100

        ' Two-column table with the label at x2 and the value at x2 + 200. Only the value call
        ' advances i2, so each label and its value share one row.
        IO_AddText("Stat", x2, i2, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
        i2 = i2 + IO_AddTextAndReturnHeight("Quantity", x2 + 200, i2, 200, IO_ColNr.Black, IO_FontNr.RegularBold)
        IO_AddText("Population", x2, i2, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        i2 = i2 + IO_AddTextAndReturnHeight(popTotal.ToString, x2 + 200, i2, 200, IO_ColNr.Black, IO_FontNr.Regular)
        IO_AddText("Worker", x2, i2, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        i2 = i2 + IO_AddTextAndReturnHeight(workerTotal.ToString, x2 + 200, i2, 200, IO_ColNr.Black, IO_FontNr.Regular)
        IO_AddText("Free Folk", x2, i2, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        i2 = i2 + IO_AddTextAndReturnHeight(freefolkTotal.ToString, x2 + 200, i2, 200, IO_ColNr.Black, IO_FontNr.Regular)

        'assets section
        Dim planetList As SimpleStringList = Helper_Get_Zone_Key_Note(-1, regimeId)
        ' Rows are counted per distinct Id text. Three matching notes with Id "Mine" become a
        ' single row with Weight 3.
        Dim objectResultList As New SimpleStringList
        j5 = 0
        While j5 <= planetList.Counter
            ' A note counts as a public asset when its Weight is 2, Data2 is 0 and Data3 is 1. The
            ' private pass below uses the same test with Data3 = 0.
            If planetList.Weight(j5) = 2 _
            AndAlso planetList.Data2(j5) = 0 _
            And planetList.Data3(j5) = 1 Then

                objectTxt = planetList.Id(j5)
                ' FindNr returns the row index of an existing entry with this Id, or -1. That
                ' index decides between raising its Weight and adding a new row with Weight 1.
                locationCounter = objectResultList.FindNr(objectTxt, -1, -1, -1, -1, -1)
                If locationCounter > -1 Then
                    'add value
                    objectResultList.Weight(locationCounter) += 1
                Else
                    objectResultList.Add(objectTxt, 1, 0, 0, 0, 0, 0, True, False)
                End If
            End If
            j5 += 1
        End While


        i2 = i2 + 10
        i2 = i2 + IO_AddTextAndReturnHeight("Public Assets", x2, i2, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        i2 = i2 + 10

        temp2 = i2
        locationCounter = 0
        j5 = 0
        ' locationCounter is reused as the count of rows drawn, so the column header is drawn
        ' once, just before the first asset with a positive count. With no assets, only the
        ' section title appears.
        While j5 <= objectResultList.Counter
            objectTxt = objectResultList.Id(j5)
            ' popTotal is reused to hold the asset count for this row, and the Quantity column
            ' sits 400 px to the right.
            popTotal = objectResultList.Weight(j5)
            If popTotal > 0 Then
                locationCounter += 1
                If locationCounter = 1 Then
                    IO_AddText("Asset Type", x2, i2, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    i2 = i2 + IO_AddTextAndReturnHeight("Quantity", x2 + 400, i2, 200, IO_ColNr.Black, IO_FontNr.RegularBold)
                End If

                'draw text
                IO_AddText(objectTxt, x2, i2, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                i2 = i2 + IO_AddTextAndReturnHeight(popTotal.ToString, x2 + 400, i2, 200, IO_ColNr.Black, IO_FontNr.Regular)

            End If
            j5 += 1
        End While

        'assets section
        objectResultList = New SimpleStringList
        j5 = 0
        While j5 <= planetList.Counter
            ' Private assets are the zone notes with Weight 2, Data2 0 and Data3 0.
            If planetList.Weight(j5) = 2 _
            AndAlso planetList.Data2(j5) = 0 _
            And planetList.Data3(j5) = 0 Then

                objectTxt = planetList.Id(j5)
                locationCounter = objectResultList.FindNr(objectTxt, -1, -1, -1, -1, -1)
                If locationCounter > -1 Then
                    'add value
                    objectResultList.Weight(locationCounter) += 1
                Else
                    objectResultList.Add(objectTxt, 1, 0, 0, 0, 0, 0, True, False)
                End If
            End If
            j5 += 1
        End While


        i2 = i2 + 10
        i2 = i2 + IO_AddTextAndReturnHeight("Private Assets", x2, i2, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        i2 = i2 + 10

        temp2 = i2
        locationCounter = 0
        j5 = 0
        ' Drawn in the same way as the public table, with the header written only before the first
        ' asset that has a positive count.
        While j5 <= objectResultList.Counter
            objectTxt = objectResultList.Id(j5)
            popTotal = objectResultList.Weight(j5)
            If popTotal > 0 Then
                locationCounter += 1
                If locationCounter = 1 Then
                    IO_AddText("Asset Type", x2, i2, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    i2 = i2 + IO_AddTextAndReturnHeight("Quantity", x2 + 400, i2, 200, IO_ColNr.Black, IO_FontNr.RegularBold)
                End If

                'draw text
                IO_AddText(objectTxt, x2, i2, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                i2 = i2 + IO_AddTextAndReturnHeight(popTotal.ToString, x2 + 400, i2, 200, IO_ColNr.Black, IO_FontNr.Regular)

            End If
            j5 += 1
            End While


    End Sub

    ''' <summary>
    ''' Draws the military report. It walks every unit of the regime and tallies units per category
    ''' in unitList and troops per troop type in weaponList. It then draws group totals, one table
    ''' per troop group and a table of unit categories.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_OtherRegimeMilitary(ByVal storyId As Int32, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim tempString As String = ""

        Dim sourceKey As String = "SE_Data"

        Dim n As Integer = 0
        Dim i2 As Integer = 0
        Dim j2 As Integer = 0
        Dim k2 As Integer = 0

        Dim langstringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 144, 0, 0))
        ' Cleared before drawing, as in the economy report, so the early return also leaves 0.
        game.EditObj.se1_ExecReturnValue = 0
        Dim tempStringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sourceKey, 388, 0, 0))
        Dim stringlistId2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 190, 0, 0))
        Dim stringlistId3 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sourceKey, 297, 0, 0))
        Dim character_list As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 143, 0, 0))
        Dim featureListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 237, 0, 0))
        Dim pop_list As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 123, 0, 0))
        Dim urbanList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 160, 0, 0))
        Dim PopList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 157, 0, 0))
        Dim regimeInsightList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 210, 0, 0))
        Dim expTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 196, 0, 0))
        Dim systemList As Int32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 148, 0, 0))
        Dim playerIntListID As Int32 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sourceKey, 275, 0, 0))
        Dim characterListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sourceKey, 202, 0, 0))
        Dim ioListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim regimeId As Integer = instance1id
        ' An instance1id of 0 or below means the regime whose turn it is.
        If instance1id < 1 Then regimeId = game.Data.RegimeObj(game.Data.Turn).id

        ' r is the RegimeObj index. The unit loop below compares each unit's Regime with this
        ' index, not with regimeId.
        Dim r As Integer = game.HandyFunctionsObj.GetRegimeByID(regimeId)
        If r = -1 Then
            Dim lTempX As Integer = 0
            Dim lTempY As Integer = 50
            IO_AddClear()
            tempString = "Sir,"
            tempString += vbCrLf
            tempString += vbCrLf
            tempString += "This Regime seems to exist no longer... our apologies."
            IO_AddText(tempString, lTempX, lTempY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Return
        End If

        Dim rNew As Integer = r
        Dim myEpId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim expTblId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim charList2Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 388, 0, 0))
        Dim jobStringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 275, 0, 0))

        'get intel level
        Dim int As Int32 = Val(game.Data.StringListObj(jobStringListId).GetData3(0, regimeId, 1, game.Data.RegimeObj(rNew).id, 2, "recon", 3))
        If game.Data.FOWOn = False Then int = 999
        If regimeId = game.Data.RegimeObj(game.Data.Turn).id Then int = 999

        'get contact level
        Dim posMemory As Int32 = Val(game.Data.StringListObj(character_list).GetData(0, game.Data.RegimeObj(rNew).id, 1))

        'get variables needed
        Dim rId As Int32 = game.Data.RegimeObj(rNew).id
        Dim regimeName As String = game.Data.RegimeObj(rNew).Name
        Dim characterId As Integer = -1
        IO_AddClear()

        ' Same stamp and symbol placement as the economy report, skipped for sprite names that
        ' contain "trans.".
        If InStr(game.Data.RegimeObj(rNew).SymbolSpriteName, "trans.") < 1 Then
            IO_AddTemporaryPic(510, 0, 240, 240, "shadow/interface/stamp1.png", System.Drawing.Color.FromArgb(58, 0, 0, 0), 15)
            IO_AddTemporaryPic(550, 40, 160, 160, game.Data.RegimeObj(rNew).SymbolSpriteName, System.Drawing.Color.FromArgb(58, 0, 0, 0), 15)
        End If

        Dim reportHeader As String = regimeName + " Military Report"

        Dim oListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sourceKey, 184, 0, 0))
        Dim characterId2 As Integer = Val(game.Data.StringListObj(oListId).GetData2(1, 30, 2, regimeId, 0))

        If characterId2 < 1 Then characterId2 = Val(game.Data.StringListObj(oListId).GetData2(1, 32, 2, regimeId, 0))

        ' characterId is -1 here, so the ElseIf branch runs whenever no positive character is
        ' found in the list. j2 takes the y position returned by Helper_TextIntro.
        If characterId2 > 0 Then
            characterId = Helper_GetCharacterId(regimeId, 5, characterId2, -1, -1)
            j2 = Helper_TextIntro(reportHeader, 1, characterId2, 1)
        ElseIf characterId < 1 Then
            j2 = Helper_TextIntro(reportHeader, 0, -1, 1)
            characterId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
        End If


        Dim charResultId2 As Integer = characterId

        Dim i5 As Integer = 0

        ' In this method i2 is the x position (0) and j2 is the y position. Unlike the economy
        ' report, j2 gets no 30 px minimum and only a 5 px gap.
        i2 = i5

        j2 = j2 + 5
        tempString = "Sir,"
        tempString += vbCrLf
        tempString += vbCrLf
        If regimeId = game.Data.RegimeObj(game.Data.Turn).id Then
            tempString += "Here we provide you with some complementary info on our own regime as well."
        Else
            tempString += "Spies, our military and diplomats have supplied us with some intell on the military forces of this regime."
        End If
        j2 = j2 + IO_AddTextAndReturnHeight(tempString, i2, j2, 800, IO_ColNr.Black, IO_FontNr.Regular)

        ' Both lists are keyed by integer id. unitList gets weight 1 per unit under its category
        ' id, and weaponList gets a troop quantity under each troop-type id, with the troop group
        ' stored in Data1.
        Dim unitList As New SimpleList

        Dim weaponList As New SimpleList

        'first find actual total forces
        Dim u As Integer = 0
        ' Every unit slot from 0 through UnitCounter is checked. Only units owned by index r that
        ' have a historical record (Historical > -1) and PreDef = -1 are counted.
        While u <= game.Data.UnitCounter

            Dim tId As Integer = game.Data.UnitObj(u).Historical
            If game.Data.UnitObj(u).Regime = r _
            AndAlso tId > -1 _
            AndAlso game.Data.UnitObj(u).PreDef = -1 Then
                ' Historical variable 2 is the category key that the Units table looks up in the
                ' feature list. Variable 11 decides the first sentinel category.
                Dim tName As Integer = game.Data.HistoricalUnitObj(tId).GiveHisVarValue(2)
                Dim hqatm As Integer = game.Data.HistoricalUnitObj(tId).GiveHisVarValue(11)

                'we need to split in different headquarter sections
                If hqatm > 0 Then
                    'add atm hq to unit list
                    unitList.AddWeight(999999, 1, 0, 0, 0, 0, 0, True, False, False)
                Else
                    If game.Data.HistoricalUnitObj(tId).Type >= tHistUnitType.SHQ Then
                        unitList.AddWeight(999998, 1, 0, 0, 0, 0, 0, True, False, False)
                    Else
                        If game.Data.HistoricalUnitObj(tId).BattleGroup > 0 Then
                            unitList.AddWeight(999997, 1, 0, 0, 0, 0, 0, True, False, False)
                        Else
                            If game.Data.HistoricalUnitObj(tId).Type = tHistUnitType.OHQ _
                            And game.Data.HistoricalUnitObj(tId).TempVar1 = 1 Then
                                unitList.AddWeight(999996, 1, 0, 0, 0, 0, 0, True, False, False)
                            Else
                                unitList.AddWeight(tName, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                    End If
                End If

                'check if it has troops then -> add amounts
                For n = 0 To game.Data.UnitObj(u).SFCount

                    ' Each subformation entry from 0 through SFCount adds Qty times its type's
                    ' Ratio under the type id, tagged with the type's UnitGroup. For example, Qty
                    ' 4 with Ratio 5 adds 20.
                    Dim sftId As Integer = game.Data.UnitObj(u).SFList(n)
                    'Get troop type
                    'add
                    weaponList.AddWeight(game.Data.SFObj(sftId).Type, game.Data.SFObj(sftId).Qty * game.Data.SFTypeObj(game.Data.SFObj(sftId).Type).Ratio, game.Data.SFTypeObj(game.Data.SFObj(sftId).Type).UnitGroup, 0, 0, 0, 0, True, False, False)

                Next

            End If
            u += 1
        End While

        ' Both lists are reordered here, and every table below is drawn in this order, not in the
        ' order units were found.
        unitList.ReverseSortHighSpeed(False)
        weaponList.ReverseSortHighSpeed(False)

        ' Twenty slots, indexed by UnitGroup 0 to 19. For example, weaponList entries in group 2
        ' with weights 20 and 6 give summary(2) = 26. A group outside 0 to 19 is left out here,
        ' and it also never matches gg below, so those troops appear in no table.
        Dim summary(19) As Integer
        For n = 0 To weaponList.Counter
            If weaponList.Data1(n) >= 0 And weaponList.Data1(n) <= 19 Then
                summary(weaponList.Data1(n)) += weaponList.Weight(n)
            End If
        Next

        j2 = j2 + 5
        j2 = j2 + 5
        ' Total Force table. The quantity is drawn at x 0 and the group name at x 70, one row per
        ' group with a positive total.
        tempString = "Total Force"
        j2 = j2 + IO_AddTextAndReturnHeight(tempString, i2, j2, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        j2 = j2 + 10
        k2 = j2

        Dim counter As Integer = 0
        For n = 0 To 19
            If summary(n) > 0 Then
                counter += 1
                ' Group names come from TempString(400 + group). A suffix is added for groups 8
                ' and 9 (" Aircraft"), 2 (" Vehicles") and 3 (" & AFVs"), and the per-group
                ' headings below use the same rule.
                tempString = game.Data.TempString(400 + n)
                If n = 8 Or n = 9 Then tempString += " Aircraft"
                If n = 2 Then tempString += " Vehicles"
                If n = 3 Then tempString += " & AFVs"
                Dim popTotal As Integer = summary(n)

                'draw text
                IO_AddText(tempString, i2 + 70, j2, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                j2 = j2 + IO_AddTextAndReturnHeight(popTotal.ToString, i2, j2, 200, IO_ColNr.Black, IO_FontNr.Regular)

            End If
        Next

        Dim gg As Integer = 0
        Dim nn As Integer = 0
        ' For each group, the first pass counts its entries in nn, so the heading and table are
        ' drawn only for groups that have troops. The second pass draws those troop types.
        For gg = 0 To 19

            nn = 0
            For n = 0 To weaponList.Counter
                If weaponList.Data1(n) = gg Then
                    nn += 1
                End If
            Next

            If nn > 0 Then
                'we have something to draw
                j2 += 5
                j2 += 5

                tempString = game.Data.TempString(400 + gg)
                If gg = 8 Or gg = 9 Then tempString += " Aircraft"
                If gg = 2 Then tempString += " Vehicles"
                If gg = 3 Then tempString += " & AFVs"
                j2 = j2 + IO_AddTextAndReturnHeight(tempString, i2, j2, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
                j2 = j2 + 10

                k2 = j2

                ' counter is reset for each group, so every group table gets its own Troop Type /
                ' Qty header row.
                counter = 0
                For n = 0 To weaponList.Counter
                    If weaponList.Data1(n) = gg Then
                        counter += 1
                        If counter = 1 Then
                            IO_AddText("Troop Type", i2 + 70, j2, 600, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                            j2 = j2 + IO_AddTextAndReturnHeight("Qty", i2, j2, 200, IO_ColNr.Black, IO_FontNr.RegularBold)
                        End If

                        ' weaponList ids are SFTypeObj indexes, which is why the id can pick the
                        ' troop type's name directly.
                        tempString = game.Data.SFTypeObj(weaponList.Id(n)).Name
                        Dim popTotal As Integer = weaponList.Weight(n)

                        'draw text
                        IO_AddText(tempString, i2 + 70, j2, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        j2 = j2 + IO_AddTextAndReturnHeight(popTotal.ToString, i2, j2, 200, IO_ColNr.Black, IO_FontNr.Regular)
                    End If
                Next

            End If

        Next


        j2 = j2 + 10
        tempString = "Units"
        j2 = j2 + IO_AddTextAndReturnHeight(tempString, i2, j2, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        j2 = j2 + 10
        k2 = j2

        ' Every unitList entry increments counter, so the header row comes right before the first
        ' category.
        counter = 0
        For n = 0 To unitList.Counter
            counter += 1
            If counter = 1 Then
                IO_AddText("Unit Type", i2 + 50, j2, 600, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                j2 = j2 + IO_AddTextAndReturnHeight("Qty", i2, j2, 200, IO_ColNr.Black, IO_FontNr.RegularBold)
            End If
            ' Sentinel ids map to fixed labels. Any other id is a category key whose name is read
            ' from column 1 of the feature list row with that key in column 0.
            If unitList.Id(n) = 999999 Then
                tempString = "Militia"
            Else
                If unitList.Id(n) = 999998 Then
                    tempString = "SHQ"
                Else
                    If unitList.Id(n) = 999997 Then
                        tempString = "Battlegroup"
                    Else
                        If unitList.Id(n) = 999996 Then
                            tempString = "Air Command"
                        Else
                            tempString = game.Data.StringListObj(featureListId).GetData(0, unitList.Id(n), 1)
                        End If
                    End If
                End If
            End If
            ' popTotal is the number of units tallied for this category. When column 2 of the
            ' matching feature list row is 1, " (HQ)" is appended to the label.
            Dim popTotal As Integer = unitList.Weight(n)

            'draw text
            If CInt(Val(game.Data.StringListObj(featureListId).GetData(0, unitList.Id(n), 2))) = 1 Then
                tempString += " (HQ)"
            End If
            IO_AddText(tempString, i2 + 50, j2, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            j2 = j2 + IO_AddTextAndReturnHeight(popTotal.ToString, i2, j2, 200, IO_ColNr.Black, IO_FontNr.Regular)

        Next

	End Sub

End Class
