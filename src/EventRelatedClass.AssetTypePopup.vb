' Builds an information popup from a set of string-list tables and the IO_ output calls, choosing
' one of three layouts from UDS keys: a hex perk, a free-folk settlement, or an asset type with
' every level in its line. Hidden fields written early carry the asset, type and return event into
' the next round-trip. The Exit button sets TAB to 99, so the following call clears the output and
' returns. For a normal asset type, each level gets its own block of cost, upkeep and production
' text, and the asset's start-of-turn log is shown beside them when the asset belongs to the
' regime given by game.Data.Turn.
Partial Public Class EventRelatedClass

    Public Sub Hardcoded_Gui_AssetType_Popup(ByVal feedback As Integer)

        ' The name is bracketed because Lib is a Visual Basic keyword. Every table below is looked
        ' up in this library by its number.
        Dim [lib] As String = "SE_Data"

        Dim TempString As String
        Dim i As Integer
        Dim j As Integer


        ' CheckStringlistID resolves a library name and number to a list ID, and GetStringListByID
        ' turns that ID into the index used with game.Data.StringListObj.
        Dim stringlistID_assets As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 148, 0, 0))
        Dim stringlistID_assetLog As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 241, 0, 0))
        Dim stringlistID_assetType As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 144, 0, 0))
        Dim DefaultAssetList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 150, 0, 0))

        Dim HasImprov As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 145, 0, 0))
        Dim HasUpkeep As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 146, 0, 0))
        Dim HasProduction As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 147, 0, 0))
        Dim stringlistID_tiles As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 149, 0, 0))
        Dim stringlistID_assetLevel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 362, 0, 0))
        Dim stringlistID_connectionTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 188, 0, 0))
        Dim stringlistID_effectAssetType As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 187, 0, 0))
        Dim ConnectionProduced As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 190, 0, 0))
        Dim stringlistID_effectAssetLevel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 197, 0, 0))

        Dim HasTech As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 199, 0, 0))
        Dim HasResources As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 198, 0, 0))
        Dim HasUnitProduction As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 203, 0, 0))
        Dim eventEffectsList As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID([lib], 258, 0, 0))
        Dim HasUnitMerge As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 225, 0, 0))

        Dim UpgradeList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 227, 0, 0))
        Dim ConvertList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 226, 0, 0))
        Dim ShoppingList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 228, 0, 0))
        Dim ImprovReplaced As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 229, 0, 0))

        Dim ConnectionRequired As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 230, 0, 0))
        Dim ConnectionUpkeep As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 349, 0, 0))
        Dim ConnectionExtension As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 348, 0, 0))

        Dim LevelEffectAssignments As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 231, 0, 0))
        Dim LevelEffectAssignmentsStrings As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 232, 0, 0))

        Dim CapPoolLogging As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 169, 0, 0))

        Dim AssetGroups As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 168, 0, 0))
        Dim AssetGroupAssignments As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 363, 0, 0))

        Dim HexPerkList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID([lib], 381, 0, 0))

        ' These two are left as raw IDs from CheckStringlistID and are not converted to
        ' StringListObj indices.
        Dim ListID_LogAssetChange As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim ListID_LOGS As Integer = CheckStringlistID("SE_Present", 165, 0, 0)

        Dim IO_Column As IO_ColNr = IO_ColNr.White

        Dim EventID As Integer = game.Data.FindEventPic("", 1, "SE_Present")


        ' All four inputs come from UDS keys set by the caller or by hidden fields from an earlier
        ' pass. Val turns the stored text into a number, and a tab below 1 falls back to tab 1.
        Dim AssetID As Integer = Val(CheckUDSKey("ASSETID", "", 0, 0))
        Dim AssetType As Integer = Val(CheckUDSKey("ASSETTYPEID", "", 0, 0))
        Dim ReturnEventID As Integer = Val(CheckUDSKey("RETURNEVENTID", "", 0, 0))
        Dim CurrentTab As Integer = Val(CheckUDSKey("TAB", "", 0, 0))

        If CurrentTab < 1 Then CurrentTab = 1

        Dim TempInt As Integer
        Dim TempInt2 As Integer
        Dim TempInt3 As Integer
        Dim TempInt4 As Integer
        Dim TempString2 As String
        Dim TitleLine As String
        Dim HeaderLine As String
        Dim MainLine As String
        Dim HelpText As String

        Dim AssetRegime As Integer = -1

        ' The type is read from the asset row only when the caller gave no type and AssetID is a
        ' real asset below the encoded ranges. Columns 3 and 4 of the asset row give the hex,
        ' whose Regime later decides whether the log is shown. AssetRegime stays -1 otherwise.
        If AssetType < 1 And AssetID > 0 And AssetID < 9000000 Then
            AssetType = Val(game.Data.StringListObj(stringlistID_assets).GetData(9, AssetID, 1))
            TempInt = Val(game.Data.StringListObj(stringlistID_assets).GetData(9, AssetID, 3))
            TempInt2 = Val(game.Data.StringListObj(stringlistID_assets).GetData(9, AssetID, 4))
            AssetRegime = game.Data.MapObj(0).HexObj(TempInt, TempInt2).Regime
        End If

        Dim LogTurn As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim StartTurn As Integer = game.Data.Turn

        ' Setting POPUP to 1 and clearing the output happen before the tab-99 check, so closing
        ' also leaves an empty output list.
        SetUDSKey("POPUP", 1)

        IO_AddClear()
        If CurrentTab = 99 Then
            Return
            'exit code to close popup
        End If

        ' These hidden fields come back as UDS keys on the next call, so level buttons and the
        ' Exit button keep the asset context and the return event.
        IO_AddHidden("ASSETTYPEID", AssetType)
        If AssetID > 0 Then
            IO_AddHidden("ASSETID", AssetID)
        End If

        IO_AddHidden("FROMPOPUP", 1)
        If ReturnEventID > 0 Then
            IO_AddHidden("RETURNEVENTID", ReturnEventID)
        End If

        Dim AssetPerk As Integer = 0
        Dim AssetFolk As Integer = 0

        ' Asset IDs from 9,000,000 up to 14,999,999 encode a hex perk as list and index. For
        ' example, 9012034 gives 12034, so the list is 12 and the index is 34, and both are passed
        ' to CheckLibVarHex. AssetID is reset to 0, so if no perk is found the asset-type path
        ' runs without the asset log.
        If AssetID >= 9000000 And AssetID < 15000000 Then
            Dim DistillAssetID As Integer = AssetID - 9000000
            Dim PerkListId As Integer = Math.Floor(DistillAssetID / 1000)
            Dim PerkIndex As Integer = DistillAssetID - (PerkListId * 1000)
            Dim PerkID As Integer = game.EventRelatedObj.CheckLibVarHex(PerkListId, PerkIndex, [lib], "perk")
            AssetPerk = PerkID
            AssetID = 0
        End If

        ' IDs from 15,000,000 up to 15,999,999 encode a free-folk entry in the same way. For
        ' example, 15002007 gives list 2 and index 7. AssetID keeps its value here.
        If AssetID >= 15000000 And AssetID < 16000000 Then
            Dim DistillAssetID As Integer = AssetID - 15000000
            Dim FolkListId As Integer = Math.Floor(DistillAssetID / 1000)
            Dim FolkIndex As Integer = DistillAssetID - (FolkListId * 1000)
            Dim FolkID As Integer = game.EventRelatedObj.CheckLibVarHex(FolkListId, FolkIndex, [lib], "freefolk")
            AssetFolk = FolkID
        End If

        ' Layout origin. Headers are drawn 82 above TempY, so the first lines sit above this
        ' point.
        Dim TempX As Integer = 50
        Dim TempY As Integer = 50

        ' Translucent cyan (alpha 24) used to highlight the level block that matches the viewed
        ' asset type.
        Dim ProgressBarColor As Color = Color.FromArgb(24, 0, 255, 255)

        If AssetPerk > 0 Then

            HexPerkList = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID([lib], 381, 0, 0))

            ' In the perk table, row AssetPerk supplies the image (column 13), the name (column 1)
            ' and the description (column 7).
            Dim ImageId As Integer = Val(game.Data.StringListObj(HexPerkList).GetData(0, AssetPerk, 13))

            TitleLine = ""
            MainLine = ""
            HeaderLine = ""

            HeaderLine = game.Data.StringListObj(HexPerkList).GetData(0, AssetPerk, 1)
            MainLine = game.Data.StringListObj(HexPerkList).GetData(0, AssetPerk, 7) & vbCrLf & vbCrLf

            HelpText = "This is a Hex Perk"

            MainLine += "A Hex Perk is completely independent from your Public and Private Economy and delivers as long as it is connected to the Zone City."

            ' The vertical steps are the same in all three layouts: header, then 45 down, help
            ' text 24 above TempY, then 35 down. The picture and body text share one row, with the
            ' text 180 to the right.
            IO_AddText(HeaderLine, TempX, TempY - 82, 800, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
            TempY += 45

            IO_AddText(HelpText, TempX, TempY - 24, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            TempY += 35


            IO_AddEventPic(TempX, TempY, 133, ImageId)
            IO_AddText(MainLine, TempX + 180, TempY, 820, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            ' The perk layout ends here, without the Exit button or any level list.
            Return
        End If

        If AssetFolk > 0 Then

            Dim AssetFolkImage As Integer = 0

            ' The folk ID picks one of three sprite frames: 99 or less gives frame 0, 100 to 299
            ' gives frame 1, and anything higher gives frame 2.
            If AssetFolk <= 99 Then
                AssetFolkImage = 0
            ElseIf AssetFolk <= 299 Then
                AssetFolkImage = 1
            Else
                AssetFolkImage = 2
            End If

            HeaderLine = "Free Folk"
            HelpText = "This is a Free Folk settlement"
            MainLine += "Free Folk may live in your territories but they are completely outside of your control. If your Populace Happiness is good the Free Folk might migrate to the City to join you."

            IO_AddText(HeaderLine, TempX, TempY - 82, 800, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
            TempY += 45

            IO_AddText(HelpText, TempX, TempY - 24, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            TempY += 35

            ' Frames are 133x93 and spaced 135 apart starting at x = 1. For example, AssetFolk 150
            ' gives frame 1, so the source rectangle starts at x 136.
            Dim DrawRect As Rectangle = New Rectangle(1 + (135 * AssetFolkImage), 11, 133, 93)
            Dim ImageId As Integer = game.Data.FindEventPic(77, "SE_Asset")
            IO_AddEventPic(DrawRect, TempX, TempY - 22, 133, 93, ImageId, "", -1, "", 0, 0)

            IO_AddText(MainLine, TempX + 180, TempY, 820, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            Return
        End If

        ' Asset-type path. Row AssetType of the type table gives the name (column 1), the level
        ' number (column 2), placement (3), group (5), sprite image (8), the shared line key (14),
        ' tech text (6) and the level-limiting stat (26).
        HeaderLine = game.Data.StringListObj(stringlistID_assetType).GetData(0, AssetType, 1)
        TempString = HeaderLine
        IO_AddText(HeaderLine, TempX, TempY - 82, 800, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        Dim RepresentField As Integer = Val(game.Data.StringListObj(stringlistID_assetType).GetData(0, AssetType, 2))


        Dim ControlType As Integer = Val(game.Data.StringListObj(stringlistID_assetType).GetData(0, AssetType, 3))
        Dim AssetGroup As Integer = Val(game.Data.StringListObj(stringlistID_assetType).GetData(0, AssetType, 5))
        Dim AssetImage As Integer = Val(game.Data.StringListObj(stringlistID_assetType).GetData(0, AssetType, 8))
        Dim LineIntersect As Integer = Val(game.Data.StringListObj(stringlistID_assetType).GetData(0, AssetType, 14))
        Dim AssetPic As Integer = Val(game.Data.StringListObj(stringlistID_assetType).GetData(0, AssetType, 16))
        Dim LevelTech As String = game.Data.StringListObj(stringlistID_assetType).GetData(0, AssetType, 26)
        Dim HelpText2 As String = game.Data.StringListObj(stringlistID_assetType).GetData(0, AssetType, 6)

        Dim LevelText As String = "Asset Description"
        ' Column 30 is read from row LineIntersect, not row AssetType, and only when the table has
        ' at least 30 columns. Otherwise the fixed text is kept.
        If game.Data.StringListObj(stringlistID_assetType).Width >= 30 Then
            LevelText = game.Data.StringListObj(stringlistID_assetType).GetData(0, LineIntersect, 30)
        End If

        TempY += 45

        ' The subtitle is built piece by piece. For example, group 1, level 2, placement 3 and
        ' stat "techlevel" give "Public - Level " plus the Roman numeral for 2, then " - Only in
        ' non-city hex - Level limit by Tech Level", then the level-limit sentence.
        If AssetGroup = 0 Then
            HelpText = "Private"
        Else
            HelpText = "Public"
        End If
        If RepresentField > 0 Then
            HelpText += " - Level " + game.HandyFunctionsObj.GetRomanNumerical(RepresentField)
        End If
        If ControlType = 0 Then
            HelpText += " - Only in city"
        ElseIf ControlType = 1 Then
            HelpText += " - City or non-city hex"
        ElseIf ControlType = 2 Then
            HelpText += " - City or non-City hex"
        ElseIf ControlType = 3 Then
            HelpText += " - Only in non-city hex"
        End If
        If LevelTech.ToLower = "culturelevel" Then
            LevelTech = "Civilisation Level"
        End If
        If LevelTech.ToLower = "techlevel" Then
            LevelTech = "Tech Level"
        End If
        If LevelTech.ToLower = "adminlevel" Then
            LevelTech = "Admin Level"
        End If
        ' Stat names of length 0 or 1 add nothing to the subtitle.
        If LevelTech.Length > 1 Then
            HelpText += " - Level limit by " & LevelTech
        End If

        Dim LevelLimit As Integer = 1
        ' The limit comes from column 32 when that column exists and is clamped to at least 1, so
        ' the level-limit sentence is added in every case.
        If game.Data.StringListObj(stringlistID_assetType).Width >= 32 Then
            LevelLimit = Val(game.Data.StringListObj(stringlistID_assetType).GetData(0, AssetType, 32))
        End If
        If LevelLimit < 1 Then LevelLimit = 1
        If LevelLimit >= 1 Then
            HelpText += " - Each City Level supports " & LevelLimit.ToString & " Asset Levels."
        End If

        IO_AddText(HelpText, TempX, TempY - 24, 990, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        ' Event 561 of SE_Present is the default target. IDExit keeps that default even when a
        ' return event overrides ReturnID, so the level tiles below still use it.
        Dim ReturnID As Integer = CheckGetEventByLib("SE_Present", 561, 0, 0)

        Dim IDExit As Integer

        IDExit = ReturnID
        If ReturnEventID > 0 Then
            ReturnID = CheckGetEventByLib("SE_Present", ReturnEventID, 0, 0)
        End If

        ' Clicking Exit sets TAB to 99 and runs ReturnID. The next call then returns right after
        ' clearing the output.
        IO_AddButton("Exit", 940, 30, 150, "TAB", 99, 0, "Click to close tech detail popup", ReturnID, 0)


        TempY += 1

        Dim StartY As Integer = TempY
        TitleLine = LevelText
        TempY += IO_AddTextAndReturnHeight(TitleLine, TempX, TempY, 950, IO_ColNr.Black, IO_FontNr.Regular)

        TitleLine = "Technology needed to construct:"
        MainLine = ""

        ' Each ConnectionProduced row is an id (column 0) and a name (column 1). A name is listed
        ' when the type's column-6 text contains "TECH.<id>>". For example, "TECH.12>" matches
        ' only the row with id 12.
        For j = 0 To game.Data.StringListObj(ConnectionProduced).Length

            TempInt = Val(game.Data.StringListObj(ConnectionProduced).Data(j, 0))
            If InStr(HelpText2, "TECH." & TempInt.ToString & ">") > 0 Then
                TempString2 = game.Data.StringListObj(ConnectionProduced).Data(j, 1)
                If MainLine.Length > 0 Then
                    MainLine += ", "
                End If
                MainLine += TempString2
            End If
        Next
        ' A "|" in the requirement text marks alternatives, so "A, B" is shown as "A or B".
        If InStr(HelpText2, "|") > 0 Then
            If InStr(MainLine, ",") > 0 Then
                MainLine = MainLine.Replace(", ", " or ")
            End If
        End If

        ' The technology block is drawn only when at least one tech matched.
        If MainLine.Length > 0 Then
            If MainLine.Length = 0 Then MainLine = "None"
            TempY += IO_AddTextAndReturnHeight(TitleLine, TempX, TempY, 450, IO_ColNr.Black, IO_FontNr.RegularBigger)

            TempY += IO_AddTextAndReturnHeight(MainLine, TempX, TempY, 450, IO_ColNr.Black, IO_FontNr.Regular)
        End If

        ' Every type row whose column 14 equals this type's LineIntersect is one level of the same
        ' line. It is stored with its type id and with the column-2 level number as weight, then
        ' sorted with SimpleList.Sort.
        Dim AssetLevels As New SimpleList

        For i = 0 To game.Data.StringListObj(stringlistID_assetType).Length
            TempInt = Val(game.Data.StringListObj(stringlistID_assetType).Data(i, 0))
            TempInt3 = Val(game.Data.StringListObj(stringlistID_assetType).Data(i, 2))
            TempInt2 = Val(game.Data.StringListObj(stringlistID_assetType).Data(i, 14))

            If TempInt2 = LineIntersect Then AssetLevels.Add(TempInt, TempInt3, 0, 0, 0, 0, 0, True, False)
        Next
        AssetLevels.Sort()

        TitleLine = ""
        ' The log column sits at x 800 and is 300 wide, starting at the same StartY as the level
        ' list.
        Dim IO_Offset As Integer = 300
        TempY += 24
        StartY = TempY
        TempX = 800
        ' The log is shown only for a concrete asset whose hex regime equals game.Data.Turn. Perk
        ' and encoded IDs are excluded because AssetID is 0 or AssetRegime stays -1 for them.
        If AssetID > 0 And AssetRegime = game.Data.Turn Then

            TitleLine = "Start of turn Asset Log"
            MainLine = ""
            For i = 0 To game.Data.StringListObj(stringlistID_assetLog).Length
                ' Each log row whose column 0 is this asset adds its column-2 text as a bullet
                ' line.
                If Val(game.Data.StringListObj(stringlistID_assetLog).Data(i, 0)) = AssetID Then MainLine += "•" + game.Data.StringListObj(stringlistID_assetLog).Data(i, 2) & vbCrLf
            Next
            ' Point counts are stored in hundreds, so appending "00" scales them. For example, "3
            ' popPoints" becomes "300 Population".
            MainLine = MainLine.Replace(" popPoints", "00 Population")
            MainLine = MainLine.Replace(" workerPoints", "00 Workers")
            ' A result shorter than two characters means no log rows matched.
            If MainLine.Length < 2 Then
                MainLine = "No logs available." & vbCrLf & "Could be New Asset or a Closed Asset."
            End If

            TempY += IO_AddTextAndReturnHeight(TitleLine, TempX, TempY, IO_Offset, IO_ColNr.Black, IO_FontNr.RegularBold)
            TempY += 10
            TempY += IO_AddTextAndReturnHeight(MainLine, TempX, TempY, IO_Offset, IO_ColNr.Black, IO_FontNr.Small)

        End If

        ' Return to the left column and the shared StartY, so the level list runs alongside the
        ' log.
        TempX = 50
        TempY = StartY

        For i = 0 To AssetLevels.Counter

            Dim LevelAssetID As Integer = AssetLevels.Id(i)
            TempInt2 = AssetLevels.Weight(i)

            ' The viewed level gets the highlight block. Every other level gets a clickable area
            ' that sets ASSETTYPEID to that level's type and runs IDExit, which reopens the popup
            ' on it.
            If RepresentField = AssetLevels.Weight(i) Then
                IO_AddTemporaryPic(TempX - 5, TempY + 3, 700, 120, "shadow/random/whiteblock3.png", ProgressBarColor, 0)
            Else
                IO_AddEventPic(TempX - 5, TempY + 3, 700, 120, -1, "Click to view this level", IDExit, "ASSETTYPEID", LevelAssetID, 0)
            End If


            ' The sprite frame is the level clamped to 1 through 5, minus one. For example, level
            ' 7 gives frame 4, which starts at x 541.
            Dim tmpInt As Integer = TempInt2
            If tmpInt > 5 Then tmpInt = 5
            tmpInt = tmpInt - 1
            If tmpInt < 0 Then tmpInt = 0

            Dim DrawRect As Rectangle = New Rectangle(1 + (135 * tmpInt), 11, 133, 93)
            IO_AddEventPic(DrawRect, TempX, TempY, 133, 93, AssetImage, "", -1, "", 0, 0)

            ' Column 13 is a round count. It is shown only when column 5 equals 1.
            TempInt3 = Val(game.Data.StringListObj(stringlistID_assetType).GetData(0, LevelAssetID, 13))
            TempInt4 = Val(game.Data.StringListObj(stringlistID_assetType).GetData(0, LevelAssetID, 5))
            Dim AssetLevelName As String = game.Data.StringListObj(stringlistID_assetType).GetData(0, LevelAssetID, 1)
            TitleLine = AssetLevelName & " Level " + game.HandyFunctionsObj.GetRomanNumerical(TempInt2)
            IO_AddText(TitleLine, TempX + 140, TempY, 700, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            Dim MyList As New SimpleStringList

            ' When rounds apply, the rounds entry is added first with weight 0, ahead of the
            ' per-round costs.
            Dim HasRounds As Boolean = TempInt3 > 0 And TempInt4 = 1
            If HasRounds Then MyList.Add(TempInt3.ToString + " rounds", 0, 0, 0, 0, 0, 0, True, False)

            ' DefaultAssetList rows are keyed by type (column 0) and hold a kind (column 1), an
            ' item (column 2) and an amount (column 3). Rows with an amount of 0 or less are
            ' skipped.
            For j = 0 To game.Data.StringListObj(DefaultAssetList).Length

                If Val(game.Data.StringListObj(DefaultAssetList).Data(j, 0)) = LevelAssetID Then
                    If Val(game.Data.StringListObj(DefaultAssetList).Data(j, 3)) > 0 Then

                        If Val(game.Data.StringListObj(DefaultAssetList).Data(j, 1)) = 1 Then
                            ' Kind 1 uses the item text as is. Kind 2 looks up the item's name in
                            ' column 2 of the tiles table and passes the item id as the second
                            ' argument of Add. Kinds 1 and 3 pass 998 and 999.
                            MyList.Add(game.Data.StringListObj(DefaultAssetList).Data(j, 3) & " " & game.Data.StringListObj(DefaultAssetList).Data(j, 2), 998, 0, 0, 0, 0, 0, True, False)
                        ElseIf Val(game.Data.StringListObj(DefaultAssetList).Data(j, 1)) = 2 Then
                            MyList.Add(game.Data.StringListObj(DefaultAssetList).Data(j, 3) & " " & game.Data.StringListObj(stringlistID_tiles).GetData(0, game.Data.StringListObj(DefaultAssetList).Data(j, 2), 2), Val(game.Data.StringListObj(DefaultAssetList).Data(j, 2)), 0, 0, 0, 0, 0, True, False)
                        ElseIf Val(game.Data.StringListObj(DefaultAssetList).Data(j, 1)) = 3 Then

                            TempInt3 = Val(game.Data.StringListObj(DefaultAssetList).Data(j, 3))

                            ' For kind 3, popPoints and workerPoints amounts are multiplied by 100
                            ' but keep their raw item name. For example, 2 poppoints is shown as
                            ' "200 poppoints".
                            If game.Data.StringListObj(DefaultAssetList).Data(j, 2).ToLower = "poppoints" Then TempInt3 *= 100
                            If game.Data.StringListObj(DefaultAssetList).Data(j, 2).ToLower = "workerpoints" Then TempInt3 *= 100

                            MyList.Add(TempInt3.ToString & " " & game.Data.StringListObj(DefaultAssetList).Data(j, 2), 999, 0, 0, 0, 0, 0, True, False)

                        End If

                    End If
                End If

            Next

            TitleLine = ""
            MyList.Sort()

            For j = 0 To MyList.Counter
                ' The entry at index 1 gets no comma when rounds apply, because " x [" already
                ' separates it from entry 0. For example, 3 rounds with "50 Metal" and "2 Oil"
                ' gives "3 rounds x [50 Metal, 2 Oil]".
                If j <> 0 AndAlso Not (HasRounds AndAlso j = 1) AndAlso TitleLine.Length > 0 Then
                    TitleLine += ", "
                End If

                TitleLine += MyList.Id(j)

                If j = 0 And HasRounds And TitleLine.Length > 0 Then
                    TitleLine += " x ["
                End If
            Next
            If HasRounds Then TitleLine += "]"

            ' An empty list is shown as "Not constructable".
            If TitleLine.Length <= 0 Then TitleLine = "Not constructable"

            TempY += 20
            ' StartY is reset after each level title, so the height floor further down is measured
            ' per level.
            StartY = TempY
            TempY += IO_AddTextAndReturnHeight("Construction Cost: " & TitleLine, TempX + 140, TempY, 560, IO_ColNr.Black, IO_FontNr.Regular)

            MyList = New SimpleStringList
            ' HasImprov rows use the same column layout as the construction table. Kind-3 point
            ' items are renamed to Population or Workers and scaled by 100, and the result is
            ' printed under "Upkeep Costs".
            For j = 0 To game.Data.StringListObj(HasImprov).Length
                If Val(game.Data.StringListObj(HasImprov).Data(j, 0)) = LevelAssetID Then
                    If Val(game.Data.StringListObj(HasImprov).Data(j, 3)) > 0 Then


                        If Val(game.Data.StringListObj(HasImprov).Data(j, 1)) = 1 Then
                            MyList.Add(game.Data.StringListObj(HasImprov).Data(j, 3) & " " & game.Data.StringListObj(HasImprov).Data(j, 2), 998, 0, 0, 0, 0, 0, True, False)
                        ElseIf Val(game.Data.StringListObj(HasImprov).Data(j, 1)) = 2 Then
                            MyList.Add(game.Data.StringListObj(HasImprov).Data(j, 3) & " " & game.Data.StringListObj(stringlistID_tiles).GetData(0, game.Data.StringListObj(HasImprov).Data(j, 2), 2), Val(game.Data.StringListObj(HasImprov).Data(j, 2)), 0, 0, 0, 0, 0, True, False)
                        ElseIf Val(game.Data.StringListObj(HasImprov).Data(j, 1)) = 3 Then
                            TempInt3 = Val(game.Data.StringListObj(HasImprov).Data(j, 3))
                            TempString2 = game.Data.StringListObj(HasImprov).Data(j, 2)
                            If TempString2.ToLower = "poppoints" Then
                                TempString2 = "Population"
                                TempInt3 *= 100
                            End If
                            If TempString2.ToLower = "workerpoints" Then
                                TempString2 = "Workers"
                                TempInt3 *= 100
                            End If
                            MyList.Add(TempInt3.ToString & " " & TempString2, 999, 0, 0, 0, 0, 0, True, False)
                        End If

                    End If
                End If
            Next
            TitleLine = ""

            MyList.Sort()

            For j = 0 To MyList.Counter
                If TitleLine.Length > 0 Then
                    TitleLine += ", "
                End If
                TitleLine += MyList.Id(j)
            Next

            If TitleLine.Length <= 0 Then TitleLine = "No upkeep costs"
            TempY += IO_AddTextAndReturnHeight("Upkeep Costs: " & TitleLine, TempX + 140, TempY, 560, IO_ColNr.Black, IO_FontNr.Regular)

            MyList = New SimpleStringList
            ' TempInt4 = -1 means no group is chosen yet. The first HasUpkeep row for this level
            ' fixes the column-1 group, and later rows count only if they share it. For example,
            ' groups 2, 2, 5 keep only the two rows of group 2. Here the kind is in column 2, the
            ' item in column 3 and the amount in column 4, and the lines are printed under
            ' "Production Costs".
            TempInt4 = -1
            For j = 0 To game.Data.StringListObj(HasUpkeep).Length
                If Val(game.Data.StringListObj(HasUpkeep).Data(j, 0)) = LevelAssetID Then
                    If Val(game.Data.StringListObj(HasUpkeep).Data(j, 1)) = TempInt4 Or TempInt4 = -1 Then
                        TempInt4 = Val(game.Data.StringListObj(HasUpkeep).Data(j, 1))
                        If Val(game.Data.StringListObj(HasUpkeep).Data(j, 4)) > 0 Then
                            If Val(game.Data.StringListObj(HasUpkeep).Data(j, 2)) = 1 Then
                                MyList.Add(game.Data.StringListObj(HasUpkeep).Data(j, 4) & " " & game.Data.StringListObj(HasUpkeep).Data(j, 3), 998, 0, 0, 0, 0, 0, True, False)
                            ElseIf Val(game.Data.StringListObj(HasUpkeep).Data(j, 2)) = 2 Then
                                MyList.Add(game.Data.StringListObj(HasUpkeep).Data(j, 4) & " " & game.Data.StringListObj(stringlistID_tiles).GetData(0, game.Data.StringListObj(HasUpkeep).Data(j, 3), 2), Val(game.Data.StringListObj(HasUpkeep).Data(j, 3)), 0, 0, 0, 0, 0, True, False)
                            ElseIf Val(game.Data.StringListObj(HasUpkeep).Data(j, 2)) = 3 Then
                                TempInt3 = Val(game.Data.StringListObj(HasUpkeep).Data(j, 4))
                                TempString2 = game.Data.StringListObj(HasUpkeep).Data(j, 3)
                                If TempString2.ToLower = "poppoints" Then
                                    TempString2 = "Population"
                                    TempInt3 *= 100
                                End If
                                If TempString2.ToLower = "workerpoints" Then
                                    TempString2 = "Workers"
                                    TempInt3 *= 100
                                End If
                                MyList.Add(TempInt3.ToString & " " & TempString2, 999, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                End If
            Next
            TitleLine = ""

            MyList.Sort()

            For j = 0 To MyList.Counter
                If TitleLine.Length > 0 Then
                    TitleLine += ", "
                End If
                TitleLine += MyList.Id(j)
            Next
            If TitleLine.Length <= 0 Then TitleLine = "No production costs"
            TempY += IO_AddTextAndReturnHeight("Production Costs: " & TitleLine, TempX + 140, TempY, 560, IO_ColNr.Black, IO_FontNr.Regular)

            MyList = New SimpleStringList
            ' HasProduction uses kind in column 2, item in column 3 and amount in column 4.
            ' TempInt4 is reloaded for each matching row before any scaling.
            For j = 0 To game.Data.StringListObj(HasProduction).Length
                If Val(game.Data.StringListObj(HasProduction).Data(j, 0)) = LevelAssetID Then
                    If Val(game.Data.StringListObj(HasProduction).Data(j, 4)) > 0 Then
                        TempInt4 = Val(game.Data.StringListObj(HasProduction).Data(j, 4))
                        If Val(game.Data.StringListObj(HasProduction).Data(j, 2)) = 1 Then
                            MyList.Add(TempInt4.ToString & " " & game.Data.StringListObj(HasProduction).Data(j, 3), 998, 0, 0, 0, 0, 0, True, False)
                        ElseIf Val(game.Data.StringListObj(HasProduction).Data(j, 2)) = 2 Then

                            ' Kind 2 items 12 and 9 are scaled by 100 before the tile name is
                            ' looked up.
                            If Val(game.Data.StringListObj(HasProduction).Data(j, 3)) = 12 Then TempInt4 *= 100
                            If Val(game.Data.StringListObj(HasProduction).Data(j, 3)) = 9 Then TempInt4 *= 100

                            MyList.Add(TempInt4.ToString & " " & game.Data.StringListObj(stringlistID_tiles).GetData(0, game.Data.StringListObj(HasProduction).Data(j, 3), 2), Val(game.Data.StringListObj(HasProduction).Data(j, 3)), 0, 0, 0, 0, 0, True, False)
                        ElseIf Val(game.Data.StringListObj(HasProduction).Data(j, 2)) = 3 Then

                            ' For kind 3, the pop, worker and freefolk items are scaled by 100 and
                            ' shown under their raw item name.
                            If game.Data.StringListObj(HasProduction).Data(j, 3).ToLower = "pop" Then
                                TempInt4 *= 100
                            End If
                            If game.Data.StringListObj(HasProduction).Data(j, 3).ToLower = "worker" Then
                                TempInt4 *= 100
                            End If
                            If game.Data.StringListObj(HasProduction).Data(j, 3).ToLower = "freefolk" Then
                                TempInt4 *= 100
                            End If

                            MyList.Add(TempInt4.ToString & " " & game.Data.StringListObj(HasProduction).Data(j, 3), 999, 0, 0, 0, 0, 0, True, False)
                        ElseIf Val(game.Data.StringListObj(HasProduction).Data(j, 2)) = 5 Then

                            MyList.Add(TempInt4.ToString & " " & game.Data.StringListObj(HasProduction).Data(j, 3), 999, 0, 0, 0, 0, 0, True, False)
                        ElseIf Val(game.Data.StringListObj(HasProduction).Data(j, 2)) = 4 Then
                            ' Kind 4 items are listed only for 801 (truck) and 802 (rail). Other
                            ' kind-4 items add nothing.
                            If Val(game.Data.StringListObj(HasProduction).Data(j, 3)) = 801 Then
                                MyList.Add(TempInt4.ToString & " Truck AP extension", 999, 0, 0, 0, 0, 0, True, False)
                            ElseIf Val(game.Data.StringListObj(HasProduction).Data(j, 3)) = 802 Then
                                MyList.Add(TempInt4.ToString & " Rail AP extension", 999, 0, 0, 0, 0, 0, True, False)
                            End If

                        End If
                    End If
                End If
            Next
            TitleLine = ""

            MyList.Sort()

            For j = 0 To MyList.Counter
                If TitleLine.Length > 0 Then
                    TitleLine += ", "
                End If
                TitleLine += MyList.Id(j)
            Next

            If TitleLine.Length <= 0 Then TitleLine = "No production"
            TempY += IO_AddTextAndReturnHeight("Produces: " & TitleLine, TempX + 140, TempY, 560, IO_ColNr.Black, IO_FontNr.Regular)

            ' Each level block is at least 90 tall from its StartY. For example, if the text ends
            ' 60 below StartY, TempY is raised to StartY + 90.
            TempY = Math.Max(TempY, StartY + 90)
        Next i

        TempY += 40
        ' A blank text 40 below the last block extends the drawn content past the final level.
        IO_AddText(" ", TempX + 140, TempY, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub


End Class
