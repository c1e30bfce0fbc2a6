' Builds the bottom information panel for the selected unit by issuing a long sequence of IO_Add
' calls that place pictures, texts, coloured bars and buttons at fixed pixel positions. It first
' resolves string-list handles and looks up the unit's regime profile, commander and HQ, then
' clears the IO buffer before anything is added. A recon level held in ReconCoordinate.x decides
' how much the viewing side sees of each statistic: the true value, a fog-randomised value, or a
' question mark. For units of the regime whose turn it is, or in debug mode, it then adds a
' logistics block. That block shows per-item stocks and deliveries for a normal unit, or four
' supply and replacement rows for a supreme HQ, followed by a column of navigation buttons on the
' right.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Reads the unit to show from game.EditObj.UnitSelected and compares its regime with
    ''' game.Data.Turn to decide what the viewing side may see and click.
    ''' </summary>
    Public Sub Hardcoded_Gui_Unit_Bottom(ByVal feedback As Integer)

        ' SE_Data is the library name passed to CheckStringlistID for every data list resolved
        ' below.
        Dim SE_Data As String = "SE_Data"
        Dim SFWeightVarB As Integer
        Dim SFItemVarB As Integer
        Dim CommanderID As Integer
        Dim Col3 As IO_ColNr
        Dim ProfileNr As Integer
        Dim SupplyProfileNr As Integer
        Dim ButtonEvent As Integer
        Dim BackgroundPic As Integer
        Dim SFWeightVarC As Integer
        Dim SFItemVarC As Integer
        Dim VacantPost As Integer
        Dim Historical As Integer
        Dim HQHistorical As Integer
        Dim HQ_Unit As Integer
        Dim StatValue As Integer
        Dim TempItems As ItemList
        Dim i As Integer
        Dim k As Integer
        Dim TempCoordinate As Coordinate
        Dim ReconCoordinate As Coordinate
        Dim BaseX As Integer
        Dim BaseY As Integer
        Dim RegimeID As Integer
        Dim RegimeNr As Integer
        Dim ProfileType As Integer
        Dim FogFactor As Single
        Dim FogRange As Single
        Dim RandomFactor As Single
        Dim TempStr As String
        Dim TempStr2 As String
        Dim TempStr3 As String
        Dim LastName As String
        Dim JobTitle As String
        Dim UnitName As String
        Dim ItemName As String
        Dim ShqUnit As Integer
        Dim KnownStart As SimpleList
        Dim RedBlueMultiList As Integer
        Dim RegimeProfileList As Integer
        Dim UnitReturnsList As Integer
        Dim StringList148 As Integer
        Dim StringList144 As Integer
        Dim ItemTypeList As Integer
        Dim StringList166 As Integer
        Dim CharacterList As Integer
        Dim PortraitList As Integer
        Dim StockLogList As Integer
        Dim StringList306 As Integer
        Dim StringList310 As Integer
        Dim IOListID As Integer
        Dim PresentListID As Integer
        Dim ValueA As Integer
        Dim ValueB As Integer
        Dim ValueC As Integer
        Dim ValueD As Integer
        Dim ValueE As Integer
        Dim ValueF As Integer
        Dim StartStock As Integer
        Dim WeaponsHeld As Integer
        Dim StockNr As Integer
        Dim ColorRed As Integer
        Dim ColorGreen As Integer
        Dim ColorBlue As Integer
        Dim Perc As Integer
        Dim A1 As Integer
        Dim B1 As Integer
        Dim UnitID As Integer
        Dim UnitNr As Integer
        Dim SFItemVarA As Integer
        Dim SFWeightVarA As Integer
        Dim FuelProblem As Boolean
        Dim SFQty As Integer
        Dim TempSF As Integer
        Dim SFType As Integer
        Dim IconPic As Integer
        Dim IconPic2 As Integer
        Dim PointsAllowed As Integer
        Dim Achieved As Integer
        Dim Requested As Integer
        Dim DeliveredA As Integer
        Dim DeliveredB As Integer
        Dim DeliveredC As Integer
        Dim DeliveredD As Integer
        Dim ReturnedD As Integer
        Dim AllowedA As Integer
        Dim AllowedB As Integer
        Dim AllowedC As Integer
        Dim AllowedD As Integer
        Dim UsedA As Integer
        Dim UsedB As Integer
        Dim UsedC As Integer
        Dim UsedD As Integer

        ' Each CheckStringlistID call resolves a list by library name and number into an id, and
        ' GetStringListByID turns that id into the index used with game.Data.StringListObj in all
        ' the GetData calls that follow.
        RedBlueMultiList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        RegimeProfileList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 143, 0, 0))
        UnitReturnsList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 160, 0, 0))
        StringList148 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 148, 0, 0))
        StringList144 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        ItemTypeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 149, 0, 0))
        StringList166 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 166, 0, 0))
        CharacterList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        PortraitList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 204, 0, 0))
        StockLogList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 293, 0, 0))
        StringList306 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 306, 0, 0))
        StringList310 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 310, 0, 0))

        IOListID = CheckStringlistID("SE_IO", 158, 0, 0)
        PresentListID = CheckStringlistID("SE_Present", 165, 0, 0)

        ' The -1 defaults mean "none"; later code tests ShqUnit and HQ_Unit against -1 and
        ' CommanderID against 0 before using them.
        UnitID = game.EditObj.UnitSelected
        ShqUnit = -1
        HQ_Unit = -1
        Col3 = IO_ColNr.White
        CommanderID = -1
        Historical = -1
        HQHistorical = -1
        KnownStart = New SimpleList
        If UnitID > -1 Then
            RegimeNr = game.Data.UnitObj(UnitID).Regime
            RegimeID = game.Data.RegimeObj(RegimeNr).id
            ' Column 1 of the regime profile row, looked up by regime id, chooses how the
            ' commander is found: value 1 reads it from historical unit data, any other value asks
            ' Helper_GetCharacterId.
            ProfileType = CInt(Val(game.Data.StringListObj(RegimeProfileList).GetData(0, RegimeID, 1)))
            UnitName = game.Data.UnitObj(UnitID).Name
            HQ_Unit = game.Data.UnitObj(UnitID).HQ
            Historical = game.Data.UnitObj(UnitID).Historical
            ' For profile type 1, a non-HQ unit that has an HQ takes the commander stored on the
            ' HQ's historical unit, replacing the one read from its own; an HQ keeps its own. Both
            ' reads use historical variable 61.
            If ProfileType = 1 Then
                If Historical > -1 Then
                    CommanderID = game.Data.HistoricalUnitObj(Historical).GiveHisVarValue(61)
                End If
                If game.Data.UnitObj(UnitID).IsHQ = False Then
                    If HQ_Unit > -1 Then
                        HQHistorical = game.Data.UnitObj(HQ_Unit).Historical
                        If HQHistorical > -1 Then
                            CommanderID = game.Data.HistoricalUnitObj(HQHistorical).GiveHisVarValue(61)
                        End If
                    End If
                End If
            Else
                CommanderID = Helper_GetCharacterId(RegimeID, 11, RegimeID, -1, -1)
            End If
            ' A unit whose historical unit is of type SHQ is marked as the supreme HQ; ShqUnit
            ' then equals UnitID and switches both the logistics block and the extra buttons
            ' further down.
            If game.Data.HistoricalUnitObj(Historical).Type = tHistUnitType.SHQ Then
                ShqUnit = UnitID
            End If
        End If

        ' The buffer is cleared before any element is added, so the panel is rebuilt from nothing
        ' on each call; UNIT and POPUP are stored as hidden values with it.
        IO_AddClear()
        IO_AddHidden("UNIT", UnitID)
        IO_AddHidden("POPUP", 0)
        game.EditObj.interfaceCue = 0


        '-------------------------------------------------------------
        BackgroundPic = game.Data.FindEventPic("", 2, "SE_Present")
        ' The 1280-pixel background picture is added before every other element of the panel.
        IO_AddEventPic(0, 0, 1280, BackgroundPic)

        ' Three chained lookups: column 2 of the regime profile gives a profile number, column 1
        ' of that row in list 306 gives a supply profile number, and column 6 of that row in list
        ' 310 gives VacantPost, which decides whether a vacant-post portrait appears when there is
        ' no commander.
        ProfileNr = CInt(Val(game.Data.StringListObj(RegimeProfileList).GetData(0, RegimeID, 2)))
        SupplyProfileNr = CInt(Val(game.Data.StringListObj(StringList306).GetData(0, ProfileNr, 1)))
        VacantPost = CInt(Val(game.Data.StringListObj(StringList310).GetData(0, SupplyProfileNr, 6)))

        'load character portrait image
        If CommanderID > 0 Then
            ' Only a CommanderID above 0 counts as a commander. Column 12 of the character row
            ' selects a portrait row whose column 1 is the image path, and columns 3 and 4 are the
            ' two name parts printed under the portrait.
            ValueA = CInt(Val(game.Data.StringListObj(CharacterList).GetData(0, CommanderID, 12)))
            TempStr = game.Data.StringListObj(PortraitList).GetData(0, ValueA, 1)
            TempStr3 = game.Data.StringListObj(CharacterList).GetData(0, CommanderID, 3)
            LastName = game.Data.StringListObj(CharacterList).GetData(0, CommanderID, 4)
            JobTitle = Helper_GetCharacterJobTitle(CommanderID, False, False)

            ' The portrait's click event 531 is wired only when the unit belongs to the regime
            ' whose turn it is; for any other regime -1 is passed instead.
            ValueA = CheckGetEventByLib("SE_Present", 531, 0, 0)
            If RegimeNr <> game.Data.Turn Then ValueA = -1
            Helper_AddPortraitUdsCode(CommanderID, 13, 16, 100, 100, game.Data.RegimeObj(game.Data.Turn).id, 0, "CHARID", CommanderID, ValueA, False, "This is the " + JobTitle + ":" + vbCrLf + TempStr3 + " " + LastName + ".", "", 0, 0)
            TempStr2 = "Commander"
            ' Profile type 1 keeps the caption Commander; other types take column 10 of the regime
            ' profile row, falling back to Leader when that cell is empty.
            If ProfileType > 1 Then
                TempStr2 = game.Data.StringListObj(RegimeProfileList).GetData(0, RegimeID, 10)
                If TempStr2 = "" Then TempStr2 = "Leader"
            End If
            ' Caption, first name part and last name are stacked on three lines in a single text
            ' block below the portrait.
            TempStr2 = TempStr2 + vbCrLf + TempStr3 + vbCrLf + LastName
            IO_AddText(TempStr2, 11, 124, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

        ElseIf VacantPost > 0 Then
            ' With no commander but a positive VacantPost, a fixed placeholder image is shown and
            ' no character id or name is attached to the portrait.
            TempStr = "shadow/faces200/vacant.png"
            Helper_AddPortraitUdsCode(CommanderID, 13, 16, 100, 100, game.Data.RegimeObj(game.Data.Turn).id, 0, "", -1, ValueA, False, "Commander still needs to be appointed", TempStr, 0, 0)
            TempStr2 = "Vacant post"
            IO_AddText(TempStr2, 11, 124, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        End If

        UnitNr = UnitID
        ' ReconCoordinate.x acts as a visibility level for the rest of the panel. A value of 3
        ' means full information and is forced for the player's own units, in round 0, or when fog
        ' of war is off; otherwise GetReconMinusHide supplies it. Further down, x equal to 2 blurs
        ' each statistic with a random factor, and x below 2 replaces the statistic with a
        ' question mark.
        If game.Data.UnitObj(UnitNr).Regime = game.Data.Turn Or game.Data.Round = 0 Or game.Data.FOWOn = False Then
            ReconCoordinate.x = 3
        Else
            ReconCoordinate = game.HandyFunctionsObj.GetReconMinusHide(UnitNr, game.Data.Turn, False)
        End If
        ' GetMoveTypeLogo returns a coordinate whose y is used as a subformation index. When both
        ' parts are valid, the text is that subformation's movement type name, taken from its own
        ' MoveType if set and from its type otherwise. When only x is valid the text is Immobile;
        ' with no subformations it is None; in any other case it is Unknown.
        TempCoordinate = game.HandyFunctionsObj.GetMoveTypeLogo(UnitNr, ReconCoordinate, True)
        TempStr = "n/a"
        If TempCoordinate.x > -1 And TempCoordinate.y > -1 Then
            FuelProblem = False
            ' A fuel shortage is flagged when the unit passes CanUnitMoveFreeCheck with True but
            ' fails it with False.
            If game.HandyFunctionsObj.CanUnitMoveFreeCheck(UnitNr, True) AndAlso Not game.HandyFunctionsObj.CanUnitMoveFreeCheck(UnitNr, False) Then
                FuelProblem = True
            End If
            If game.Data.SFObj(TempCoordinate.y).MoveType > -1 Then
                TempStr = game.Data.TempString(game.Data.SFObj(TempCoordinate.y).MoveType)
            Else
                TempStr = game.Data.TempString(game.Data.SFTypeObj(game.Data.SFObj(TempCoordinate.y).Type).MoveType)
            End If
            If FuelProblem Then TempStr += vbCrLf + "Unit has not enough fuel available which causes movement problems."
        ElseIf TempCoordinate.x > -1 Then
            TempStr = "Immobile"
        ElseIf game.Data.UnitObj(UnitNr).SFCount = -1 Then
            TempStr = "None"
        Else
            TempStr = "Unknown"
        End If
        If game.Data.HistoricalUnitObj(Historical).Type = tHistUnitType.SHQ Then
            TempStr = "Unit is a SHQ"
        ElseIf HQ_Unit > -1 Then
            TempStr = game.Data.UnitObj(HQ_Unit).Name
        Else
            TempStr = "None"
        End If

        '-------------------------------------------------------------

        IO_AddUnitPic(132, 17, 0, UnitID, False)
        ' The unit's picture sits at (132,17) and its HQ's at (132,119); the event pictures added
        ' next cover the same 76 by 76 squares to attach a tooltip and a click action to each.
        If HQ_Unit > -1 Then IO_AddUnitPic(132, 119, 0, HQ_Unit, False)
        ' Only a unit of the regime whose turn it is gets the HARD_RENAMEUNIT click; a unit of any
        ' other regime gets a tooltip only.
        If game.Data.Turn = game.Data.UnitObj(UnitNr).Regime Then
            IO_AddEventPic(132, 17, 76, 76, -1, "The selected unit: " + game.Data.UnitObj(UnitNr).Name + "." + vbCrLf + "Click to change name", -1, "HARD_RENAMEUNIT", UnitID, 0)
        Else
            IO_AddEventPic(132, 17, 76, 76, -1, "The selected unit: " + game.Data.UnitObj(UnitNr).Name + ".", -1)
        End If
        ' The HQ picture's click passes HQ_Unit with HARD_SELECTUNIT and is added whichever regime
        ' owns the unit.
        If HQ_Unit > -1 Then IO_AddEventPic(132, 119, 76, 76, -1, "HQ of unit is: " + game.Data.UnitObj(HQ_Unit).Name + "." + vbCrLf + "Click to go to this HQ", -1, "HARD_SELECTUNIT", HQ_Unit, 0)

        'UnitTypeSign
        A1 = 200
        ' A1 and B1 are the origin of the row of stat boxes; every box below is placed at an
        ' offset from them, so moving the whole row means changing only these two values.
        B1 = 5
        TempStr = "REG"
        TempStr2 = "Regular unit"

        ' The profile type is read again. With type 1, a positive historical variable 11 marks a
        ' militia unit; with any other type it marks a minor or allied unit; otherwise the box
        ' keeps REG.
        ValueA = CInt(Val(game.Data.StringListObj(RegimeProfileList).GetData(0, RegimeID, 1)))
        If ValueA = 1 Then
            If game.Data.HistoricalUnitObj(Historical).GiveHisVarValue(11) > 0 Then
                TempStr = "MIL"
                TempStr2 = "Type of Unit:" + vbCrLf + "Militia unit"
            End If
        ElseIf game.Data.HistoricalUnitObj(Historical).GiveHisVarValue(11) > 0 Then
            TempStr = "MIN"
            TempStr2 = "Type of Unit:" + vbCrLf + "Minor or allied unit"
        End If
        If game.Data.UnitObj(UnitID).Regime <> game.Data.Turn Then
        End If
        IO_AddTextCenter(TempStr, A1 + 15, B1 + 33, 60, IO_ColNr.Black, IO_FontNr.Regular)
        ' An event picture with picture -1 is laid over each stat box so that hovering over it
        ' shows TempStr2.
        IO_AddEventPic(A1 + 20, B1, 40, 62, -1, TempStr2, -1)

        'TroopQuality settings
        TempStr2 = "Troop Quality Settings:" + vbCrLf
        ' Each of historical variables 42 to 45 covers one quality level. A value of 0 counts as
        ' allowed, records that level in ValueB and increments ValueC; a value of 1 only adds a
        ' tolerated line to the tooltip; any other value adds nothing.
        ValueB = 0
        ValueC = 0
        ValueA = game.Data.HistoricalUnitObj(Historical).GiveHisVarValue(42)
        If ValueA = 0 Then
            ValueB = 2
            ValueC += 1
            TempStr2 += "-Low quality allowed" + vbCrLf
        End If
        If ValueA = 1 Then
            TempStr2 += "-Low quality tolerated" + vbCrLf
        End If
        ValueA = game.Data.HistoricalUnitObj(Historical).GiveHisVarValue(43)
        If ValueA = 0 Then
            ValueB = 3
            ValueC += 1
            TempStr2 += "-Medium quality allowed" + vbCrLf
        End If
        If ValueA = 1 Then
            TempStr2 += "-Medium quality tolerated" + vbCrLf
        End If
        ValueA = game.Data.HistoricalUnitObj(Historical).GiveHisVarValue(44)
        If ValueA = 0 Then
            ValueB = 4
            ValueC += 1
            TempStr2 += "-High quality allowed" + vbCrLf
        End If
        If ValueA = 1 Then
            TempStr2 += "-High quality tolerated" + vbCrLf
        End If
        ValueA = game.Data.HistoricalUnitObj(Historical).GiveHisVarValue(45)
        If ValueA = 0 Then
            ValueB = 5
            ValueC += 1
            TempStr2 += "-Elite quality allowed" + vbCrLf
        End If
        If ValueA = 1 Then
            TempStr2 += "-Elite quality tolerated" + vbCrLf
        End If
        ' ValueB ends as the highest allowed level, and two or more allowed levels override it
        ' with MIX. Example: variables 42 and 43 at 0 and 44 at 1 give ValueB 3 and ValueC 2, so
        ' the box shows MIX and the tooltip lists low and medium as allowed and high as tolerated.
        ' With no allowed level the box shows N/A, and a unit without subformations shows a dash.
        TempStr = "N/A"
        If ValueB = 2 Then TempStr = "LOW"
        If ValueB = 3 Then TempStr = "MED"
        If ValueB = 4 Then TempStr = "HIG"
        If ValueB = 5 Then TempStr = "ELI"
        If ValueC > 1 Then TempStr = "MIX"
        If game.Data.UnitObj(UnitNr).SFCount = -1 Then TempStr = "-"
        IO_AddTextCenter(TempStr, A1 + 60, B1 + 33, 60, IO_ColNr.Black, IO_FontNr.Regular)
        IO_AddEventPic(A1 + 65, B1, 40, 62, -1, TempStr2, -1)

        ''----------

        ValueA = game.HandyFunctionsObj.GetLowestAp(UnitNr, False)
        TempStr = ValueA.ToString
        TempStr2 = "Action Points"
        If ShqUnit > -1 Then TempStr = "0"
        If game.Data.UnitObj(UnitNr).Regime <> game.Data.Turn Then TempStr = "-"
        If ReconCoordinate.x < 2 Then TempStr = "?"
        If game.Data.UnitObj(UnitNr).SFCount = -1 Then TempStr = "-"
        IO_AddTextCenter(TempStr, A1 + 105, B1 + 27, 60, IO_ColNr.Black, IO_FontNr.RegularBigger)
        IO_AddEventPic(A1 + 110, B1, 40, 62, -1, TempStr2, -1)

        If game.Data.UnitObj(UnitNr).SOReplacementPercent < 1 Then
        End If

        ' Readiness, morale, experience and entrenchment all use the same fog recipe. At recon
        ' level 2 the true average is multiplied by a random factor in [FogFactor, 2 - FogFactor),
        ' where FogFactor is recon y divided by RuleVar(56) minus RuleVar(55). Example: y of 40
        ' over a span of 80 gives FogFactor 0.5, so a readiness of 60 becomes a value from 30 to
        ' 90, which is then clamped to 0..100.
        StatValue = game.HandyFunctionsObj.GetAverageRdn(UnitNr)
        If ReconCoordinate.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(UnitNr, StatValue)
            FogFactor = ReconCoordinate.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            FogRange = (1.0! - FogFactor) * 2.0!
            RandomFactor = Rnd() * FogRange + FogFactor
            StatValue = CInt(StatValue * RandomFactor)
            If StatValue < 0 Then StatValue = 0
            If StatValue > 100 Then StatValue = 100
        End If
        TempStr = Str(StatValue)
        If ReconCoordinate.x < 2 Then TempStr = "?"

        '---------
        If ReconCoordinate.x >= 2 And game.Data.UnitObj(UnitNr).SFCount > -1 Then
            ' The readiness box gets a translucent tint (alpha 64) chosen by band: 75 and up
            ' green, 50 to 74 yellow, 25 to 49 light blue, below 25 red. The tint is skipped when
            ' the value is hidden or the unit has no subformations.
            If StatValue >= 75 Then
                ColorRed = 0
                ColorGreen = 255
                ColorBlue = 0
            ElseIf StatValue >= 50 Then
                ColorRed = 255
                ColorGreen = 255
                ColorBlue = 0
            ElseIf StatValue >= 25 Then
                ColorRed = 0
                ColorGreen = 170
                ColorBlue = 255
            Else
                ColorRed = 255
                ColorGreen = 0
                ColorBlue = 0
            End If
            IO_AddTemporaryPic(A1 + 159, B1 + 29, 41, 33, "shadow/random/whiteblock3.png", Color.FromArgb(64, ColorRed, ColorGreen, ColorBlue), 0)
        End If

        '----------------------------
        TempStr = StatValue.ToString
        If ReconCoordinate.x < 2 Then TempStr = "?"
        ' The tooltip adds the unit's supply consumption percentage, which is shown even when the
        ' readiness number itself is hidden.
        TempStr2 = "Readiness" + vbCrLf + "Supply Consumption: " + game.Data.UnitObj(UnitNr).SupplyConsume.ToString + "%"
        If game.Data.UnitObj(UnitNr).SFCount = -1 Then TempStr = "-"
        IO_AddTextCenter(TempStr, A1 + 149, B1 + 27, 60, IO_ColNr.Black, IO_FontNr.RegularBigger)
        IO_AddEventPic(A1 + 153, B1, 40, 62, -1, TempStr2, -1)

        ''----------

        StatValue = game.HandyFunctionsObj.GetAverageMor(UnitNr)
        ' Morale gets the same blur with its own random draw, so each statistic is distorted
        ' independently of the others.
        If ReconCoordinate.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(UnitNr, StatValue)
            FogFactor = ReconCoordinate.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            FogRange = (1.0! - FogFactor) * 2.0!
            RandomFactor = Rnd() * FogRange + FogFactor
            StatValue = CInt(StatValue * RandomFactor)
            If StatValue < 0 Then StatValue = 0
            If StatValue > 100 Then StatValue = 100
        End If
        TempStr = Str(StatValue)
        TempStr2 = "Morale"
        If ReconCoordinate.x < 2 Then TempStr = "?"
        If game.Data.UnitObj(UnitNr).SFCount = -1 Then TempStr = "-"
        IO_AddTextCenter(TempStr, A1 + 237, B1 + 27, 60, IO_ColNr.Black, IO_FontNr.RegularBigger)
        IO_AddEventPic(A1 + 239, B1, 40, 62, -1, TempStr2, -1)

        ''----------

        StatValue = game.HandyFunctionsObj.GetAverageXp(UnitNr)
        ' Experience is placed at A1+193, between readiness (149) and morale (237), even though it
        ' is computed after morale.
        If ReconCoordinate.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(UnitNr, StatValue)
            FogFactor = ReconCoordinate.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            FogRange = (1.0! - FogFactor) * 2.0!
            RandomFactor = Rnd() * FogRange + FogFactor
            StatValue = CInt(StatValue * RandomFactor)
            If StatValue < 0 Then StatValue = 0
            If StatValue > 100 Then StatValue = 100
        End If
        TempStr = Str(StatValue)
        If ReconCoordinate.x < 2 Then TempStr = "?"
        If game.Data.UnitObj(UnitNr).SFCount = -1 Then TempStr = "-"
        TempStr2 = "Experience"
        IO_AddTextCenter(TempStr, A1 + 193, B1 + 27, 60, IO_ColNr.Black, IO_FontNr.RegularBigger)
        IO_AddEventPic(A1 + 196, B1, 40, 62, -1, TempStr2, -1)

        ''----------

        StatValue = game.HandyFunctionsObj.GetAverageEntrench(UnitNr)
        ' Entrenchment completes the row at A1+281, the same 44-pixel step that separates the
        ' other boxes.
        If ReconCoordinate.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(UnitNr, StatValue)
            FogFactor = ReconCoordinate.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            FogRange = (1.0! - FogFactor) * 2.0!
            RandomFactor = Rnd() * FogRange + FogFactor
            StatValue = CInt(StatValue * RandomFactor)
            If StatValue < 0 Then StatValue = 0
            If StatValue > 100 Then StatValue = 100
        End If
        TempStr = Str(StatValue)
        If ReconCoordinate.x < 2 Then TempStr = "?"
        If game.Data.UnitObj(UnitNr).SFCount = -1 Then TempStr = "-"

        TempStr2 = "Entrenchment"
        IO_AddTextCenter(TempStr, A1 + 281, B1 + 27, 60, IO_ColNr.Black, IO_FontNr.RegularBigger)

        IO_AddEventPic(A1 + 282, B1, 40, 62, -1, TempStr2, -1)

        '-------------------------------------------------------

        'calculate maximum item stocks of the troops in the unit
        SFItemVarA = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 5
        ' Each subformation type holds three item-id slots and three matching per-troop amount
        ' slots at fixed offsets from RuleVar itemClassSetup: +5 pairs with +9, +2 with +8, and +0
        ' with +7.
        SFItemVarB = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 2
        SFItemVarC = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 0
        SFWeightVarA = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 9
        SFWeightVarB = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 8
        SFWeightVarC = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 7
        TempItems = New ItemList
        ' For every subformation, each slot pair with a positive item id and a positive amount
        ' adds that item id with the amount times Qty, so a per-troop value of 5 on 10 troops adds
        ' 50. FindWeight on TempItems later supplies the maximum stock shown per item. A unit
        ' without subformations (SFCount -1) skips the loop and leaves TempItems empty.
        For i = 0 To game.Data.UnitObj(UnitNr).SFCount

            TempSF = game.Data.UnitObj(UnitNr).SFList(i)
            SFType = game.Data.SFObj(TempSF).Type
            SFQty = game.Data.SFObj(TempSF).Qty

            ValueA = game.Data.SFTypeObj(SFType).SFTypeVar(SFItemVarA)
            ValueB = game.Data.SFTypeObj(SFType).SFTypeVar(SFWeightVarA) * SFQty
            If ValueA > 0 And ValueB > 0 Then
                TempItems.list.AddWeight(ValueA, ValueB, 0, 0, 0, 0, 0, True, False, False)
            End If

            ValueA = game.Data.SFTypeObj(SFType).SFTypeVar(SFItemVarB)
            ValueB = game.Data.SFTypeObj(SFType).SFTypeVar(SFWeightVarB) * SFQty
            If ValueA > 0 And ValueB > 0 Then
                TempItems.list.AddWeight(ValueA, ValueB, 0, 0, 0, 0, 0, True, False, False)
            End If

            ValueA = game.Data.SFTypeObj(SFType).SFTypeVar(SFItemVarC)
            ValueB = game.Data.SFTypeObj(SFType).SFTypeVar(SFWeightVarC) * SFQty
            If ValueA > 0 And ValueB > 0 Then
                TempItems.list.AddWeight(ValueA, ValueB, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next

        ' BaseX and BaseY (210 and 55 with the origin above) anchor the logistics area. They are
        ' captured now because A1 and B1 are reused as moving cursors from here on.
        BaseX = A1 + 10
        BaseY = B1 + 50

        ' Stocks, requests and deliveries are shown only for the regime whose turn it is or in
        ' debug mode; for other units, this whole area and the right-hand buttons are left out.
        If game.Data.UnitObj(UnitNr).Regime = game.Data.Turn Or Helper_IsDebug() Then
            KnownStart = New SimpleList

            ' A regular unit gets a troop row plus item rows; the SHQ gets the four logistics rows
            ' in the Else branch.
            If ShqUnit = -1 Then

                ' Log entries of type 1 and type 2 are summed into ValueA and ValueB, each
                ' weighted by game.Data.ReinfRatio of the entry's LogData1; the tooltip below
                ' presents them as replacements requested and delivered.
                ValueA = 0
                ValueB = 0
                For k = 0 To game.Data.UnitObj(UnitNr).LogCounter
                    If game.Data.UnitObj(UnitNr).LogType(k) = 1 Then
                        ValueA += game.Data.UnitObj(UnitNr).LogData3(k) * game.Data.ReinfRatio(game.Data.UnitObj(UnitNr).LogData1(k))
                    End If
                    If game.Data.UnitObj(UnitNr).LogType(k) = 2 Then
                        ValueB += game.Data.UnitObj(UnitNr).LogData3(k) * game.Data.ReinfRatio(game.Data.UnitObj(UnitNr).LogData1(k))
                    End If
                Next
                ' The ideal size comes from the predefined unit that GetPreDef returns for the
                ' historical unit's first sub-part. ValueD sums Qty times type Ratio over that
                ' unit's subformations, and ValueE sums the same over the selected unit.
                ValueC = game.Data.HistoricalUnitObj(Historical).SubParts(0)
                ValueC = game.HandyFunctionsObj.GetPreDef(ValueC)
                ValueD = 0
                ' If the predefined unit has no subformations, ValueD stays 0 and the integrity
                ' bar below shows as full grey.
                For k = 0 To game.Data.UnitObj(ValueC).SFCount
                    ValueD += game.Data.SFObj(game.Data.UnitObj(ValueC).SFList(k)).Qty * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(ValueC).SFList(k)).Type).Ratio
                Next
                ValueE = 0
                For k = 0 To game.Data.UnitObj(UnitNr).SFCount
                    ValueE += game.Data.SFObj(game.Data.UnitObj(UnitNr).SFList(k)).Qty * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(UnitNr).SFList(k)).Type).Ratio
                Next

                A1 = BaseX
                B1 = BaseY + 21
                'unit size
                TempStr2 = ValueE.ToString
                ' Counts above 999 are shortened to thousands with one decimal, so 1500 out of
                ' 2000 shows as 1.5k/2k, while the tooltip keeps the exact numbers.
                If ValueE > 999 Then TempStr2 = Math.Round(ValueE / 1000, 1).ToString + "k"
                TempStr3 = ValueD.ToString
                If ValueD > 999 Then TempStr3 = Math.Round(ValueD / 1000, 1).ToString + "k"
                TempStr = TempStr2 + "/" + TempStr3
                IO_AddTextCenter(TempStr, A1 + 102, B1 + 2, 110, IO_ColNr.Black, IO_FontNr.Regular)
                TempStr2 = ValueE.ToString + " Troops in unit out of an ideal of " + ValueD.ToString + " Troops."
                IO_AddEventPic(A1 + 112, B1 - 4, 100, 24, -1, TempStr2, -1)
                IconPic = game.Data.FindEventPic("", 28, "SE_Present")
                IO_AddEventPic(A1 + 72, B1, 39, 28, IconPic, "Troops", -1)
                'replacements requested and delivered
                If ValueA = 0 Then
                    ' The replacement bar is 50 pixels wide at 100%, and no requests gives a full
                    ' grey bar. Otherwise, the delivered percentage picks a colour band (75 and up
                    ' green, 50 to 74 yellow, 25 to 49 violet, 1 to 24 red, 0 black) and is then
                    ' moved a tenth of the way toward 100. Example: 50 of 200 delivered is 25%,
                    ' violet, raised by CInt(7.5)=8 to 33, giving a bar of CInt(16.5)=16 pixels.
                    ValueC = 100
                    ColorRed = 192
                    ColorGreen = 192
                    ColorBlue = 192
                ElseIf ValueA > 0 Then
                    ValueC = CInt(100 * ValueB / ValueA)
                    ColorGreen = 255
                    ColorRed = 0
                    ColorBlue = 0
                    If ValueC <= 74 Then
                        ColorGreen = 205
                        ColorRed = 205
                        ColorBlue = 0
                    End If
                    If ValueC <= 49 Then
                        ColorGreen = 0
                        ColorRed = 200
                        ColorBlue = 255
                    End If
                    If ValueC <= 24 Then
                        ColorGreen = 0
                        ColorRed = 200
                        ColorBlue = 0
                    End If
                    If ValueC = 0 Then
                        ColorGreen = 0
                        ColorRed = 0
                        ColorBlue = 0
                    End If
                    ValueC += CInt((100 - ValueC) * 0.1)
                End If
                ' The clamp runs after the nudge, so over-delivery such as 120% becomes 118 and is
                ' then cut to 100.
                If ValueC > 100 Then ValueC = 100
                IO_AddTemporaryPic(A1 + 18, B1 + 6, CInt(50 * ValueC / 100), 19, "shadow/random/whiteblock3.png", Color.FromArgb(255, ColorRed, ColorGreen, ColorBlue), 0)

                IconPic = game.Data.FindEventPic("", 35, "SE_Present")
                ' The frame picture is added over the bar at nearly the same spot, and a second
                ' event picture with picture -1 carries the tooltip.
                IO_AddEventPic(A1 + 15, B1 + 2, 59, 26, IconPic)
                TempStr2 = ValueA.ToString + " Replacements requested. " + vbCrLf + ValueB.ToString + " Replacements delivered."
                IO_AddEventPic(A1 + 15, B1 + 2, 60, 24, -1, TempStr2, -1)

                'unit size compared to the ideal size
                If ValueD = 0 Then
                    ' The integrity bar uses the same colour bands without the black zero band and
                    ' without the nudge toward 100; instead it never drops below 10%. Example:
                    ' 1500 of 2000 troops gives 75, green, and a bar of CInt(37.5)=38 pixels.
                    ValueC = 100
                    ColorRed = 192
                    ColorGreen = 192
                    ColorBlue = 192
                ElseIf ValueD > 0 Then
                    ValueC = CInt(100 * ValueE / ValueD)
                    ColorGreen = 255
                    ColorRed = 0
                    ColorBlue = 0
                    If ValueC <= 74 Then
                        ColorGreen = 205
                        ColorRed = 205
                        ColorBlue = 0
                    End If
                    If ValueC <= 49 Then
                        ColorGreen = 0
                        ColorRed = 200
                        ColorBlue = 255
                    End If
                    If ValueC <= 24 Then
                        ColorGreen = 0
                        ColorRed = 200
                        ColorBlue = 0
                    End If
                    If ValueC < 10 Then ValueC = 10
                End If
                If ValueC > 100 Then ValueC = 100
                IO_AddTemporaryPic(A1 + 213, B1 + 6, CInt(50 * ValueC / 100), 19, "shadow/random/whiteblock3.png", Color.FromArgb(255, ColorRed, ColorGreen, ColorBlue), 0)

                IconPic = game.Data.FindEventPic("", 35, "SE_Present")
                IO_AddEventPic(A1 + 210, B1 + 2, 59, IconPic)
                TempStr2 = "Unit integrity % (the % of troops present of the intended complement)"
                IO_AddEventPic(A1 + 210, B1 + 2, 59, 24, -1, TempStr2, -1)


                ' The percentage text uses ValueC after both clamps, so it reads 10% for anything
                ' below 10 and 100% for anything above 100.
                TempStr = ValueC.ToString + "%"
                IO_AddTextCenter(TempStr, A1 + 252, B1 - 4, 90, IO_ColNr.Black, IO_FontNr.RegularBigger)
                TempStr2 = "Unit integrity % (the % of troops present of the intended complement)"
                IO_AddEventPic(A1 + 252, B1 - 4, 90, 24, -1, TempStr2, -1)


                'store inventory
                If IsNothing(game.Data.UnitObj(UnitNr).items) = False Then
                    For i = 0 To game.Data.UnitObj(UnitNr).items.list.Counter
                        KnownStart.AddWeight(game.Data.UnitObj(UnitNr).items.list.Id(i), game.Data.UnitObj(UnitNr).items.list.Weight(i), 0, 0, 0, 0, 0, True, False, False)
                    Next
                End If
                'get known inventory changes incoming
                For i = 0 To game.Data.UnitObj(UnitNr).LogCounter
                    ' Log types 202, 105 and 104 are passed to AddData for data slots 1, 2 and 3
                    ' of the matching item id; the loop below reads slot 1 as requested and slot 2
                    ' as delivered.
                    If game.Data.UnitObj(UnitNr).LogType(i) = 202 Then
                        KnownStart.AddData(game.Data.UnitObj(UnitNr).LogData1(i), 1, game.Data.UnitObj(UnitNr).LogData3(i))
                    ElseIf game.Data.UnitObj(UnitNr).LogType(i) = 105 Then
                        KnownStart.AddData(game.Data.UnitObj(UnitNr).LogData1(i), 2, game.Data.UnitObj(UnitNr).LogData3(i))
                    ElseIf game.Data.UnitObj(UnitNr).LogType(i) = 104 Then
                        KnownStart.AddData(game.Data.UnitObj(UnitNr).LogData1(i), 3, game.Data.UnitObj(UnitNr).LogData3(i))
                    End If
                Next
                KnownStart.ReverseSort()


                ' Nothing is drawn in the item rows when KnownStart has no entries.
                If KnownStart.Counter > -1 Then
                    For i = 0 To KnownStart.Counter

                        ValueA = KnownStart.Id(i) 'item
                        ValueB = KnownStart.Weight(i) 'quantity
                        ValueC = KnownStart.Data1(i) 'requested
                        ValueE = KnownStart.Data3(i)
                        ValueF = KnownStart.Data2(i) 'delivered

                        ' The item name is cut to 10 characters. Only items 7, 10, 1 and 15 get a
                        ' position below; every other item is skipped by the A1 > 0 test.
                        TempStr = game.Data.StringListObj(ItemTypeList).GetData(0, ValueA, 1)
                        If TempStr.Length > 10 Then TempStr = Microsoft.VisualBasic.Left(TempStr, 10)

                        ' A1 doubles as a flag here: 0 means the item has no slot in the panel.
                        A1 = 0
                        If ValueA = 7 Then
                            A1 = BaseX + 16
                            B1 = (BaseY + 108) - 27
                        End If
                        If ValueA = 10 Then
                            A1 = BaseX + 16 + 156
                            B1 = (BaseY + 108) - 27
                        End If
                        If ValueA = 1 Then
                            A1 = BaseX + 16 + 312
                            B1 = (BaseY + 108) - 27
                        End If
                        If ValueA = 15 Then
                            A1 = BaseX + 16
                            B1 = (BaseY + 108 + 50) - 35
                        End If

                        If A1 > 0 Then

                            ' ValueD is the maximum stock of this item, taken from the
                            ' subformation capacities gathered in TempItems.
                            ValueD = TempItems.list.FindWeight(ValueA, -1, -1, -1, -1, -1)
                            ' Inside this block ValueA stops holding the item id, which is why the
                            ' icon choice below tests KnownStart.Id(i) instead.
                            If game.Data.HistoricalUnitObj(Historical).Type <> tHistUnitType.SHQ AndAlso KnownStart.Data1(i) > 0 Then
                                ValueA = CInt((KnownStart.Data2(i) * 100) / KnownStart.Data1(i))
                                TempStr = ValueA.ToString + "%"
                                TempStr = KnownStart.Data2(i).ToString + "/" + KnownStart.Data1(i).ToString
                            End If

                            ' Rows are 33 pixels apart and are placed by the entry's position i in
                            ' KnownStart, starting one row below the troop row. An entry skipped
                            ' above still advances i, so the next item shown lands a further 33
                            ' pixels down.
                            A1 = BaseX
                            B1 = BaseY + 21 + (i + 1) * 33

                            'current stocks
                            TempStr = ValueB.ToString + "/" + ValueD.ToString
                            IO_AddTextCenter(TempStr, A1 + 106, B1 - 4, 100, IO_ColNr.Black, IO_FontNr.RegularBigger)
                            TempStr3 = "Current stocks with unit"

                            TempStr2 = ""
                            ' Each of the four items sets its icon, a display name and StockNr,
                            ' which is the key for the start-of-turn lookup; fuel and energy share
                            ' StockNr 13.
                            If KnownStart.Id(i) = 10 Then
                                IconPic = game.Data.FindEventPic("", 29, "SE_Present")
                                StockNr = 12
                                TempStr2 = "Ammunitions"
                            End If
                            If KnownStart.Id(i) = 7 Then
                                IconPic = game.Data.FindEventPic("", 31, "SE_Present")
                                StockNr = 11
                                TempStr2 = "Food"
                            End If
                            If KnownStart.Id(i) = 1 Then
                                IconPic = game.Data.FindEventPic("", 30, "SE_Present")
                                StockNr = 13
                                TempStr2 = "Fuel"
                            End If
                            If KnownStart.Id(i) = 15 Then
                                IconPic = game.Data.FindEventPic("", 32, "SE_Present")
                                StockNr = 13
                                TempStr2 = "Energy"
                            End If
                            ' ItemName keeps the display name because TempStr2 is reused for the
                            ' tooltips that follow.
                            ItemName = TempStr2
                            IO_AddEventPic(A1 + 112, B1, 100, 24, -1, TempStr3 + vbCrLf + ValueB.ToString + " " + TempStr2 + " out of a maximum of " + ValueD.ToString + " " + TempStr2 + ".", -1)

                            IO_AddEventPic(A1 + 72, B1, 39, 28, IconPic, TempStr2, -1)

                            'request and delivered
                            If ValueC = 0 Then
                                ' Same request and delivery bar as the troop row: grey when
                                ' nothing was requested, a colour band chosen by delivered
                                ' percentage, black at 0, then nudged a tenth toward 100 and
                                ' clamped.
                                Perc = 100
                                ColorRed = 192
                                ColorGreen = 192
                                ColorBlue = 192
                            ElseIf ValueC > 0 Then
                                Perc = CInt(100 * ValueF / ValueC)
                                ColorGreen = 255
                                ColorRed = 0
                                ColorBlue = 0
                                If Perc <= 74 Then
                                    ColorGreen = 205
                                    ColorRed = 205
                                    ColorBlue = 0
                                End If
                                If Perc <= 49 Then
                                    ColorGreen = 0
                                    ColorRed = 200
                                    ColorBlue = 255
                                End If
                                If Perc <= 24 Then
                                    ColorGreen = 0
                                    ColorRed = 200
                                    ColorBlue = 0
                                End If
                                If Perc = 0 Then
                                    ColorGreen = 0
                                    ColorRed = 0
                                    ColorBlue = 0
                                End If
                                Perc += CInt((100 - Perc) * 0.1)
                            End If
                            If Perc > 100 Then Perc = 100
                            IO_AddTemporaryPic(A1 + 18, B1 + 6, CInt(50 * Perc / 100), 19, "shadow/random/whiteblock3.png", Color.FromArgb(255, ColorRed, ColorGreen, ColorBlue), 0)

                            IconPic = game.Data.FindEventPic("", 35, "SE_Present")
                            IO_AddEventPic(A1 + 15, B1 + 2, 59, IconPic)
                            TempStr2 = "Requested: " + ValueC.ToString + " " + ItemName + "." + vbCrLf + "Delivered: " + ValueF.ToString + " " + ItemName + "."
                            IO_AddEventPic(A1 + 15, B1, 60, 24, -1, TempStr2, -1)

                            'stocks at the start of the turn
                            StartStock = CInt(Val(game.Data.StringListObj(StockLogList).GetData3(0, RegimeID, 1, game.Data.HistoricalUnitObj(Historical).ID, 2, StockNr, 4)))
                            TempStr2 = game.Data.StringListObj(StockLogList).GetData3(0, RegimeID, 1, game.Data.HistoricalUnitObj(Historical).ID, 2, StockNr, 3)
                            ' A text of at most one character counts as no record: the tooltip
                            ' then says full stocks and a StartStock of 0 becomes 100. A real
                            ' record with a value of 0 stays 0.
                            If TempStr2.Length <= 1 Then
                                If StartStock = 0 Then StartStock = 100
                                TempStr2 = "Unit started turn with full stocks available"
                            End If
                            ' ValueA is fixed at 100, so Perc equals StartStock; like the
                            ' integrity bar, this bar has a floor of 10 and no nudge.
                            ValueA = 100
                            ValueB = StartStock
                            If ValueA = 0 Then
                                Perc = 100
                                ColorRed = 192
                                ColorGreen = 192
                                ColorBlue = 192
                            ElseIf ValueA > 0 Then
                                Perc = CInt(100 * ValueB / ValueA)
                                ColorGreen = 255
                                ColorRed = 0
                                ColorBlue = 0
                                If Perc <= 74 Then
                                    ColorGreen = 205
                                    ColorRed = 205
                                    ColorBlue = 0
                                End If
                                If Perc <= 49 Then
                                    ColorGreen = 0
                                    ColorRed = 200
                                    ColorBlue = 255
                                End If
                                If Perc <= 24 Then
                                    ColorGreen = 0
                                    ColorRed = 200
                                    ColorBlue = 0
                                End If
                                If Perc < 10 Then Perc = 10
                            End If
                            If Perc > 100 Then Perc = 100
                            IO_AddTemporaryPic(A1 + 213, B1 + 6, CInt(50 * Perc / 100), 19, "shadow/random/whiteblock3.png", Color.FromArgb(255, ColorRed, ColorGreen, ColorBlue), 0)

                            IconPic = game.Data.FindEventPic("", 35, "SE_Present")
                            IO_AddEventPic(A1 + 210, B1 + 2, 59, IconPic)
                            IO_AddEventPic(A1 + 210, B1, 60, 20, -1, TempStr2, -1)

                            ' Only for ammunition with a start value of 0, the text is recomputed
                            ' as the current quantity times 100 over the ammunition capacity in
                            ' TempItems, or n/a when there is no capacity; for example, 30 held
                            ' with a capacity of 120 shows 25%. The bar above was already drawn
                            ' from the logged value, so only the text changes.
                            If StartStock = 0 AndAlso KnownStart.Id(i) = 10 Then
                                'calculate based on weapons held
                                WeaponsHeld = TempItems.list.FindWeight(10, -1, -1, -1, -1, -1)
                                If WeaponsHeld > 0 Then
                                    StartStock = CInt((KnownStart.Weight(i) * 100) / WeaponsHeld)
                                Else
                                    StartStock = -1
                                End If
                            End If
                            TempStr = StartStock.ToString + "%"
                            If StartStock = -1 Then TempStr = "n/a"

                            IO_AddTextCenter(TempStr, A1 + 252, B1 - 4, 90, IO_ColNr.Black, IO_FontNr.RegularBigger)

                            IO_AddEventPic(A1 + 252, B1 - 4, 90, 24, -1, TempStr2, -1)

                        End If

                    Next
                End If
            Else
                'supreme HQ
                A1 = BaseX
                ' The SHQ rows start at the same position as a regular unit's troop row.
                B1 = BaseY + 21

                ' Every counter starts at zero because each one is a running sum over the unit's
                ' log.
                ValueA = 0
                DeliveredA = 0
                ValueB = 0
                DeliveredB = 0
                ValueC = 0
                DeliveredC = 0
                ValueD = 0
                DeliveredD = 0
                ValueE = 0
                ReturnedD = 0
                AllowedA = 0
                UsedA = 0
                AllowedB = 0
                UsedB = 0
                AllowedC = 0
                UsedC = 0
                AllowedD = 0
                UsedD = 0
                ' Entries whose LogData1 lies from 16 to 22 are skipped entirely; every other
                ' entry adds its LogData3 to the counter for its log type. The rows pair 211 with
                ' 102, 202 with 103, and 212 with 101, while the fourth row pairs 11 with 12 and
                ' 18 with 8. Points used for types 502, 503, 505 and 506 are set against the
                ' allowances of types 602, 603, 605 and 606.
                For k = 0 To game.Data.UnitObj(UnitID).LogCounter
                    If game.Data.UnitObj(UnitID).LogData1(k) >= 16 And game.Data.UnitObj(UnitID).LogData1(k) <= 22 Then
                    Else
                        If game.Data.UnitObj(UnitID).LogType(k) = 211 Then
                            ValueA += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 102 Then
                            DeliveredA += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 202 Then
                            ValueB += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 103 Then
                            DeliveredB += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 212 Then
                            ValueC += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 101 Then
                            DeliveredC += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 11 Then
                            ValueD += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 12 Then
                            DeliveredD += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 18 Then
                            ValueE += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 8 Then
                            ReturnedD += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 502 Then
                            UsedA += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 602 Then
                            AllowedA += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 503 Then
                            UsedB += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 603 Then
                            AllowedB += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 505 Then
                            UsedC += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 605 Then
                            AllowedC += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 506 Then
                            UsedD += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                        If game.Data.UnitObj(UnitID).LogType(k) = 606 Then
                            AllowedD += game.Data.UnitObj(UnitID).LogData3(k)
                        End If
                    End If
                Next

                ' There are four fixed rows, 33 pixels apart, each with an icon at either end, a
                ' 120-pixel bar, a tooltip and a used/allowed points label.
                For i = 0 To 3

                    A1 = BaseX
                    B1 = BaseY + 21 + (i * 33)

                    'defines icon per type
                    If i = 0 Then IconPic2 = game.Data.FindEventPic("", 32, "SE_Present")
                    If i = 1 Then IconPic2 = game.Data.FindEventPic("", 32, "SE_Present")
                    If i = 2 Then IconPic2 = game.Data.FindEventPic("", 34, "SE_Present")
                    If i = 3 Then IconPic2 = game.Data.FindEventPic("", 28, "SE_Present")

                    ' The left icon sits at A1+12 and the right one at A1+172, with the bar
                    ' between them.
                    IO_AddEventPic(A1 + 12, B1, 39, 28, IconPic2)
                    If i = 0 Then IconPic2 = game.Data.FindEventPic("", 34, "SE_Present")
                    If i = 1 Then IconPic2 = game.Data.FindEventPic("", 33, "SE_Present")
                    If i = 2 Then IconPic2 = game.Data.FindEventPic("", 32, "SE_Present")
                    If i = 3 Then IconPic2 = game.Data.FindEventPic("", 33, "SE_Present")
                    IO_AddEventPic(A1 + 172, B1, 39, 28, IconPic2)

                    'prepare perc
                    If i = 0 Then
                        ' Rows 0 to 2 compare one request total with one delivery total. Row 3
                        ' adds offered returns to requested replacements and actual returns to
                        ' delivered ones; for example, 300 requested, 40 offered, 250 delivered
                        ' and 30 returned gives 280 of 340.
                        Requested = ValueA
                        Achieved = DeliveredA
                    End If
                    If i = 1 Then
                        Requested = ValueB
                        Achieved = DeliveredB
                    End If
                    If i = 2 Then
                        Requested = ValueC
                        Achieved = DeliveredC
                    End If
                    If i = 3 Then
                        Requested = ValueD + ValueE
                        Achieved = DeliveredD + ReturnedD
                    End If

                    ' The banding and nudge match the unit rows, but the bar scales to 120 pixels.
                    ' In the example, 280 of 340 is 82%, nudged by 2 to 84, giving a bar of
                    ' CInt(100.8)=101 pixels.
                    If Requested = 0 Then
                        Perc = 100
                        ColorRed = 192
                        ColorGreen = 192
                        ColorBlue = 192
                    ElseIf Requested > 0 Then
                        Perc = CInt(100 * Achieved / Requested)
                        ColorGreen = 255
                        ColorRed = 0
                        ColorBlue = 0
                        If Perc <= 74 Then
                            ColorGreen = 205
                            ColorRed = 205
                            ColorBlue = 0
                        End If
                        If Perc <= 49 Then
                            ColorGreen = 0
                            ColorRed = 200
                            ColorBlue = 255
                        End If
                        If Perc <= 24 Then
                            ColorGreen = 0
                            ColorRed = 200
                            ColorBlue = 0
                        End If
                        If Perc = 0 Then
                            ColorGreen = 0
                            ColorRed = 0
                            ColorBlue = 0
                        End If
                        Perc += CInt((100 - Perc) * 0.1)
                    End If
                    If Perc > 100 Then Perc = 100
                    IO_AddTemporaryPic(A1 + 50, B1 + 6, CInt(120 * Perc / 100), 19, "shadow/random/whiteblock3.png", Color.FromArgb(255, ColorRed, ColorGreen, ColorBlue), 0)
                    ' Rows 0 to 2 share one frame picture, and the replacement row uses another.
                    If i <= 2 Then IconPic2 = game.Data.FindEventPic("", 36, "SE_Present")
                    If i = 3 Then IconPic2 = game.Data.FindEventPic("", 37, "SE_Present")
                    IO_AddEventPic(A1 + 45, B1 + 2, 131, IconPic2)

                    TempStr2 = ""
                    If i = 0 Then TempStr2 = "Supplies from SHQ to Zones"
                    If i = 1 Then TempStr2 = "Supplies from SHQ to Units"
                    If i = 2 Then TempStr2 = "Supplies from Zones to SHQ"
                    If i = 3 Then TempStr2 = "Replacements from SHQ to Units (and vice-versa with returns)"
                    ' The supply rows print the same totals used for the bar, while the
                    ' replacement row splits them back into its requested/delivered and
                    ' offered/returned pairs.
                    If i <= 2 Then TempStr2 = TempStr2 + vbCrLf + "Requested: " + Requested.ToString + ". Delivered: " + Achieved.ToString
                    If i = 3 Then
                        TempStr2 = TempStr2 + vbCrLf + "Replacements requested: " + ValueD.ToString + ". Replacements delivered: " + DeliveredD.ToString
                        TempStr2 = TempStr2 + vbCrLf + "Replacements offered for return: " + ValueE.ToString + ". Replacements returned to SHQ: " + ReturnedD.ToString
                    End If

                    IO_AddEventPic(A1, B1, 210, 24, -1, TempStr2, -1)

                    ' Allowed points are treated as cumulative, so each row's allowance is its
                    ' total minus the previous row's. Example: AllowedA 100 and AllowedB 250 give
                    ' row 1 an allowance of 150, which is compared with UsedB as it stands.
                    If i = 0 Then
                        PointsAllowed = AllowedA : Achieved = UsedA
                    End If
                    If i = 1 Then
                        PointsAllowed = AllowedB - AllowedA : Achieved = UsedB
                    End If
                    If i = 2 Then
                        PointsAllowed = AllowedC - AllowedB : Achieved = UsedC
                    End If
                    If i = 3 Then
                        PointsAllowed = AllowedD - AllowedC : Achieved = UsedD
                    End If
                    TempStr = Achieved.ToString + "/" + PointsAllowed.ToString
                    IO_AddTextCenter(TempStr, A1 + 207, B1 - 4, 120, IO_ColNr.Black, IO_FontNr.RegularBigger)
                    TempStr2 = "The Logistical Points used / The Logistical Points allowed to be used"
                    IO_AddEventPic(A1 + 207, B1 - 4, 120, 24, -1, TempStr2, -1)

                Next

            End If

            'right side
            A1 = 1122
            ' The button column sits at x 1122 with buttons 154 wide; B1 advances 35 pixels after
            ' each button, so the column stacks without gaps whichever buttons are shown.
            B1 = 6
            '--------

            ButtonEvent = CheckGetEventByLib("SE_Present", 524, 0, 0)
            ' The More button appears whenever this branch runs; it carries UnitID under UNIT and
            ' uses event 524.
            IO_AddButton("More", A1, B1, 154, "UNIT", UnitID, 0, "Go to the unit dashboard page", ButtonEvent, 2)
            B1 += 35


            ' ShqUnit equals UnitNr both for an SHQ and when no unit is selected (both -1), so
            ' each inner test limits the production and trade buttons to a real SHQ.
            If ShqUnit = UnitNr Then
                If ShqUnit > -1 Then
                    ButtonEvent = CheckGetEventByLib("SE_Present", 518, 0, 0)
                    IO_AddButton("Prod. Repl.", A1, B1, 154, "UNIT", UnitID, 0, "Go produce replacement troops", ButtonEvent, 2)
                    B1 += 35
                End If
                If ShqUnit > -1 Then
                    ButtonEvent = CheckGetEventByLib("SE_Present", 542, 0, 0)
                    IO_AddButton("Prod. Ammo", A1, B1, 154, "UNIT", UnitID, 0, "Go produce ammunition", ButtonEvent, 2)
                    B1 += 35
                End If
                If ShqUnit > -1 Then
                    ButtonEvent = CheckGetEventByLib("SE_Present", 527, 0, 0)
                    IO_AddButton("Trade", A1, B1, 154, "UNIT", UnitID, 0, "Go buy or sell with the traders", ButtonEvent, 2)
                    B1 += 35
                End If
            End If
            ' Change Form. is offered only when the selected unit belongs to the regime whose turn
            ' it is, so in debug mode a foreign unit shows the logistics area but not this button.
            If game.EditObj.UnitSelected > -1 Then
                If game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                    ButtonEvent = CheckGetEventByLib("SE_Present", 548, 0, 0)
                    IO_AddButton("Change Form.", A1, B1, 154, "UNIT", UnitID, 0, "Go change the OOB", ButtonEvent, 2)
                    B1 += 35
                End If
            End If

        End If

    End Sub

End Class
