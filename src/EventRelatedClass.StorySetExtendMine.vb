' Builds the choice screen for story 158, which offers to extend a mine in the zone given by
' instance1id. It first resolves string lists and hex library variables from the "SE_Data" library
' and picks a narrating character, falling back to the best miner. It then scans every map hex for
' undiscovered mines in that zone that can still go down a level. Each mine is shown with a seeded
' difficulty figure and a button that passes its encoded coordinates to the click event from
' "SE_Present" 517. Layout relies on one running y coordinate that each text block advances.
Imports System.Math
Imports SharpDX.Mathematics.Interop

Partial Public Class EventRelatedClass

    '----------------
    '***GAME EVENTS***
    '----------------

#Region "VisitorStories"

#Region "StoryId = 158"
    'Class Mine (Extend)
    Public Sub ExecHardcodedStory_SetExtendMine(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        ' Scratch value reused twice: first the hex zone id during the map scan, then the
        ' council's administrative value inside the listing loop.
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim data1 As Integer
        Dim data2 As Integer
        Dim data3 As Integer
        Dim data4 As Integer
        Dim data5 As Integer
        Dim MinesLibId As Integer
        Dim MiningEase As Integer
        Dim MiningType As Integer
        Dim MiningReserve As Integer
        Dim MiningDiscovery As Integer

        ' Every string list lookup and hex library variable below is resolved against this library
        ' name.
        Dim LibName As String = "SE_Data"

        'Get the Library for subsequent functions
        Dim libno As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        'Find the current player
        Dim playerid As Integer = game.Data.RegimeObj(game.Data.Turn).id

        '******************
        'DEFINE STRINGLIST ID's FOR READABILITY LATER
        '******************
        Dim stringlist_historicevents As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 191, 0, 0))
        Dim stringlist_charactertitles As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 196, 0, 0))
        Dim stringlist_charactertype As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 204, 0, 0))

        Dim stringlist_anydispersal As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 191, 0, 0))
        Dim stringlist_potloc_mining As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 123, 0, 0))
        Dim stringlist_resourcestored As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 148, 0, 0))
        Dim stringlist_potlocs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 144, 0, 0))
        Dim stringlist_characters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 184, 0, 0))
        Dim stringlist_charactertitles_educationok As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 185, 0, 0))
        Dim stringlist_charactertype_taskfocus As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 189, 0, 0))
        Dim stringlist_charactertype_spokesperson As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 188, 0, 0))
        Dim stringlist_charactertype_portfolios As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 186, 0, 0))
        Dim stringlist_charactertype_portfolios_crimepunishment As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 190, 0, 0))
        Dim stringlist_charactersthink As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 187, 0, 0))

        '******************
        Dim MyList As SimpleList = New SimpleList
        ' Serves as the loop index over MinesList further down.
        Dim counter As Integer = 0
        Dim found As Boolean = False
        '******************
        'STORY-SPECIFIC VARIABLES: must reside here as used in recursion. so would lose their value before Exec Event!
        Dim characternr As Integer
        ' Computed before the speaker lookup so it is ready as the fallback narrator when no
        ' general or spokesperson is found.
        Dim bestcharid As Integer = Helper_GetCharacterId(playerid, CharacterType.Miner_Prof, 0, 0, -1)

        '+++++++
        'GENERIC CODES + HELPER EVENT
        '+++++++
        found = False

        '+++++++
        'DATA CHARACTER:ConnectedToTitle
        'check if connected to a character title
        Dim connectedtotitle As Integer = CInt(Val(game.Data.StringListObj(stringlist_characters).GetData2(1, 1, 2, playerid, 0)))
        '+++++++++++++++++++
        'CHARACTER + TITLE
        Dim rand As Integer = 1
        ' With rand fixed at 1 this always reads row 1; column 2 chooses general (1) or
        ' spokesperson (2). Any other value leaves characternr at its default 0, which then falls
        ' through to the best miner.
        Select Case CInt(Val(game.Data.StringListObj(stringlist_charactertype_spokesperson).GetData(0, rand, 2)))
            Case 1
                characternr = Helper_GetCharacterId(playerid, CharacterType.General_Prof, connectedtotitle, 0, -1)
            Case 2
                characternr = Helper_GetCharacterId(playerid, CharacterType.Spokesperson_Prof, connectedtotitle, 0, -1)
        End Select
        Dim [Type] As String = game.Data.StringListObj(stringlist_charactertype_spokesperson).GetData(0, rand, 1) ' What TITLE is assigned


        'check if a character found; if not take the best miner
        If characternr < 1 Then
            ' Covers both the unmatched Select case (0) and a helper result below 1.
            characternr = bestcharid
            found = True
        End If
        Dim charactertitle As String
        ' characternr is used directly as the row in the character titles list: column 2 first
        ' name, column 3 surname, column 4 description.
        Dim firstname As String = game.Data.StringListObj(stringlist_charactertitles).GetData(0, characternr, 2)
        Dim surname As String = game.Data.StringListObj(stringlist_charactertitles).GetData(0, characternr, 3)
        Dim description As String = game.Data.StringListObj(stringlist_charactertitles).GetData(0, characternr, 4)
        Dim jobtitle As String = Helper_GetCharacterJobTitle(characternr, False, False)

        '+++++++++++++++++++++++++++
        'HELPER EVENT FOR INTRO/EXTRO TEXT
        Dim requirementid As Integer = instance1id
        Dim header As String
        Dim story As String
        Dim clickevent As Integer
        ' Row instance1id of the mining location list supplies the zone name in column 7, which is
        ' used in the header, and a destination id in column 6.
        Dim kingdomname As String = game.Data.StringListObj(stringlist_potloc_mining).GetData(0, requirementid, 7)
        Dim characterplayer1name As String = surname & " " & description
        Dim destinationid As Integer = CInt(Val(game.Data.StringListObj(stringlist_potloc_mining).GetData(0, requirementid, 6)))
        Dim destinationloc As Integer = -1
        ' destinationloc stays -1 unless the stored id is positive.
        If destinationid > 0 Then
            destinationloc = game.HandyFunctionsObj.GetLocationByID(destinationid)
        End If

        'Define the Options 0 for this event:
        IO_AddHidden("STORYID", storyId)
        ' Hidden fields travel with the dialog, so the click event can recover which story and
        ' zone the choice belongs to.
        IO_AddHidden("INSTANCE1ID", instance1id)
        header = kingdomname & " Mine Extension"
        Helper_TextIntro(header, CharacterMode.Advisor, connectedtotitle, 0)


        '******************
        'PHASE 1 EVENT SET BY GENERIC CODE: REPLACE TEXT WHICH IS APPROPRIATE TO YOUR EVENT!
        '******************
        'include character name if message comes from a customized group
        characterplayer1name = surname & " " & description

        '*************
        'RETRIEVE MINES THAT CAN BE EXTENDED
        'keep all that are not discovered yet and not at the max depth yet
        Dim MinesList As SimpleList = New SimpleList
        ' Library variable indexes are looked up once here, so the per-hex reads below use an
        ' index instead of a name search.
        MinesLibId = game.Data.FindLibVar("Zones", LibName) : MiningEase = game.Data.FindLibVar("MiningEase", LibName) : MiningType = game.Data.FindLibVar("MiningType", LibName) : MiningReserve = game.Data.FindLibVar("MiningReserve", LibName) : MiningDiscovery = game.Data.FindLibVar("MiningDiscovery", LibName)
        ' Rows are added with x in the outer loop, so mines are listed column by column, top to
        ' bottom within each column.
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                a = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(MinesLibId)
                ' Only hexes whose zone variable equals instance1id are considered.
                If a = instance1id Then

                    data1 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(MiningType)
                    ' A mining type of 0 or less means the hex has no mine.
                    If data1 >= 1 Then
                        'check the mine is not discovered yet otherwise it cannot be left too empty
                        data5 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(MiningDiscovery)
                        ' Mines with a discovery value of 1 or more are left out.
                        If data5 < 1 Then
                            data2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(MiningEase)
                            data4 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(MiningReserve)
                            ' Level 1 is the lowest ease, so an ease of 3 is listed while an ease
                            ' of 1 is skipped. Entries store x as Id, y as Weight, type as Data1,
                            ' ease as Data2 and reserve as Data3.
                            If data2 > 1 Then
                                'moving to a lower Dig level is possible...
                                MinesList.Add(x, y, data1, data2, data4, 0, 0, False, False)
                            End If
                            'Mine available
                        End If
                        'mine type available
                    End If
                    'Mine ZONE
                End If
            Next
        Next

        'HEADER
        Dim yheader_start As Integer = 120
        story = "Sir," & vbCrLf & vbCrLf
        ' SimpleList.Counter is the last index, so -1 means no mine qualified.
        If MinesList.Counter > -1 Then
            story = story & "Extending a mine by peripheral exploitation will increase our reserves, but very probably reduce efficiency. Which Mine would you like to extend?"
        Else
            story = story & "There are no mines extendable by peripheral exploitation in our Zone. Note that eligble Mines must have reserves left and cannot be on the lowest level yet."
        End If
        ' The returned text height moves the start point down so the next block does not overlap.
        yheader_start = yheader_start + IO_AddTextAndReturnHeight(story, 0, yheader_start, 800, IO_ColNr.Black, IO_FontNr.Regular)

        '**********************
        'CALC INTRO
        '**********************
        yheader_start = yheader_start + 10

        '******************
        'DETAILS
        '******************
        Dim xpos_icons As Integer
        Dim itemcounter As Integer

        ' Together with the previous step this leaves a 30 pixel gap between the intro and the
        ' first mine row.
        yheader_start = yheader_start + 20
        xpos_icons = 0
        '*****
        clickevent = CheckGetEventByLib("SE_Present", 517, 0, 0)
        ' When the list is empty, Counter is -1 and no rows or buttons are drawn.
        For counter = 0 To MinesList.Counter
            itemcounter = itemcounter + 1

            '++++++++++++++++++++
            'INDIVIDUAL MINE LISTING
            '+++++++++++++++++++++
            'display
            Select Case MinesList.Data1(counter)
                ' charactertitle is reused here as the resource label for the mine type; unknown
                ' type codes read "Unknown".
                Case 1 : charactertitle = "Oil"
                Case 2 : charactertitle = "Metal"
                Case 3 : charactertitle = "Rare Metals"
                Case 4 : charactertitle = "Radioactives"
                Case 5 : charactertitle = "Water"
                Case Else : charactertitle = "Unknown"
            End Select


            'Mine Difficulty Test
            Dim RanGen As Random = New Random(CInt(game.Data.GameID / 100 * MinesList.Id(counter) + MinesList.Weight(counter) + MinesList.Data2(counter) * 1000))
            ' The seed combines GameID, x, y and ease, so the same mine shows the same roll each
            ' time the screen opens. Example: GameID 5000, x 3, y 7, ease 4 gives 150 + 7 + 4000 =
            ' 4157. Next returns 50 to 149.
            Dim diceroll As Integer = RanGen.Next(50, 150)

            'lower difficulty of exploitation level 10 (otherwise max 50 difficult)
            diceroll = diceroll + ((10 - MinesList.Data2(counter)) * 5)

            'Administrative prowess of council to lower building costs
            a = CInt(Val(game.Data.StringListObj(stringlist_charactersthink).GetData2(0, 117, 1, playerid, 2)))
            'modify difficulty level depending on administrative prowess
            If a > 0 Then diceroll = diceroll - CInt(a / 2)
            'always minimum of 50 to extend
            If diceroll < 50 Then diceroll = 50


            story = charactertitle & " Mine (" & MinesList.Id(counter).ToString & "," & MinesList.Weight(counter).ToString & ") " _
                 & "Reserves: " & MinesList.Data3(counter).ToString _
                 & ", Ease of mining: Level " & MinesList.Data2(counter).ToString _
                 & ", Difficulty to Extend: " & diceroll.ToString
            ' Encodes the hex as x*1000 + y, so x 3 and y 7 become 3007. This only splits back
            ' cleanly while y stays below 1000.
            data1 = MinesList.Id(counter) * 1000 + MinesList.Weight(counter)

            ' Each mine row takes 65 pixels: the text line, then the button 22 pixels below it.
            IO_AddText(story, xpos_icons, yheader_start, 1000, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ' The encoded hex goes out as the CHOICE value, together with the click event resolved
            ' before the loop.
            IO_AddButton("Extend Mine", xpos_icons, yheader_start + 22, 220, "CHOICE", data1, 0, "Choose this Mine!", clickevent, 0)


            '+++++++++++
            'increase y
            yheader_start = yheader_start + 65
        Next


        '++++++++++++++++++++++
        'EXTRO TEXT
        '++++++++++++++++++++++
        story = Helper_TextExtro(CharacterMode.Advisor, connectedtotitle)
        ' The closing text starts at the y coordinate left after the last mine row, or after the
        ' intro when no row was drawn.
        IO_AddText(story, 0, yheader_start, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub
#End Region


#End Region


End Class
