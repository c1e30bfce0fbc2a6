' Builds the Raise Formation popup for the regime whose turn it is. It runs again after each click
' on a tab, filter flag, table cell or button it adds, and each time rebuilds everything from keys
' read at the start and from per-regime settings rows. After the tab strip, only the active tab is
' filled: a formation-type table with raise percentages, a new SHQ or Air OHQ button, or lists of
' missing sub-units or HQs with reform buttons. Availability comes from the items held by the zone
' location's HQ and from logistics points between that HQ and the selected hex; the prediction
' behind those points touches a map matrix that is saved first and restored last.
Imports WindowsApplication1.DrawMod
Imports System.Math

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Input comes from the selected hex in game.SelectX and game.SelectY, from UDS keys set by
    ''' clicks on elements an earlier run added, and from game data. Each flag, tab and button below
    ''' carries a key name and value for the next run to read.
    ''' </summary>
    Sub Hardcoded_Gui_ProduceOob_Popup(ByVal feedback As Integer)

        Dim FormationTypeId, RowRegime, RowAvailable, Favorite, RegimeValue, FirstContinueCall, SeenContinue As Integer
        Dim TAB, TabHQ, QualityNr2, QualityNr3, QualityNr4, QualityNr5, HasSHQ, TabSize As Integer
        Dim TabFlag As Boolean
        ' Each list lookup below passes a number with this library name to CheckStringlistID and
        ' hands the result to GetStringListByID; that result is then used as an index into
        ' game.Data.StringListObj.
        Dim linkstring As String = "SE_Data"
        Dim ButtonTemplate, Present, TroopsDisabled, counter4, counter1 As Integer
        Dim IsZoneCity As Boolean
        Dim counter2, LastTab, LIS, LocationNr, GUI_ProduceOob_ShowEmpty, RegimeId As Integer
        Dim TempStr, FormationName, UnitTypeName As String
        Dim HQ As Integer
        Dim IOListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim PresentListId As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim PresentListNr As Integer = game.HandyFunctionsObj.GetStringListByID(PresentListId)
        Dim ListNr166, ListNr148, ListNr144, ListNr306, ListNr169, ListNr168, ListNr149, ListNr225 As Integer
        Dim FormationTypeListNr, GuiSettingsListNr, ListNr228, RegimeFormationListNr, RegimeListNr, UnitTypeListNr, ListNr160 As Integer
        ' Column meanings, as used further down: the zone list gives the location id in column 6.
        ' The formation type list gives name (1), size (2), HQ type (4), PP cost (8) and unit type
        ' ids (12 to 21). The regime formation list gives formation type (0), regime id (1),
        ' availability (4) and favourite flag (7). The unit type list gives name (1) and, in
        ' column 2, a value that marks an HQ type when positive.
        Dim ZoneListNr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 123, 0, 0))
        ListNr160 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 160, 0, 0))
        ListNr148 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 148, 0, 0))
        ListNr144 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 144, 0, 0))
        ListNr149 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 149, 0, 0))
        ListNr166 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 166, 0, 0))
        ListNr225 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 225, 0, 0))
        ListNr228 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 228, 0, 0))
        FormationTypeListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 236, 0, 0))
        RegimeFormationListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 238, 0, 0))
        GuiSettingsListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 396, 0, 0))
        UnitTypeListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 237, 0, 0))
        ListNr169 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 169, 0, 0))
        ListNr168 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 168, 0, 0))
        RegimeListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(linkstring, 143, 0, 0))
        ' RegimeId is the regime's id and serves as the key in the string lists. game.Data.Turn is
        ' the regime's index, which UnitObj(...).Regime is compared with and RegimeObj(...) is
        ' indexed by below.
        RegimeId = game.Data.RegimeObj(game.Data.Turn).id
        Dim TempValue, TempValue2, TempValue3, TempValue4, TempValue5, ZoneKey, Bookmark As Integer
        Dim SavedMatrix As MapMatrix2
        Dim TabX, TabY, TextWidth, Column1, Position, Hex1X, Hex1Y As Integer
        ' The zone comes from the Zones hex variable of the selected hex. A positive ZONE key wins
        ' over it, so a zone set by an earlier run is kept across redraws.
        Dim zone As Integer = CInt(CheckLibVarHex(game.SelectX, game.SelectY, linkstring, "Zones"))
        Hex1X = game.SelectX
        Hex1Y = game.SelectY
        ListNr306 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
        TempValue3 = CInt(Val(game.Data.StringListObj(RegimeListNr).GetData(0, RegimeId, 2)))
        TempValue4 = CInt(Val(game.Data.StringListObj(ListNr306).GetData(0, TempValue3, 1)))
        RegimeValue = TempValue4
        ZoneKey = CInt(Val(CheckUDSKey("ZONE", "", 0, 0)))
        If ZoneKey > 0 Then
            zone = ZoneKey
        End If
        ExecKey(PresentListId, "ZONE", zone.ToString(), "", "")
        ' Minimum items and logistics percentage for the Reform w.Troops buttons of the Missing
        ' Unit and Missing HQ tabs; below 50 those buttons are disabled.
        GUI_ProduceOob_ShowEmpty = 50
        ExecKey(PresentListId, "ZONE", zone.ToString(), "", "")
        ' All keys are read through Val, so a missing key, which CheckUDSKey reports as
        ' KEY_NOT_FOUND, reads as 0. FIRSTCONTINUECALL 0 therefore marks the first run, and a
        ' LASTTAB of 0 never equals a real tab.
        FirstContinueCall = CInt(Val(CheckUDSKey("FIRSTCONTINUECALL", "", 0, 0)))
        TAB = CInt(Val(CheckUDSKey("TAB", "", 0, 0)))
        LastTab = CInt(Val(CheckUDSKey("LASTTAB", "", 0, 0)))
        ' Tabs are numbered 1 to 5, matching the labels drawn in the tab strip; anything below 1
        ' opens the New Formation tab.
        If TAB < 1 Then
            TAB = 1
        End If
        ' TABSIZE uses 2, 3 and 4 for the three size flags. A value of 0 or 1, including a missing
        ' key, falls back to 3, the middle size.
        TabSize = CInt(Val(CheckUDSKey("TABSIZE", "", 0, 0)))
        If TabSize < 2 Then
            TabSize = 3
        End If
        ' TABHQ is 0 for formation types with an HQ and 1 for independent types. Negative values
        ' become 0, and larger values pass through unchanged.
        TabHQ = CInt(Val(CheckUDSKey("TABHQ", "", 0, 0)))
        If TabHQ < 1 Then
            TabHQ = 0
        End If
        HasSHQ = CInt(Val(CheckUDSKey("TABSHQ", "", 0, 0)))
        If HasSHQ < 0 Then
            HasSHQ = 0
        End If
        QualityNr2 = CInt(Val(CheckUDSKey("TABQUALITY2", "", 0, 0)))
        QualityNr3 = CInt(Val(CheckUDSKey("TABQUALITY3", "", 0, 0)))
        QualityNr4 = CInt(Val(CheckUDSKey("TABQUALITY4", "", 0, 0)))
        QualityNr5 = CInt(Val(CheckUDSKey("TABQUALITY5", "", 0, 0)))
        ' When the quality keys have never been set, all four qualities start enabled, because Val
        ' would otherwise give 0 for each.
        If CheckUDSKey("TABQUALITY2", "", 0, 0) = "KEY_NOT_FOUND" Then
            QualityNr2 = 1
            QualityNr3 = 1
            QualityNr4 = 1
            QualityNr5 = 1
        End If
        Bookmark = 0
        ' Favourites exist only when Designer is at least 109. A BOOKMARK value is a formation
        ' type id sent by a heart cell click. The favourite flag in column 7 of that type's row
        ' for this regime is flipped: 0 becomes 1, and any other value becomes 0.
        If CInt(Val(game.Data.Designer)) >= 109 Then
            Bookmark = CInt(Val(CheckUDSKey("BOOKMARK", "", 0, 0)))
            If Bookmark > 0 Then
                Favorite = CInt(Val(game.Data.StringListObj(RegimeFormationListNr).GetData2(0, Bookmark, 1, RegimeId, 7)))
                If Favorite = 0 Then
                    Favorite = 1
                Else
                    Favorite = 0
                End If
                game.Data.StringListObj(RegimeFormationListNr).SetData2(0, Bookmark, 1, RegimeId, 7, Favorite, False)
            End If
        End If
        ' SEENCONTINUE is read from the regime's settings row and cleared at once, so a value of 1
        ' forces the stored filters to load on this run only.
        SeenContinue = CInt(Val(game.Data.StringListObj(GuiSettingsListNr).GetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_SEENCONTINUE", 2)))
        game.Data.StringListObj(GuiSettingsListNr).SetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_SEENCONTINUE", 2, 0, True)
        ' Filter persistence for the New Formation tab. On the first run, after a SEENCONTINUE
        ' signal, or on arrival from another tab, the regime's stored filters replace the key
        ' values. Otherwise the key values, just changed by a flag click, are written back.
        ' Example: clicking Division sets TABSIZE to 4; the next run sees FIRSTCONTINUECALL 1 and
        ' LASTTAB 1, so it stores 4 for the regime.
        If TAB = 1 Then
            If FirstContinueCall = 0 Or SeenContinue = 1 Or Not TAB = LastTab Then
                TabSize = CInt(Val(game.Data.StringListObj(GuiSettingsListNr).GetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABSIZE", 2)))
                TabHQ = CInt(Val(game.Data.StringListObj(GuiSettingsListNr).GetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABHQ", 2)))
                HasSHQ = CInt(Val(game.Data.StringListObj(GuiSettingsListNr).GetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABSHQ", 2)))
                QualityNr2 = CInt(Val(game.Data.StringListObj(GuiSettingsListNr).GetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABQUALITY2", 2)))
                QualityNr3 = CInt(Val(game.Data.StringListObj(GuiSettingsListNr).GetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABQUALITY3", 2)))
                QualityNr4 = CInt(Val(game.Data.StringListObj(GuiSettingsListNr).GetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABQUALITY4", 2)))
                QualityNr5 = CInt(Val(game.Data.StringListObj(GuiSettingsListNr).GetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABQUALITY5", 2)))
                ' A regime with no stored quality settings reads all zeros, which is treated as
                ' all qualities enabled.
                If QualityNr2 = 0 And QualityNr3 = 0 And QualityNr4 = 0 And QualityNr5 = 0 Then
                    QualityNr2 = 1
                    QualityNr3 = 1
                    QualityNr4 = 1
                    QualityNr5 = 1
                End If
            Else
                game.Data.StringListObj(GuiSettingsListNr).SetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABSIZE", 2, TabSize, True)
                game.Data.StringListObj(GuiSettingsListNr).SetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABHQ", 2, TabHQ, True)
                game.Data.StringListObj(GuiSettingsListNr).SetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABSHQ", 2, HasSHQ, True)
                game.Data.StringListObj(GuiSettingsListNr).SetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABQUALITY2", 2, QualityNr2, True)
                game.Data.StringListObj(GuiSettingsListNr).SetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABQUALITY3", 2, QualityNr3, True)
                game.Data.StringListObj(GuiSettingsListNr).SetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABQUALITY4", 2, QualityNr4, True)
                game.Data.StringListObj(GuiSettingsListNr).SetData2(0, RegimeId, 1, "GUI_PRODUCEOOB_TABQUALITY5", 2, QualityNr5, True)
            End If
            ' A stored size of 0, as for a regime that never saved one, becomes the middle size 3.
            If TabSize = 0 Then
                TabSize = 3
            End If
        End If
        ' Everything is added after IO_AddClear, so each run rebuilds the whole popup from the
        ' values gathered above.
        SetUDSKey("POPUP", 1)
        IO_AddClear()
        ' These hidden values carry keys read at the top. FIRSTCONTINUECALL 1 marks later runs as
        ' continuations, SEENCONTINUE is reset to 0, and LASTTAB records this tab so that a tab
        ' change can be detected.
        IO_AddHidden("FIRSTCONTINUECALL", 1)
        IO_AddHidden("SEENCONTINUE", 0)
        IO_AddHidden("LASTTAB", TAB)
        Column1 = 50
        Position = 0
        TextWidth = 800
        TempStr = "Raise Formation"
        IO_AddText(TempStr, Column1 - 5, Position + 29, TextWidth, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
        Position += 65
        ' Tab pictures and filter flags fire this present event together with their key and value.
        ' The table cells, buttons and bookmark hearts use the templates set further down.
        ButtonTemplate = CheckGetEventByLib("SE_Present", 521, 0, 0)
        TabFlag = False

        Dim LocationId, ZoneData8, TabCount, FlagValue, mapcounter, mapcounter2 As Integer
        Dim SortList As ListClass
        Dim counter3 As Integer
        Dim TableList As StringListClass
        Dim CopyOfOobTab, GridStrength, FormationHQType, FormationSize As Integer
        Dim OkByMods, LackingPP As Boolean
        Dim ReinfList, ReinfListNoSHQ, SFTypeListToProduce, SFTypeListFromSHQ As SimpleList
        Dim OwnedItems As Integer
        Dim CountersStr As String
        Dim RaisePerc As Integer
        Dim ItemList As SimpleList
        Dim SufficientSupply, SupplyPercCopy As Integer
        Dim ItemCostStr As String
        Dim LogisticsPerc, LowestOwned, LowestNeeded, MinItemPerc As Integer
        Dim ItemListAll, SFTypeListAll As SimpleList
        Dim NeededItems, ItemPerc, SHQPerc, RestPerc As Integer
        Dim ItemListSHQ As SimpleList
        Dim TroopPerc As Integer
        Dim TroopsStr As String
        Dim TotalCargoCost As Integer
        Dim FavoriteStr As String
        Dim HisNr, LastUnitShown As Integer
        Dim SHQList As SimpleList
        Dim HisNr3, FormationTypeId3 As Integer
        Dim PresentList, MissingList As SimpleList
        Dim HQType3, CostPP, SubCount, SubHisNr, OwnedItems3, BlankDisabled3 As Integer
        Dim ItemList3 As SimpleList
        Dim ItemsPerc3, LogiPerc3, LowestOwned3, LowestNeeded3, NeededItems3, UnitFormationType, CostPerUnit As Integer
        Dim ReinfList3, SFTypeList3 As SimpleList
        Dim ReinfId, CargoCost3, LastHQType, LastFormationShown As Integer
        Dim HQList As SimpleList
        Dim HisNr4, FormationTypeId4 As Integer
        Dim PresentHQList, MissingHQList As SimpleList
        Dim HQType4, CostPP4, HQHisNr, UnitHisNr4, UnitHQType4, UnitFormationType4, CostPerUnit4, ReinfId4, UnitNr4, OwnedItems4, BlankDisabled4 As Integer
        Dim ItemList4 As SimpleList
        Dim ItemsPerc4, LogiPerc4, LowestOwned4, LowestNeeded4, NeededItems4 As Integer
        Dim ReinfList4, SFTypeList4 As SimpleList
        Dim CargoCost4 As Integer = 0
        Dim OtherHisNr, OtherHQType, OtherFormationType, OtherUnitNr, mapcounter3, mapcounter4 As Integer
        Dim UnitHisNr, UnitNr As Integer

        ' Two passes over the tabs: the first draws every inactive tab, and the second draws only
        ' the active one, with the highlighted picture. Tabs are 168 pixels wide but placed 148
        ' apart, so neighbours overlap by 20, and drawing the active tab last puts it above them.
        For counter2 = 0 To 1
            TabCount = 3
            ' The fifth tab, New Air OHQ, exists only when Helper_AirEnabled is true. counter1
            ' runs from 0 to TabCount, so 3 gives four tabs and 4 gives five.
            If Helper_AirEnabled() Then
                TabCount = 4
            End If
            For counter1 = 0 To TabCount
                TempValue = counter1 + 1
                TempStr = ""
                If TempValue = 1 Then
                    TempStr = "New Formation"
                End If
                If TempValue = 2 Then
                    TempStr = "New SHQ"
                End If
                If TempValue = 3 Then
                    TempStr = "Missing Unit"
                End If
                If TempValue = 4 Then
                    TempStr = "Missing HQ"
                End If
                If TempValue = 5 Then
                    TempStr = "New Air OHQ"
                End If
                ' Example: the third tab (counter1 = 2) starts at x = 50 + 296 + 5 = 351.
                TabX = Column1 + counter1 * 148 + 5
                TabY = Position
                If TempValue = TAB And counter2 = 1 Then
                    IO_AddTemporaryPic(TabX, TabY, 168, 35, "shadow/random/pagetabhigh3.png", Color.White, 0, "Click to raise " & TempStr & ".", ButtonTemplate, "TAB", TempValue)
                ElseIf counter2 = 0 And Not TempValue = TAB Then
                    IO_AddTemporaryPic(TabX, TabY, 168, 35, "shadow/random/pagetab3.png", Color.White, 0, "Click to raise " & TempStr & ".", ButtonTemplate, "TAB", TempValue)
                End If
                ' The label is added in both passes, each time after that pass's picture, so it
                ' stays above the active tab picture added in the second pass.
                IO_AddTextCenter(TempStr, TabX + 5, TabY + 5, 160, IO_ColNr.Black, IO_FontNr.Regular)
            Next
        Next

        ' Filter row for the New Formation tab. Each flag passes its key and the value it stands
        ' for. It is drawn set when FlagValue is 1, which happens when the current key equals that
        ' value.
        If TAB = 1 Then
            IO_AddTemporaryPic(35, 53, 1130, 200, "shadow/interface/oobpopup1.png", Color.White, 0, "", -1, "", -1)
            Position += 43
            FlagValue = 0
            ' The same three TABSIZE values 2, 3 and 4 get different labels. Independent types
            ' (TABHQ 1) show battalion, regiment and division; types with an HQ show brigade,
            ' corps and army.
            If TabHQ = 1 Then
                If TabSize = 2 Then
                    FlagValue = 1
                End If
                IO_AddFlag(150, Position, "Show only battalion sized formation types", "TABSIZE", 2, 0, FlagValue, 1, ButtonTemplate)
                IO_AddText("Battalion", 190, Position, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                FlagValue = 0
                If TabSize = 3 Then
                    FlagValue = 1
                End If
                IO_AddFlag(290, Position, "Show only regimental sized formation types", "TABSIZE", 3, 0, FlagValue, 1, ButtonTemplate)
                IO_AddText("Regiment", 330, Position, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                FlagValue = 0
                If TabSize = 4 Then
                    FlagValue = 1
                End If
                IO_AddFlag(430, Position, "Show only divisional sized formation types", "TABSIZE", 4, 0, FlagValue, 1, ButtonTemplate)
                IO_AddText("Division", 470, Position, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                FlagValue = 0
            Else
                If TabSize = 2 Then
                    FlagValue = 1
                End If
                IO_AddFlag(150, Position, "Show only brigade sized formation types", "TABSIZE", 2, 0, FlagValue, 1, ButtonTemplate)
                IO_AddText("Brigade", 190, Position, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                FlagValue = 0
                If TabSize = 3 Then
                    FlagValue = 1
                End If
                IO_AddFlag(290, Position, "Show only corps sized formation types", "TABSIZE", 3, 0, FlagValue, 1, ButtonTemplate)
                IO_AddText("Corps", 330, Position, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                FlagValue = 0
                If TabSize = 4 Then
                    FlagValue = 1
                End If
                IO_AddFlag(430, Position, "Show only army sized formation types", "TABSIZE", 4, 0, FlagValue, 1, ButtonTemplate)
                IO_AddText("Army", 470, Position, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                FlagValue = 0
            End If
            If TabHQ = 0 Then
                FlagValue = 1
            End If
            IO_AddFlag(800, Position, "Show only formation types with multiple units and HQs", "TABHQ", 0, 0, FlagValue, 2, ButtonTemplate)
            IO_AddText("With OHQ", 840, Position, 70, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            FlagValue = 0
            If TabHQ = 1 Then
                FlagValue = 1
            End If
            IO_AddFlag(930, Position, "Show only independent formation types", "TABHQ", 1, 0, FlagValue, 2, ButtonTemplate)
            IO_AddText("Independent", 970, Position, 140, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            FlagValue = 0
            If HasSHQ = 1 Then
                FlagValue = 1
            End If
            ' TABSHQ 1 lets SHQ troops count toward each formation; the table then subtracts them
            ' from what must be produced.
            IO_AddFlag(930, Position + 45, "Allow using Troops already present in your SHQ", "TABSHQ", 1, 0, FlagValue, 3, ButtonTemplate)
            IO_AddText("Use SHQ troops", 970, Position + 49, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Position += 49
            FlagValue = 0
            If QualityNr2 = 1 Then
                FlagValue = 1
            End If
            ' Each quality flag stores 1 under its own key. The four values are passed on as
            ' QualityNrN = 1 to the helpers that pick SF types for the SHQ and for production.
            IO_AddFlag(150, Position, "", "TABQUALITY2", 1, 0, FlagValue, 11, ButtonTemplate)
            IO_AddText("Low", 190, Position, 80, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            FlagValue = 0
            If QualityNr3 = 1 Then
                FlagValue = 1
            End If
            IO_AddFlag(290, Position, "Allow all quality levels", "TABQUALITY3", 1, 0, FlagValue, 12, ButtonTemplate)
            IO_AddText("Average", 330, Position, 80, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            FlagValue = 0
            If QualityNr4 = 1 Then
                FlagValue = 1
            End If
            IO_AddFlag(430, Position, "Allow all quality levels", "TABQUALITY4", 1, 0, FlagValue, 13, ButtonTemplate)
            IO_AddText("High", 470, Position, 80, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            FlagValue = 0
            If QualityNr5 = 1 Then
                FlagValue = 1
            End If
            IO_AddFlag(570, Position, "Allow all quality levels", "TABQUALITY5", 1, 0, FlagValue, 14, ButtonTemplate)
            IO_AddText("Elite", 610, Position, 80, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If
        Position += 45

        ' From here ButtonTemplate (event 522) serves the buttons of tabs 2 to 5, while Present
        ' keeps event 521 for the bookmark hearts.
        ButtonTemplate = CheckGetEventByLib("SE_Present", 522, 0, 0)
        Present = CheckGetEventByLib("SE_Present", 521, 0, 0)

        ' The zone's location, from column 6, supplies the HQ whose items and logistics are
        ' tested. With no location, HQ stays -1, LIS stays 0, and every item count below reads 0.
        LocationId = CInt(Val(game.Data.StringListObj(ZoneListNr).GetData(0, zone, 6)))
        ZoneData8 = CInt(Val(game.Data.StringListObj(ZoneListNr).GetData(0, zone, 8)))
        LocationNr = game.HandyFunctionsObj.GetLocationByID(LocationId)
        HQ = -1
        LIS = 0
        ' Holds a copy of game.EditObj.TempValue(0) while the method runs. The copy is taken only
        ' when a location exists, and the restore at the end uses the same test.
        SavedMatrix = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        If LocationNr > -1 Then
            HQ = game.Data.LocObj(LocationNr).HQ

            For mapcounter = 0 To game.Data.MapObj(0).MapWidth
                For mapcounter2 = 0 To game.Data.MapObj(0).MapHeight
                    SavedMatrix.Value(mapcounter, mapcounter2) = game.EditObj.TempValue(0).Value(mapcounter, mapcounter2)
                Next
            Next

            If HQ > -1 Then
                ' MakeMovePredictionLIS is run from the HQ's hex. LIS_GetLowestPointsOnTrajectory
                ' then gives the lowest points on the path between the selected hex and the HQ.
                ' This LIS value is the logistics budget compared with cargo costs in every tab.
                game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(HQ).X, game.Data.UnitObj(HQ).Y, game.Data.UnitObj(HQ).Map, -1, False, False, False, 0, 999, False, False, False, -1)
                LIS = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(Hex1X, Hex1Y, game.Data.UnitObj(HQ).X, game.Data.UnitObj(HQ).Y, True, 0, 1)
            End If
        End If

        ' A negative result is treated as no logistics at all.
        If LIS < 0 Then
            LIS = 0
        End If

        IsZoneCity = False
        ' The selected hex counts as the zone city only when it is the zone location's own hex.
        ' New SHQs and Air OHQs can be bought only there.
        If LocationNr > -1 AndAlso (game.Data.LocObj(LocationNr).X = Hex1X And game.Data.LocObj(LocationNr).Y = Hex1Y) Then
            IsZoneCity = True
        End If

        If TAB = 1 Then

            ' Table cells in this tab fire event 578, and the CHOICE click texts built below embed
            ' this number.
            ButtonTemplate = CheckGetEventByLib("SE_Present", 578, 0, 0)

            ' The table lives in a string list from the SE_IO library and is cleared and refilled
            ' on every run, so rows do not pile up across redraws.
            CopyOfOobTab = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
            TableList = game.Data.StringListObj(CopyOfOobTab)
            TableList.Clear()

            ' With favourites enabled, a heart column is put in front, so every later column index
            ' is one higher than in the older layout. The tooltips and click texts below follow
            ' the same shift.
            If CInt(Val(game.Data.Designer)) >= 109 Then

                TableList.AddCol(0, "♥".ToUpper)
                TableList.AddCol(1, "counters".ToUpper)
                TableList.AddCol(2, "name".ToUpper)
                TableList.AddCol(3, "%".ToUpper)
                TableList.AddCol(4, "troops".ToUpper)
                TableList.AddCol(5, "item cost".ToUpper)

                TableList.ColValueType(0) = NewEnums.LibVarValueType.Text
                TableList.ColValueType(1) = NewEnums.LibVarValueType.YesNo
                TableList.ColValueType(2) = NewEnums.LibVarValueType.Text
                TableList.ColValueType(3) = NewEnums.LibVarValueType.Number
                TableList.ColValueType(4) = NewEnums.LibVarValueType.Text
                TableList.ColValueType(5) = NewEnums.LibVarValueType.Text

                TableList.ColWidth(0) = 25
                TableList.ColWidth(1) = 175
                TableList.ColWidth(2) = 200
                TableList.ColWidth(3) = 50
                TableList.ColWidth(4) = 360
                TableList.ColWidth(5) = 300

            Else

                TableList.AddCol(0, "counters".ToUpper)
                TableList.AddCol(1, "name".ToUpper)
                TableList.AddCol(2, "%".ToUpper)
                TableList.AddCol(3, "troops".ToUpper)
                TableList.AddCol(4, "item cost".ToUpper)

                TableList.ColValueType(0) = NewEnums.LibVarValueType.YesNo
                TableList.ColValueType(1) = NewEnums.LibVarValueType.Text
                TableList.ColValueType(2) = NewEnums.LibVarValueType.Number
                TableList.ColValueType(3) = NewEnums.LibVarValueType.Text
                TableList.ColValueType(4) = NewEnums.LibVarValueType.Text

                TableList.ColWidth(0) = 190
                TableList.ColWidth(1) = 200
                TableList.ColWidth(2) = 50
                TableList.ColWidth(3) = 360
                TableList.ColWidth(4) = 300

            End If

            ' The first pass builds a sort order. Each regime formation row is keyed by its
            ' formation type name, with an asterisk in front for favourites, and stores the row
            ' index as its data.
            SortList = New ListClass

            For counter1 = 0 To game.Data.StringListObj(RegimeFormationListNr).Length
                FormationTypeId = CInt(Val(game.Data.StringListObj(RegimeFormationListNr).Data(counter1, 0)))
                Favorite = 0
                If CInt(Val(game.Data.Designer)) >= 109 Then
                    Favorite = CInt(Val(game.Data.StringListObj(RegimeFormationListNr).Data(counter1, 7)))
                End If
                FormationName = game.Data.StringListObj(FormationTypeListNr).GetData(0, FormationTypeId, 1)
                If Favorite > 0 Then
                    FormationName = "*" & FormationName
                End If
                ' Only the sort key carries the asterisk; the second loop rereads the plain name
                ' from the formation type list.
                SortList.add(FormationName, counter1, "", "", "", "", -1, Nothing, -1)
            Next

            SortList.Sort()

            ' Rows are visited in sorted order; SortList.ListData maps each position back to the
            ' regime formation row index.
            For counter3 = 0 To SortList.ListCount
                counter1 = SortList.ListData(counter3)
                FormationTypeId = CInt(Val(game.Data.StringListObj(RegimeFormationListNr).Data(counter1, 0)))

                FormationName = game.Data.StringListObj(FormationTypeListNr).GetData(0, FormationTypeId, 1)
                FormationSize = CInt(Val(game.Data.StringListObj(FormationTypeListNr).GetData(0, FormationTypeId, 2)))
                FormationHQType = CInt(Val(game.Data.StringListObj(FormationTypeListNr).GetData(0, FormationTypeId, 4)))
                RowRegime = CInt(Val(game.Data.StringListObj(RegimeFormationListNr).Data(counter1, 1)))
                RowAvailable = CInt(Val(game.Data.StringListObj(RegimeFormationListNr).Data(counter1, 4)))

                Favorite = 0
                If CInt(Val(game.Data.Designer)) >= 109 Then
                    Favorite = CInt(Val(game.Data.StringListObj(RegimeFormationListNr).Data(counter1, 7)))
                End If

                ' A row is listed only if it belongs to this regime, has a positive availability
                ' value, and matches both the size and HQ filters. All other rows are skipped
                ' without output.
                If RowRegime = RegimeId And RowAvailable > 0 And FormationSize = TabSize And FormationHQType = TabHQ Then

                    ' ReinfList is the full troop requirement of the formation type.
                    ' ReinfListNoSHQ starts as a copy, and the troops the SHQ can supply are
                    ' subtracted from it.
                    ReinfList = Helper_GetReinfListForOob(FormationTypeId, -1)
                    ReinfListNoSHQ = ReinfList.Clone()
                    SFTypeListFromSHQ = New SimpleList()
                    LackingPP = False

                    ' SHQ troops are considered only when the Use SHQ troops flag is set and the
                    ' zone has an HQ. The helper receives the full requirement and the quality
                    ' choices.
                    If HasSHQ = 1 And HQ > -1 Then
                        SFTypeListFromSHQ = Helper_GetSHQSFTypeListtForReinfList(ReinfList, HQ, QualityNr2 = 1, QualityNr3 = 1, QualityNr4 = 1, QualityNr5 = 1, Nothing, Nothing, 100, Nothing)
                    End If

                    ' Each SF type from the SHQ is mapped to its reinforcement type id, and its
                    ' weight is removed from the copy. Example: needing 6 of a type with 2
                    ' available from the SHQ leaves 4 to produce.
                    For counter2 = 0 To SFTypeListFromSHQ.Counter
                        TempValue = game.Data.SFTypeObj(SFTypeListFromSHQ.Id(counter2)).ReinforcementType
                        TempValue2 = game.Data.ReinfId(TempValue)
                        ReinfListNoSHQ.RemoveWeight(TempValue2, SFTypeListFromSHQ.Weight(counter2), 0, 0, 0, 0, 0, True, False, True)
                    Next

                    ' Picks the SF types to be newly produced for what remains, filtered by the
                    ' four quality choices and the regime.
                    SFTypeListToProduce = Helper_GetSFtypes_ForReinfList(ReinfListNoSHQ, QualityNr2 = 1, QualityNr3 = 1, QualityNr4 = 1, QualityNr5 = 1, RegimeId, False, True, Nothing, False)

                    OkByMods = True

                    ' With air enabled, the smallest SFTypeVar(18) among the theater 2 types to
                    ' produce sets the airfield level the selected hex needs. 99 stands for none
                    ' found, and 0 also skips the test. Example: a minimum of 3 hides the
                    ' formation on a hex whose location has airfield level 2, or on a hex with no
                    ' location at all.
                    If game.EventRelatedObj.Helper_AirEnabled() Then

                        TempValue = 99

                        For counter2 = 0 To SFTypeListToProduce.Counter
                            If game.Data.SFTypeObj(SFTypeListToProduce.Id(counter2)).Theater = 2 AndAlso game.Data.SFTypeObj(SFTypeListToProduce.Id(counter2)).SFTypeVar(18) < TempValue Then
                                TempValue = game.Data.SFTypeObj(SFTypeListToProduce.Id(counter2)).SFTypeVar(18)
                            End If
                        Next

                        If TempValue < 99 And TempValue > 0 Then
                            If game.Data.MapObj(0).HexObj(Hex1X, Hex1Y).Location > -1 Then
                                If game.Data.LocObj(game.Data.MapObj(0).HexObj(Hex1X, Hex1Y).Location).tempAirfieldLevel < TempValue Then
                                    OkByMods = False
                                End If
                            Else
                                OkByMods = False
                            End If
                        End If

                    End If

                    ' A formation is listed when it produces something or takes something from the
                    ' SHQ, and it passes the airfield test.
                    If (SFTypeListToProduce.Counter > -1 Or SFTypeListFromSHQ.Counter > -1) And OkByMods Then

                        ' SFTypeListAll ignores quality and the SHQ, giving the full set used for
                        ' totals and cargo cost. ItemList holds the items for what must be
                        ' produced, and ItemListSHQ holds them for the SHQ part.
                        SFTypeListAll = Helper_GetSFtypes_ForReinfList(ReinfList, True, True, True, True, RegimeId, False, True, Nothing, False)

                        TroopPerc = 100

                        ItemList = Helper_ItemList_ForSFTypeList(SFTypeListToProduce, False, 1.0F, -1)
                        ItemListAll = Helper_ItemList_ForSFTypeList(SFTypeListAll, False, 1.0F, -1)
                        ItemListSHQ = Helper_ItemList_ForSFTypeList(SFTypeListFromSHQ, False, 1.0F, -1)

                        ' SHQPerc is the share of the whole troop weight that the SHQ covers.
                        ' Example: weights total 10 and the SHQ supplies 4, so SHQPerc is 40 and
                        ' RestPerc is 60.
                        SHQPerc = 0
                        TempValue = 0
                        TempValue2 = 0

                        For counter2 = 0 To SFTypeListAll.Counter
                            TempValue += SFTypeListAll.Weight(counter2)
                        Next

                        For counter2 = 0 To SFTypeListFromSHQ.Counter
                            TempValue2 += SFTypeListFromSHQ.Weight(counter2)
                        Next

                        If TempValue2 > 0 And TempValue > 0 Then
                            SHQPerc = CInt(100 * TempValue2 / TempValue)
                        End If

                        RestPerc = 100 - SHQPerc

                        OwnedItems = 0
                        NeededItems = 0
                        TotalCargoCost = 0
                        LowestOwned = 99999999
                        LowestNeeded = 0
                        MinItemPerc = 100

                        ' For each item the whole formation uses, the HQ's stock is capped at the
                        ' amount needed for production. The item's percentage is SHQPerc plus the
                        ' owned fraction of RestPerc. Example: SHQPerc 40, need 20, own 10 gives
                        ' 40 + 10 / 20 * 60 = 70. Items with nothing needed for production are
                        ' skipped, and item 9 also sets TroopPerc.
                        For counter2 = 0 To ItemListAll.Counter
                            TempValue = 0
                            If HQ > -1 Then
                                TempValue = game.Data.UnitObj(HQ).items.list.FindWeight(ItemListAll.Id(counter2), -1, -1, -1, -1, -1)
                            End If
                            If TempValue > ItemList.FindWeight(ItemListAll.Id(counter2), -1, -1, -1, -1, -1) Then
                                TempValue = ItemList.FindWeight(ItemListAll.Id(counter2), -1, -1, -1, -1, -1)
                            End If
                            OwnedItems = TempValue
                            TempValue2 = ItemList.FindWeight(ItemListAll.Id(counter2), -1, -1, -1, -1, -1)
                            If TempValue2 < 1 Then
                                TempValue2 = 0
                            End If
                            NeededItems = TempValue2
                            If NeededItems > 0 Then
                                ItemPerc = SHQPerc + CInt(TempValue / NeededItems * RestPerc)
                                If ItemListAll.Id(counter2) = 9 Then
                                    TroopPerc = ItemPerc
                                End If
                                ' The lowest item percentage wins, and its owned and needed counts
                                ' are kept with it.
                                If MinItemPerc > ItemPerc Then
                                    MinItemPerc = ItemPerc
                                    LowestOwned = TempValue
                                    LowestNeeded = TempValue2
                                End If
                            End If
                        Next

                        ' Cargo cost is the Weight2 of each SF type times its count, summed over
                        ' the whole formation, SHQ troops included.
                        For counter2 = 0 To SFTypeListAll.Counter
                            TotalCargoCost += game.Data.SFTypeObj(SFTypeListAll.Id(counter2)).Weight2 * SFTypeListAll.Weight(counter2)
                        Next

                        ' Supply percentage is the lowest item percentage, or 100 when no item was
                        ' needed. It is then limited by TroopPerc and capped at 100.
                        ' SupplyPercCopy keeps the value from before the TroopPerc limit.
                        SufficientSupply = 100
                        If LowestNeeded > 0 Then
                            SufficientSupply = MinItemPerc
                        End If
                        SupplyPercCopy = SufficientSupply
                        SufficientSupply = Math.Min(SufficientSupply, TroopPerc)
                        If SufficientSupply > 100 Then
                            SufficientSupply = 100
                        End If

                        ' Logistics percentage is LIS against total cargo cost, capped at 100.
                        ' Example: LIS 150 and cargo 600 give 25.
                        LogisticsPerc = 100
                        If TotalCargoCost > 0 Then
                            LogisticsPerc = CInt(LIS * 100 / TotalCargoCost)
                        End If
                        If LogisticsPerc > 100 Then
                            LogisticsPerc = 100
                        End If

                        ' When the HQ stands on the selected hex, nothing needs transport, so
                        ' logistics is full and cargo cost is zero.
                        If HQ > -1 AndAlso (game.Data.UnitObj(HQ).X = Hex1X And game.Data.UnitObj(HQ).Y = Hex1Y) Then
                            LogisticsPerc = 100
                            TotalCargoCost = 0
                        End If

                        ' The raise percentage is the smaller of supply and logistics; with supply
                        ' 70 and logistics 25 it is 25.
                        RaisePerc = Math.Min(SufficientSupply, LogisticsPerc)

                        ' Counter cell text starts with a leading 2. Then, for each unit type in
                        ' columns 12 to 21, a pair of picture numbers is added, separated by #. HQ
                        ' types use the regime's two HQ sprites. Other types use the small picture
                        ' from column 3, plus one of three fixed small pictures for column 4
                        ' values 2, 3 and 4, or 0 for none.
                        CountersStr = "2"

                        For counter2 = 12 To 21
                            TempValue = CInt(Val(game.Data.StringListObj(FormationTypeListNr).GetData(0, FormationTypeId, counter2)))
                            If TempValue > 0 Then
                                TempValue2 = CInt(Val(game.Data.StringListObj(UnitTypeListNr).GetData(0, TempValue, 2)))
                                TempValue3 = CInt(Val(game.Data.StringListObj(UnitTypeListNr).GetData(0, TempValue, 3)))
                                TempValue4 = CInt(Val(game.Data.StringListObj(UnitTypeListNr).GetData(0, TempValue, 4)))
                                TempValue5 = 0

                                If TempValue2 > 0 Then
                                    TempValue3 = game.Data.RegimeObj(game.Data.Turn).HQSpriteNr
                                    TempValue5 = game.Data.RegimeObj(game.Data.Turn).HQSpriteNr2
                                Else
                                    TempValue3 = game.Data.SmallPicNr(TempValue3)
                                    If TempValue4 = 2 Then
                                        TempValue5 = 41
                                    End If
                                    If TempValue4 = 3 Then
                                        TempValue5 = 42
                                    End If
                                    If TempValue4 = 4 Then
                                        TempValue5 = 43
                                    End If
                                    If TempValue5 > 0 Then
                                        TempValue5 = game.Data.SmallPicNr(TempValue5)
                                    End If
                                End If

                                CountersStr = CountersStr & "#" & TempValue3.ToString() & "#" & TempValue5.ToString()
                            End If
                        Next

                        ' With no unit types, the string is only the leading 2, and the cell is
                        ' left empty.
                        If CountersStr.Length <= 1 Then
                            CountersStr = ""
                        End If

                        TroopsStr = ""

                        ' Troops cell text lists each reinforcement type with its count, which is
                        ' the list weight times the type's ReinfRatio, and the name cut to its
                        ' first word. Example: weight 2 with ratio 3 for a name starting with
                        ' Infantry gives 6x Infantry, or 6x Inf in a long list.
                        For counter2 = 0 To ReinfList.Counter
                            TempValue = game.HandyFunctionsObj.GetReinfTypeByID(ReinfList.Id(counter2))
                            If TempValue > -1 Then
                                TempValue4 = ReinfList.Weight(counter2) * game.Data.ReinfRatio(TempValue)

                                ' Line breaks split the cell into lines. With at most four entries
                                ' (Counter up to 3), they go before the third and fifth entries;
                                ' with more, before the fourth and seventh. Each break comes after
                                ' the comma separator.
                                If ReinfList.Counter <= 3 Then
                                    If counter2 > 0 Then
                                        TroopsStr &= ", "
                                    End If
                                    If counter2 = 2 Then
                                        TroopsStr &= vbCrLf
                                    End If
                                    If counter2 = 4 Then
                                        TroopsStr &= vbCrLf
                                    End If
                                Else
                                    If counter2 > 0 Then
                                        TroopsStr &= ", "
                                    End If
                                    If counter2 = 3 Then
                                        TroopsStr &= vbCrLf
                                    End If
                                    If counter2 = 6 Then
                                        TroopsStr &= vbCrLf
                                    End If
                                End If

                                TempStr = game.Data.ReinfName(TempValue)

                                ' Lists of five or more entries shorten three common words before
                                ' the name is cut to its first word.
                                If ReinfList.Counter > 3 Then
                                    TempStr = TempStr.Replace("Machingegun", "MG")
                                    TempStr = TempStr.Replace("Infantry", "Inf")
                                    TempStr = TempStr.Replace("Motorized Transport", "Mot")
                                End If

                                If InStr(TempStr, " ") > 0 Then
                                    TempStr = Left(TempStr, InStr(TempStr, " ") - 1)
                                End If

                                TroopsStr = TroopsStr & TempValue4.ToString() & "x " & TempStr
                            End If
                        Next

                        If TroopsStr.Length <= 1 Then
                            TroopsStr = ""
                        End If

                        ' With no troop percentage and no troop text, the cell says No models
                        ' available instead.
                        If TroopPerc = 0 And TroopsStr = "" Then
                            TroopsStr = "No models available"
                        End If

                        ' Item cost cell text is 5b followed by picture and amount pairs for each
                        ' item with a positive amount; item 9 amounts are shown multiplied by 100.
                        ItemCostStr = "5b"

                        For counter2 = 0 To ItemList.Counter
                            TempValue3 = game.Data.EventPicNr(game.EventRelatedObj.GetEventPicSlotFor(ItemList.Id(counter2), "", ""))
                            TempValue4 = ItemList.Weight(counter2)
                            If ItemList.Id(counter2) = 9 Then
                                TempValue4 *= 100
                            End If
                            If TempValue4 > 0 Then
                                ItemCostStr = ItemCostStr & "#" & TempValue3.ToString() & "#" & TempValue4.ToString()
                            End If
                        Next

                        ' Column 8 is the formation's PP cost, appended with the pp picture. If it
                        ' exceeds the regime's ResPts, the row is marked PP! and all its
                        ' percentages become 0.
                        TempValue4 = CInt(Val(game.Data.StringListObj(FormationTypeListNr).GetData(0, FormationTypeId, 8)))

                        If TempValue4 > 0 Then
                            TempValue3 = game.Data.EventPicNr(game.EventRelatedObj.GetEventPicSlotFor(-1, "", "pp"))
                            ItemCostStr = ItemCostStr & "#" & TempValue3.ToString() & "#" & TempValue4.ToString()

                            If TempValue4 > game.Data.RegimeObj(game.Data.Turn).ResPts Then
                                LackingPP = True
                                SufficientSupply = 0
                                SupplyPercCopy = 0
                                RaisePerc = 0
                            End If
                        End If

                        ' With no troops available nothing can be raised, whatever the other
                        ' percentages are.
                        If TroopPerc = 0 Then
                            SufficientSupply = 0
                            SupplyPercCopy = 0
                            RaisePerc = 0
                        End If

                        If ItemCostStr.Length <= 1 Then
                            ItemCostStr = ""
                        End If

                        ' The name is broken after its second space, or after its first when there
                        ' is only one, so it fits on two lines. Example: 1st Rifle Division
                        ' becomes 1st Rifle and Division. A name whose first space is its first
                        ' character is left whole.
                        TempValue = InStr(FormationName, " ")
                        If TempValue > 1 Then
                            TempValue2 = InStr(TempValue + 1, FormationName, " ")
                            If TempValue2 > 1 Then
                                FormationName = Left(FormationName, TempValue2) & vbCrLf & Mid(FormationName, TempValue2 + 1)
                            Else
                                FormationName = Left(FormationName, TempValue) & vbCrLf & Mid(FormationName, TempValue + 1)
                            End If
                        End If

                        If RaisePerc < 0 Then
                            RaisePerc = 0
                        End If

                        ' TableList.Length is used right after AddRowWithData as the index of the
                        ' row just added, both for its explanation and for its click texts.
                        If CInt(Val(game.Data.Designer)) >= 109 Then

                            FavoriteStr = ""
                            If Favorite = 1 Then
                                FavoriteStr = "♥"
                            End If

                            If LackingPP Then
                                TableList.AddRowWithData(FavoriteStr, CountersStr, FormationName, "PP!", TroopsStr, ItemCostStr, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            Else
                                TableList.AddRowWithData(FavoriteStr, CountersStr, FormationName, RaisePerc.ToString() & "%", TroopsStr, ItemCostStr, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If

                        ElseIf LackingPP Then
                            TableList.AddRowWithData(CountersStr, FormationName, "PP!", TroopsStr, ItemCostStr)
                        Else
                            TableList.AddRowWithData(CountersStr, FormationName, RaisePerc.ToString() & "%", TroopsStr, ItemCostStr)
                        End If

                        ' The explanation is written into column 2 first; which column ends up
                        ' holding it depends on the layout below. Example: supply 70 and logistics
                        ' 25 give You can raise 25%, followed by both reason lines.
                        TableList.TempDesc(TableList.Length, 2) = "You can raise " & RaisePerc.ToString() & "% of this Formation."

                        If Not LackingPP Then
                            If SufficientSupply < 100 Then
                                TableList.TempDesc(TableList.Length, 2) &= vbCrLf & "This because you only have the Resources to buy " & SufficientSupply.ToString() & "% of the Troops needed."
                            End If
                            If LogisticsPerc < 100 Then
                                TableList.TempDesc(TableList.Length, 2) &= vbCrLf & "This because you only have " & LogisticsPerc.ToString() & "% of the Logistical Points to the selected Hex needed to transport the new Formation there."
                            End If
                        Else
                            TableList.TempDesc(TableList.Length, 2) &= vbCrLf & "This is because you do not have the PP required."
                        End If

                        If CInt(Val(game.Data.Designer)) >= 109 Then
                            ' Click texts have the form "tooltip#event#KEY#value". The heart fires
                            ' the Present event with BOOKMARK, which toggles the favourite on the
                            ' next call. The other cells, except the % cell which keeps the
                            ' explanation, send CHOICE with the formation type id.
                            TableList.TempDesc(TableList.Length, 0) = "Click to bookmark#" & Present.ToString() & "#BOOKMARK#" & FormationTypeId.ToString()
                            TableList.TempDesc(TableList.Length, 1) = "Click to consider raising this formation#" & ButtonTemplate.ToString() & "#CHOICE#" & FormationTypeId.ToString()
                            ' This copy has to come before column 2 is overwritten on the next
                            ' line.
                            TableList.TempDesc(TableList.Length, 3) = TableList.TempDesc(TableList.Length, 2)
                            TableList.TempDesc(TableList.Length, 2) = "Click to consider raising this formation#" & ButtonTemplate.ToString() & "#CHOICE#" & FormationTypeId.ToString()
                            TableList.TempDesc(TableList.Length, 4) = "Click to consider raising this formation#" & ButtonTemplate.ToString() & "#CHOICE#" & FormationTypeId.ToString()
                            TableList.TempDesc(TableList.Length, 5) = "Click to consider raising this formation#" & ButtonTemplate.ToString() & "#CHOICE#" & FormationTypeId.ToString()
                        Else
                            ' In the older layout, column 2 is the percentage column, so it keeps
                            ' the explanation and gets no click text.
                            TableList.TempDesc(TableList.Length, 0) = "Click to consider raising this formation#" & ButtonTemplate.ToString() & "#CHOICE#" & FormationTypeId.ToString()
                            TableList.TempDesc(TableList.Length, 1) = "Click to consider raising this formation#" & ButtonTemplate.ToString() & "#CHOICE#" & FormationTypeId.ToString()
                            TableList.TempDesc(TableList.Length, 3) = "Click to consider raising this formation#" & ButtonTemplate.ToString() & "#CHOICE#" & FormationTypeId.ToString()
                            TableList.TempDesc(TableList.Length, 4) = "Click to consider raising this formation#" & ButtonTemplate.ToString() & "#CHOICE#" & FormationTypeId.ToString()
                        End If

                    End If

                End If

            Next

            ' The table is 400 pixels high, and the layout continues below it.
            GridStrength = 400
            IO_AddTable(CopyOfOobTab, 50, Position - 3, 1060, GridStrength, 40)
            Position += GridStrength + 30

        End If

        ' New SHQ tab: the price grows with the number of SHQs the regime already has.
        If TAB = 2 Then
            IO_AddTemporaryPic(35, 53, 1130, 200, "shadow/interface/oobpopup2.png", Color.White, 0, "", -1, "", -1)
            Column1 += 30
            Position += 10
            TempValue = 0
            ' Counts the regime's own SHQ units that have a historical entry and are not
            ' predefined.
            For counter1 = 0 To game.Data.UnitCounter
                HisNr = game.Data.UnitObj(counter1).Historical
                If HisNr > -1 And game.Data.UnitObj(counter1).PreDef = -1 And game.Data.UnitObj(counter1).Regime = game.Data.Turn AndAlso game.Data.HistoricalUnitObj(HisNr).Type = tHistUnitType.SHQ Then
                    TempValue += 1
                End If
            Next
            ' The cost adds 10, 20, 30 and so on, one step per existing SHQ, so n SHQs give 10 * n
            ' * (n + 1) / 2 PP. Example: 3 SHQs give 60 PP; with none the sum is 0, and the
            ' minimum of 1 PP applies.
            TempValue2 = 10
            TempValue3 = 0
            For counter1 = 1 To TempValue
                TempValue3 += TempValue2
                TempValue2 += 10
            Next
            If TempValue3 < 1 Then
                TempValue3 = 1
            End If
            TempStr = "SHQs contain a big amount of overhead and should be used very sparsely." & vbCrLf & "Cost of creating a new SHQ is " & TempValue3.ToString() & " PP. "
            If Not IsZoneCity Then
                TempStr &= vbCrLf & vbCrLf & "You can only create a new SHQ in a Zone City."
            End If
            Position += IO_AddTextAndReturnHeight(TempStr, Column1, Position, TextWidth, IO_ColNr.Black, IO_FontNr.Regular)
            Position += 30
            ' The button sends CHOICE2 with the cost. It is disabled outside the zone city or when
            ' ResPts is below the cost, and its tooltip says which.
            If Not IsZoneCity Then
                IO_AddButton("Prod", Column1, Position, 250, "CHOICE2", TempValue3, 1, "You cannot create an SHQ outside a Zone City", -1, 0)
            ElseIf game.Data.RegimeObj(game.Data.Turn).ResPts >= TempValue3 Then
                IO_AddButton("Prod", Column1, Position, 250, "CHOICE2", TempValue3, 0, "Create new SHQ", ButtonTemplate, 0)
            Else
                IO_AddButton("Prod", Column1, Position, 250, "CHOICE2", TempValue3, 1, "You do not have the PP to create a new SHQ", -1, 0)
            End If
            Position += 45
        End If

        ' New Air OHQ tab: a fixed price of 15 PP, with the same zone city and PP rules as the SHQ
        ' tab, sent as CHOICE5.
        If TAB = 5 Then
            IO_AddTemporaryPic(35, 53, 1130, 200, "shadow/interface/oobpopup2.png", Color.White, 0, "", -1, "", -1)
            Column1 += 30
            Position += 10
            TempValue = 0
            TempValue2 = 15
            TempValue3 = TempValue2
            If TempValue3 < 1 Then
                TempValue3 = 1
            End If
            TempStr = "Air OHQs allow you to put a command layer over multiple Air Units. " & vbCrLf & "Cost of creating a new Air OHQ is " & TempValue2.ToString() & " PP. "
            If Not IsZoneCity Then
                TempStr &= vbCrLf & vbCrLf & "You can only create a new AIR OHQ in a Zone City."
            End If
            Position += IO_AddTextAndReturnHeight(TempStr, Column1, Position, TextWidth, IO_ColNr.Black, IO_FontNr.Regular)
            Position += 30
            If Not IsZoneCity Then
                IO_AddButton("Prod", Column1, Position, 250, "CHOICE5", TempValue3, 1, "You cannot create an Air OHQ outside a Zone City", -1, 0)
            ElseIf game.Data.RegimeObj(game.Data.Turn).ResPts >= TempValue2 Then
                IO_AddButton("Prod", Column1, Position, 250, "CHOICE5", TempValue3, 0, "Create new AIR OHQ", ButtonTemplate, 0)
            Else
                IO_AddButton("Prod", Column1, Position, 250, "CHOICE5", TempValue3, 1, "You do not have the PP to create a new Air OHQ", -1, 0)
            End If
            Position += 45
        End If

        ' Missing Unit tab: for each HQ of this regime below SHQ level, compares the sub-units its
        ' formation type lists with those attached to it, and collects one entry per missing
        ' sub-unit.
        If TAB = 3 Then
            IO_AddTemporaryPic(35, 53, 1130, 200, "shadow/interface/oobpopup2.png", Color.White, 0, "", -1, "", -1)
            Column1 += 30
            Position += 10
            TempValue = 0
            SHQList = New SimpleList()

            For counter1 = 0 To game.Data.UnitCounter
                HisNr3 = game.Data.UnitObj(counter1).Historical
                ' Candidates are the regime's non-predefined HQ units with a historical entry
                ' whose type is below SHQ. Historical variables 1, 2 and 3 hold formation type,
                ' unit type and HQ type.
                If HisNr3 > -1 And game.Data.UnitObj(counter1).PreDef = -1 And game.Data.UnitObj(counter1).Regime = game.Data.Turn AndAlso (game.Data.UnitObj(counter1).IsHQ And game.Data.HistoricalUnitObj(HisNr3).Type < tHistUnitType.SHQ) Then
                    FormationTypeId3 = game.Data.HistoricalUnitObj(HisNr3).GiveHisVarValue(1)
                    If FormationTypeId3 > 0 Then
                        HQType3 = game.Data.HistoricalUnitObj(HisNr3).GiveHisVarValue(3)
                        MissingList = New SimpleList()
                        PresentList = New SimpleList()
                        TempValue = game.Data.StringListObj(FormationTypeListNr).FindRow(0, FormationTypeId3)
                        CostPP = CInt(Val(game.Data.StringListObj(FormationTypeListNr).Data(TempValue, 8)))
                        SubCount = 0
                        If TempValue > -1 Then
                            ' Columns 13 to 21 are the sub-unit types; column 12, the type that
                            ' the Missing HQ tab treats as the HQ, is left out here. A type that
                            ' repeats builds a weight above 1.
                            For counter2 = 13 To 21
                                TempValue2 = CInt(Val(game.Data.StringListObj(FormationTypeListNr).Data(TempValue, counter2)))
                                If TempValue2 > 0 Then
                                    MissingList.AddWeight(TempValue2, 1, 0, 0, 0, 0, 0, True, False, False)
                                    SubCount += 1
                                End If
                            Next
                            ' Sub-units are units whose HQ field points at this HQ and whose HQ
                            ' type matches the HQ's; each adds its unit type to PresentList.
                            For counter2 = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(counter2).HQ = counter1 Then
                                    SubHisNr = game.Data.UnitObj(counter2).Historical
                                    If SubHisNr > -1 And game.Data.UnitObj(counter2).PreDef = -1 And game.Data.UnitObj(counter2).Regime = game.Data.Turn Then
                                        TempValue2 = game.Data.HistoricalUnitObj(SubHisNr).GiveHisVarValue(2)
                                        TempValue3 = game.Data.HistoricalUnitObj(SubHisNr).GiveHisVarValue(3)
                                        If HQType3 = TempValue3 Then
                                            PresentList.AddWeight(TempValue2, 1, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                    End If
                                End If
                            Next
                            ' Subtracting what is attached from what is expected, then dropping
                            ' types at zero or below, leaves the missing counts. Example:
                            ' expecting two of type 5 and one of type 8, with one type 5 attached,
                            ' leaves one of each.
                            MissingList.RemoveWeight(PresentList)
                            MissingList.removeWeight0orLower()
                            ' The formation's PP cost is split over its sub-units and rounded up:
                            ' 30 PP for 4 sub-units costs 8 each.
                            If SubCount > 0 Then
                                CostPP = CInt(Math.Ceiling(CostPP / SubCount))
                            End If
                            If MissingList.Counter > -1 Then
                                For counter2 = 0 To MissingList.Counter
                                    ' One SHQList entry is added per missing copy: Id is the unit
                                    ' type, Weight is the HQ's unit number, and Data1 is the cost.
                                    For counter4 = 1 To MissingList.Weight(counter2)
                                        SHQList.Add(MissingList.Id(counter2), counter1, CostPP, 0, 0, 0, 0, False, False)
                                    Next
                                Next
                            End If
                        End If
                    End If
                End If
            Next

            TempStr = "Sometimes a multi-unit Formation will lose one of its sub units in battle." & vbCrLf & "Here you can restore them for the HQs subject to SHQ of this zone." & vbCrLf & vbCrLf
            IO_AddText(TempStr, Column1, Position, TextWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Position += 60

            ' The header check below compares only with the previous entry, so one HQ's entries
            ' form a single block only when the sort keeps them together.
            SHQList.Sort()
            LastUnitShown = -1

            For counter1 = 0 To SHQList.Counter
                ReinfId = SHQList.Id(counter1)
                CostPerUnit = SHQList.Data1(counter1)
                UnitNr = SHQList.Weight(counter1)
                UnitHisNr = game.Data.UnitObj(UnitNr).Historical
                UnitFormationType = game.Data.HistoricalUnitObj(UnitHisNr).GiveHisVarValue(1)

                If UnitNr <> LastUnitShown Then
                    Position += 22
                    TempStr = game.Data.UnitObj(UnitNr).Name & " is missing the following sub-units:"
                    IO_AddText(TempStr, Column1, Position, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    Position += 24
                    LastUnitShown = UnitNr
                End If

                ' Builds the requirement for this one sub-unit type, with all qualities allowed,
                ' and the items needed to produce it.
                ReinfList3 = Helper_GetReinfListForOob(UnitFormationType, ReinfId)
                SFTypeList3 = Helper_GetSFtypes_ForReinfList(ReinfList3, True, True, True, True, RegimeId, False, True, Nothing, False)
                ItemList3 = Helper_ItemList_ForSFTypeList(SFTypeList3, True, 1.0F, -1)

                OwnedItems3 = 0
                NeededItems3 = 0
                CargoCost3 = 0
                LowestOwned3 = 99999999
                LowestNeeded3 = 0

                ' Item percentage uses the item with the smallest owned count among those needed,
                ' each count capped at its need. Example: owning 5 of 20 of one item and 0 of 3 of
                ' another picks 0 of 3, so 0%.
                For counter2 = 0 To ItemList3.Counter
                    TempValue = 0
                    If HQ > -1 Then
                        TempValue = game.Data.UnitObj(HQ).items.list.FindWeight(ItemList3.Id(counter2), -1, -1, -1, -1, -1)
                    End If
                    If TempValue > ItemList3.Weight(counter2) Then
                        TempValue = ItemList3.Weight(counter2)
                    End If
                    OwnedItems3 += TempValue
                    NeededItems3 += ItemList3.Weight(counter2)
                    If LowestOwned3 > TempValue And ItemList3.Weight(counter2) > 0 Then
                        LowestOwned3 = TempValue
                        LowestNeeded3 = ItemList3.Weight(counter2)
                    End If
                Next

                For counter2 = 0 To SFTypeList3.Counter
                    CargoCost3 += game.Data.SFTypeObj(SFTypeList3.Id(counter2)).Weight2 * SFTypeList3.Weight(counter2)
                Next

                ItemsPerc3 = 100
                If LowestNeeded3 > 0 Then
                    ItemsPerc3 = CInt(LowestOwned3 * 100 / LowestNeeded3)
                End If
                If ItemsPerc3 > 100 Then
                    ItemsPerc3 = 100
                End If

                ' Logistics follows the same rule as the formation table: LIS over cargo cost,
                ' capped at 100, and full when the HQ stands on the selected hex.
                LogiPerc3 = 100
                If CargoCost3 > 0 Then
                    LogiPerc3 = CInt(LIS * 100 / CargoCost3)
                End If
                If LogiPerc3 > 100 Then
                    LogiPerc3 = 100
                End If

                If HQ > -1 AndAlso (game.Data.UnitObj(HQ).X = Hex1X And game.Data.UnitObj(HQ).Y = Hex1Y) Then
                    LogiPerc3 = 100
                    CargoCost3 = 0
                End If

                UnitTypeName = game.Data.StringListObj(UnitTypeListNr).GetData(0, ReinfId, 1)
                IO_AddText(UnitTypeName, Column1, Position + 6, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                TempStr = ItemsPerc3.ToString() & "% Items"
                IO_AddText(TempStr, Column1 + 300, Position + 6, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                TempStr = LogiPerc3.ToString() & "% Logistics"
                IO_AddText(TempStr, Column1 + 450, Position + 6, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                ' The button value packs unit number and unit type: unit 12 with type 7 gives
                ' 120007. The two parts can be split by dividing by 10000 while the type id stays
                ' below 10000.
                TempValue3 = UnitNr * 10000 + ReinfId

                ' Reform w.Troops needs items and logistics of at least 50 percent and enough PP
                ' for the per-unit cost; Reform Blank only needs some logistics.
                TroopsDisabled = 0
                BlankDisabled3 = 0

                If LogiPerc3 < GUI_ProduceOob_ShowEmpty Then
                    TroopsDisabled = 1
                End If
                If ItemsPerc3 < GUI_ProduceOob_ShowEmpty Then
                    TroopsDisabled = 1
                End If
                If game.Data.RegimeObj(game.Data.Turn).ResPts < CostPerUnit Then
                    TroopsDisabled = 1
                End If
                If LogiPerc3 < 1 Then
                    BlankDisabled3 = 1
                End If

                IO_AddButton("Reform w.Troops", Column1 + 590, Position, 220, "CHOICE3", TempValue3, TroopsDisabled, "Your SHQ must have the Items needed to produce the Troops needed", ButtonTemplate, 0)
                IO_AddButton("Reform Blank", Column1 + 810, Position, 190, "CHOICE3B", TempValue3, BlankDisabled3, "Places a new Unit without Troops. ", ButtonTemplate, 0)

                Position += 32
            Next

            ' An empty SHQList has Counter -1, so the explanatory line is shown instead of a list.
            If SHQList.Counter = -1 Then
                TempStr = "There are no Formations that are missing subparts for HQs attached to SHQ of current zone."
                IO_AddText(TempStr, Column1, Position, TextWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Position += 42
            End If

        End If

        ' Missing HQ tab: for each non-HQ unit whose formation type starts with an HQ type, checks
        ' whether any HQ of the same formation type and HQ type exists, and lists the unit if none
        ' does.
        If TAB = 4 Then

            TempValue = 0
            Column1 += 30
            Position += 10
            IO_AddTemporaryPic(35, 53, 1130, 200, "shadow/interface/oobpopup2.png", Color.White, 0, "", -1, "", -1)
            HQList = New SimpleList()

            For counter1 = 0 To game.Data.UnitCounter
                HisNr4 = game.Data.UnitObj(counter1).Historical
                If HisNr4 > -1 And game.Data.UnitObj(counter1).PreDef = -1 And game.Data.UnitObj(counter1).Regime = game.Data.Turn AndAlso Not game.Data.UnitObj(counter1).IsHQ Then
                    FormationTypeId4 = game.Data.HistoricalUnitObj(HisNr4).GiveHisVarValue(1)
                    If FormationTypeId4 > 0 Then
                        HQType4 = game.Data.HistoricalUnitObj(HisNr4).GiveHisVarValue(3)
                        MissingHQList = New SimpleList()
                        PresentHQList = New SimpleList()
                        TempValue = game.Data.StringListObj(FormationTypeListNr).FindRow(0, FormationTypeId4)
                        CostPP4 = CInt(Val(game.Data.StringListObj(FormationTypeListNr).Data(TempValue, 8)))
                        If TempValue > -1 Then
                            ' Column 12 is the formation's first unit type. Only when that type is
                            ' marked as HQ (column 2 equal to 1) can the formation be missing an
                            ' HQ.
                            TempValue2 = CInt(Val(game.Data.StringListObj(FormationTypeListNr).Data(TempValue, 12)))
                            TempValue3 = CInt(Val(game.Data.StringListObj(UnitTypeListNr).GetData(0, TempValue2, 2)))
                            If TempValue3 = 1 Then
                                If TempValue2 > 0 Then
                                    MissingHQList.Add(TempValue2, 1, 0, 0, 0, 0, 0, True, False)
                                End If
                                ' Every HQ of the regime with the same formation type and HQ type
                                ' counts as present, wherever it is attached.
                                For counter2 = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(counter2).IsHQ Then
                                        HQHisNr = game.Data.UnitObj(counter2).Historical
                                        If HQHisNr > -1 And game.Data.UnitObj(counter2).PreDef = -1 And game.Data.UnitObj(counter2).Regime = game.Data.Turn Then
                                            TempValue = game.Data.HistoricalUnitObj(HQHisNr).GiveHisVarValue(1)
                                            TempValue2 = game.Data.HistoricalUnitObj(HQHisNr).GiveHisVarValue(2)
                                            TempValue3 = game.Data.HistoricalUnitObj(HQHisNr).GiveHisVarValue(3)
                                            If FormationTypeId4 = TempValue And TempValue3 = HQType4 Then
                                                PresentHQList.Add(TempValue2, 1, 0, 0, 0, 0, 0, True, False)
                                            End If
                                        End If
                                    End If
                                Next
                                ' The missing list holds a single HQ type, so one matching HQ
                                ' anywhere clears it.
                                MissingHQList.RemoveWeight(PresentHQList)
                                MissingHQList.removeWeight0orLower()
                                ' An HQ costs half the formation's PP, rounded up: 25 PP gives 13.
                                CostPP4 = CInt(Math.Ceiling(CostPP4 / 2))
                                If MissingHQList.Counter > -1 Then
                                    For counter2 = 0 To MissingHQList.Counter
                                        ' Each unit lacking its HQ adds its own entry, so several
                                        ' units of one formation give several entries, shown as
                                        ' one row below.
                                        HQList.Add(MissingHQList.Id(counter2), counter1, CostPP4, 0, 0, 0, 0, False, False)
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            TempStr = "Sometimes a multi-unit Formations will lose its HQ." & vbCrLf & "Here you can restore those lost HQs."
            IO_AddText(TempStr, Column1, Position, TextWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Position += 40

            HQList.Sort()
            LastFormationShown = -1
            LastHQType = -1

            For counter1 = 0 To HQList.Counter
                ReinfId4 = HQList.Id(counter1)
                CostPerUnit4 = HQList.Data1(counter1)
                UnitNr4 = HQList.Weight(counter1)
                UnitHisNr4 = game.Data.UnitObj(UnitNr4).Historical
                UnitFormationType4 = game.Data.HistoricalUnitObj(UnitHisNr4).GiveHisVarValue(1)
                UnitHQType4 = game.Data.HistoricalUnitObj(UnitHisNr4).GiveHisVarValue(3)

                ' Only the first entry of each formation and HQ type gets a row and buttons. Later
                ' units with the same formation and HQ type are only named on that row. The test
                ' compares the formation and HQ type of the previous entry, so this relies on the
                ' sort putting entries of one formation type next to each other.
                If UnitFormationType4 <> LastFormationShown Or UnitHQType4 <> LastHQType Then
                    Position += 22
                    TempStr = game.Data.UnitObj(UnitNr4).Name

                    ' Names every later entry of the same formation and HQ type, wherever it lies
                    ' in the list.
                    For counter4 = counter1 + 1 To HQList.Counter
                        OtherUnitNr = HQList.Weight(counter4)
                        OtherHisNr = game.Data.UnitObj(OtherUnitNr).Historical
                        OtherFormationType = game.Data.HistoricalUnitObj(OtherHisNr).GiveHisVarValue(1)
                        OtherHQType = game.Data.HistoricalUnitObj(OtherHisNr).GiveHisVarValue(3)
                        If UnitFormationType4 = OtherFormationType And UnitHQType4 = OtherHQType Then
                            TempStr = TempStr & ", " & game.Data.UnitObj(OtherUnitNr).Name
                        End If
                    Next

                    TempStr &= " missing a HQ."
                    Position += IO_AddTextAndReturnHeight(TempStr, Column1, Position, 800, IO_ColNr.Black, IO_FontNr.Regular)
                    Position += 14

                    ' Item and logistics percentages follow the same method as the Missing Unit
                    ' tab, applied to the HQ's unit type.
                    ReinfList4 = Helper_GetReinfListForOob(UnitFormationType4, ReinfId4)
                    SFTypeList4 = Helper_GetSFtypes_ForReinfList(ReinfList4, True, True, True, True, RegimeId, False, True, Nothing, False)
                    ItemList4 = Helper_ItemList_ForSFTypeList(SFTypeList4, True, 1.0F, -1)

                    OwnedItems4 = 0
                    NeededItems4 = 0
                    LowestOwned4 = 99999999
                    LowestNeeded4 = 0
                    CargoCost4 = 0

                    For counter2 = 0 To ItemList4.Counter
                        TempValue = 0
                        If HQ > -1 Then
                            TempValue = game.Data.UnitObj(HQ).items.list.FindWeight(ItemList4.Id(counter2), -1, -1, -1, -1, -1)
                        End If
                        If TempValue > ItemList4.Weight(counter2) Then
                            TempValue = ItemList4.Weight(counter2)
                        End If
                        OwnedItems4 += TempValue
                        NeededItems4 += ItemList4.Weight(counter2)
                        If LowestOwned4 > TempValue And ItemList4.Weight(counter2) > 0 Then
                            LowestOwned4 = TempValue
                            LowestNeeded4 = ItemList4.Weight(counter2)
                        End If
                    Next

                    For counter2 = 0 To SFTypeList4.Counter
                        CargoCost4 += game.Data.SFTypeObj(SFTypeList4.Id(counter2)).Weight2 * SFTypeList4.Weight(counter2)
                    Next

                    ItemsPerc4 = 100
                    If LowestNeeded4 > 0 Then
                        ItemsPerc4 = CInt(LowestOwned4 * 100 / LowestNeeded4)
                    End If
                    If ItemsPerc4 > 100 Then
                        ItemsPerc4 = 100
                    End If

                    LogiPerc4 = 100
                    If CargoCost4 > 0 Then
                        LogiPerc4 = CInt(LIS * 100 / CargoCost4)
                    End If
                    If LogiPerc4 > 100 Then
                        LogiPerc4 = 100
                    End If

                    If HQ > -1 AndAlso (game.Data.UnitObj(HQ).X = Hex1X And game.Data.UnitObj(HQ).Y = Hex1Y) Then
                        LogiPerc4 = 100
                        CargoCost4 = 0
                    End If

                    UnitTypeName = game.Data.StringListObj(UnitTypeListNr).GetData(0, ReinfId4, 1)
                    IO_AddText(UnitTypeName, Column1, Position + 6, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    TempStr = ItemsPerc4.ToString() & "% Items"
                    IO_AddText(TempStr, Column1 + 300, Position + 6, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    TempStr = LogiPerc4.ToString() & "% Logistics"
                    IO_AddText(TempStr, Column1 + 450, Position + 6, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    ' Uses the same packing as the Missing Unit tab, with the first unit of the
                    ' group; these buttons send CHOICE4 and CHOICE4B.
                    TempValue3 = UnitNr4 * 10000 + ReinfId4

                    TroopsDisabled = 0
                    If LogiPerc4 < GUI_ProduceOob_ShowEmpty Then
                        TroopsDisabled = 1
                    End If
                    If ItemsPerc4 < GUI_ProduceOob_ShowEmpty Then
                        TroopsDisabled = 1
                    End If
                    If game.Data.RegimeObj(game.Data.Turn).ResPts < CostPerUnit4 Then
                        TroopsDisabled = 1
                    End If

                    BlankDisabled4 = 0
                    If LogiPerc4 < 1 Then
                        BlankDisabled4 = 1
                    End If

                    IO_AddButton("Reform w.Troops", Column1 + 590, Position, 220, "CHOICE4", TempValue3, TroopsDisabled, "Your SHQ must have the Items needed to produce the Troops needed", ButtonTemplate, 0)
                    IO_AddButton("Reform Blank", Column1 + 810, Position, 190, "CHOICE4B", TempValue3, BlankDisabled4, "Places a new Unit without Troops. ", ButtonTemplate, 0)

                    Position += 45
                    LastFormationShown = UnitFormationType4
                    LastHQType = UnitHQType4
                End If
            Next

            ' With no entries, an explanatory line takes the place of the list.
            If HQList.Counter = -1 Then
                Position += 20
                TempStr = "There are no HQs missing for units attached to SHQ of current zone."
                IO_AddText(TempStr, Column1, Position, TextWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Position += 42
            End If

        End If

        Position += 15

        ' The New Formation tab switched ButtonTemplate to event 578, so it is set back to 522 for
        ' the Cancel button.
        ButtonTemplate = CheckGetEventByLib("SE_Present", 522, 0, 0)

        ' Cancel sends CHOICE with value 0 and is added on every tab.
        IO_AddButton("Cancel", Column1, Position, 120, "CHOICE", 0, 0, "Abort recruitment", ButtonTemplate, 0)

        ' Restores the matrix copied before the logistics prediction, under the same location
        ' test, so its values after this run are the same as before it.
        If LocationNr > -1 Then
            For mapcounter3 = 0 To game.Data.MapObj(0).MapWidth
                For mapcounter4 = 0 To game.Data.MapObj(0).MapHeight
                    game.EditObj.TempValue(0).Value(mapcounter3, mapcounter4) = SavedMatrix.Value(mapcounter3, mapcounter4)
                Next
            Next
        End If

    End Sub


End Class
