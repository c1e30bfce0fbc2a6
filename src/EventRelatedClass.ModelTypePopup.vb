' Draws the detail popup for one model type through the IO_ calls of this class, and rebuilds it
' from scratch after IO_AddClear on every call. The model type id and the active tab come from the
' MODELTYPEID and TAB keys. The tab buttons carry TAB values 1 and 2, and the Exit button carries
' 99, the value that makes the sub stop right after clearing. Below the header it shows the
' model's picture for the current regime's style and its BP cost. It then shows either a table of
' stat formulas built from design rows (tab 1) or a table of base values and tech bonuses per stat
' (tab 2), with text taken from SE_Data string lists joined by model type, stat and tech ids.
Imports System.Math
Imports Microsoft.VisualBasic.CallType
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions

Partial Public Class EventRelatedClass


#Region "One-Time Code Only"

#Region "GUI Popups"

    ''' <summary>
    ''' Everything drawn is placed with two running coordinates: sx is the fixed left margin and tx
    ''' is a vertical cursor that only grows as blocks and rows are added.
    ''' </summary>
    Public Sub Hardcoded_Gui_ModelType_Popup(feedback As Integer)
        Dim rowStat As Integer
        Dim fixedFlag As Integer
        Dim col As IO_ColNr
        Dim TabNr As Integer
        Dim tb As String = "SE_Data" 'Do not change
        Dim StyleModule As Integer
        Dim SEPopup As Integer 'Do not change
        Dim faction As Integer
        Dim SF_ModelStatName_sid As Integer
        Dim SF_ModelStatCalc_sid As Integer
        Dim row As Integer
        Dim n As Integer
        Dim ModelTypeID As Integer
        Dim CatLink As String
        Dim RegimeID As Integer
        Dim TurnNr As Integer
        Dim stattext As String
        Dim sKey As String
        Dim statname As String
        Dim formulaPart As String
        Dim valueText As String
        Dim ModelTypeName As String
        Dim SF_IO As Integer
        Dim SF_Present As Integer
        Dim SF_People_sid As Integer
        Dim SF_Class_sid As Integer
        Dim SF_ClassGroup_sid As Integer
        Dim SF_EventASPZoneTypeStat_sid As Integer
        Dim SF_ModelTypePic_sid As Integer
        Dim SF_EventASPMisc_sid As Integer
        Dim SF_EventASPPlanetCategory_sid As Integer
        Dim SF_EventASPModelDesign_sid As Integer
        Dim SF_EventASPBuildingPlanet_sid As Integer
        Dim SF_BuildingCategoryLink_sid As Integer
        Dim SF_EventASPTechCategory_sid As Integer
        Dim SF_EventASPModelTypeDesign_sid As Integer
        Dim SF_EventPopupZoneStatistics_sid As Integer
        Dim SF_EventASPRegime_sid As Integer
        ' Each SF_*_sid value is used as an index into game.Data.StringListObj. It is found by
        ' resolving a list id in the "SE_Data" library with CheckStringlistID and passing the
        ' result to GetStringListByID, so changing one of these numbers points the popup at a
        ' different table.
        Dim SF_EventASPDesign_sid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 187, 0, 0))
        Dim SF_EventASPZoneTypeReq_sid As Integer
        Dim SF_EventASPExtra_sid As Integer
        Dim SF_EventASPZoneTech_sid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 190, 0, 0))
        Dim SF_EventASPTechbyCategoryforUI_sid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 197, 0, 0))
        SF_EventASPZoneTypeReq_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 199, 0, 0))
        SF_EventASPRegime_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 143, 0, 0))
        SF_EventASPZoneTypeStat_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 198, 0, 0))
        SF_EventASPExtra_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 203, 0, 0))
        SF_EventPopupZoneStatistics_sid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tb, 258, 0, 0))
        SF_EventASPModelDesign_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 225, 0, 0))
        SF_EventASPTechCategory_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 227, 0, 0))
        SF_EventASPModelTypeDesign_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 226, 0, 0))
        SF_EventASPPlanetCategory_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 230, 0, 0))
        SF_ModelStatName_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 349, 0, 0))
        SF_ModelStatCalc_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 348, 0, 0))
        SF_BuildingCategoryLink_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 231, 0, 0))
        SF_EventASPBuildingPlanet_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 232, 0, 0))
        SF_ModelTypePic_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 328, 0, 0))
        SF_People_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 306, 0, 0))
        SF_Class_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 169, 0, 0))
        SF_ClassGroup_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 168, 0, 0))
        SF_EventASPMisc_sid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tb, 363, 0, 0))
        ' These two keep the raw CheckStringlistID result for other libraries and are not turned
        ' into StringListObj indexes like the lists above.
        SF_IO = CheckStringlistID("SE_IO", 158, 0, 0)
        SF_Present = CheckStringlistID("SE_Present", 165, 0, 0)

        'definitions
        col = IO_ColNr.White
        SEPopup = game.Data.FindEventPic("", 1, "SE_Present")
        ' Val gives 0 for a missing or non-numeric key, so an unset MODELTYPEID yields model type
        ' 0 and an unset TAB yields 0.
        ModelTypeID = CInt(Val(CheckUDSKey("MODELTYPEID", "", 0, 0)))

        'Open Popup with maintab
        TabNr = CInt(Val(CheckUDSKey("TAB", "", 0, 0)))
        ' Any TAB value below 1, including an unset key, opens the Design tab.
        If TabNr < 1 Then TabNr = 2

        ' The regime whose turn it is, found by indexing RegimeObj with the turn number, decides
        ' the picture style chosen below.
        RegimeID = game.Data.RegimeObj(game.Data.Turn).id
        TurnNr = game.Data.Turn
        ' POPUP is set before the exit check, so it is 1 after every call, the closing call
        ' included.
        SetUDSKey("POPUP", 1)

        'first clear IO
        IO_AddClear()

        ' Clearing comes before this check, so TAB 99, the value the Exit button carries, leaves
        ' the IO empty and draws nothing.
        If TabNr = 99 Then Exit Sub

        'add hidden key modeltypeid
        IO_AddHidden("MODELTYPEID", ModelTypeID)
        Dim idNr As Integer
        Dim hidden As Integer
        Dim sx As Integer = 50
        Dim tx As Integer = 50

        ' The title is column 1 of the model design row keyed by ModelTypeID.
        valueText = game.Data.StringListObj(SF_EventASPModelDesign_sid).GetData(0, ModelTypeID, 1)
        ' With tx at 50 the title is placed at y -32, above the starting cursor. tx then becomes
        ' 95, so "Model type" lands at y 59 and the button row at y 95, and the later tx += 64
        ' puts the picture at y 159.
        IO_AddText(valueText, sx, tx - 82, 800, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        ModelTypeName = game.Data.StringListObj(SF_EventASPModelDesign_sid).GetData(0, ModelTypeID, 1)
        tx += 45
        IO_AddText("Model type", sx + 4, tx - 36, 800, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

        StyleModule = CheckGetEventByLib("SE_Present", 563, 0, 0)
        ' faction is passed to each tab button as 1 only for the tab now shown and as 0 otherwise.
        If TabNr = 1 Then
            faction = 1
        Else
            faction = 0
        End If
        IO_AddButton("Stats", sx, tx, 150, "TAB", 1, faction, "Click to view assets in detail", StyleModule, 0)

        If TabNr = 2 Then
            faction = 1
        Else
            faction = 0
        End If
        IO_AddButton("Design", sx + 160, tx, 150, "TAB", 2, faction, "Click to view assets in detail", StyleModule, 0)

        'aligned exit button right
        IO_AddButton("Exit", sx + 640, tx, 150, "TAB", 99, 0, "Click to close zone detail popup", StyleModule, 0)

        tx += 64

        ' The brackets make the substring tests below match whole ids: for id 7, "[7]" is found in
        ' "[3][7]" but not in "[17]".
        CatLink = "[" + ModelTypeID.ToString + "]"

        ' Column 2 of the design row must be positive for anything below the buttons to be drawn.
        ' A model type with no row or a zero value shows only the header and buttons.
        idNr = CInt(Val(game.Data.StringListObj(SF_EventASPModelDesign_sid).GetData(0, ModelTypeID, 2)))
        If idNr > 0 Then
            Dim textHeight As Integer
            Dim techID As Integer
            Dim techModelTypeID As Integer
            Dim techStatID As Integer
            Dim bpCost As Integer
            Dim FactionEmpire As Integer
            Dim StyleEmpire As Integer
            Dim ModuleModelPicPath As String
            Dim sfType As Integer = game.HandyFunctionsObj.GetSFTypeByID(idNr)
            ModuleModelPicPath = ""
            ' Column 2 of the regime row gives a people id, and column 2 of that people row gives
            ' the style used to pick the picture.
            FactionEmpire = CInt(Val(game.Data.StringListObj(SF_EventASPRegime_sid).GetData(0, RegimeID, 2)))
            StyleEmpire = CInt(Val(game.Data.StringListObj(SF_People_sid).GetData(0, FactionEmpire, 2)))
            Dim LinkSection As String
            Dim LinkText As String
            Dim bonusFormula As String
            Dim techExtra As String
            Dim StatIDNr As Integer
            Dim pass As Integer
            Dim mh As String
            Dim statFound As Boolean
            Dim fixedStat As Boolean
            Dim statNr As Integer
            Dim baseText As String
            Dim textHeight2 As Integer

            'picture of this model for the regime's style
            For n = 0 To game.Data.StringListObj(SF_ModelTypePic_sid).Length
                ' A row matches when column 0 is the model type, column 1 the regime's style and
                ' column 2 below 1. The loop does not stop at a match, so the column 4 path of the
                ' last matching row wins.
                If CInt(Val(game.Data.StringListObj(SF_ModelTypePic_sid).Data(n, 0))) = ModelTypeID AndAlso CInt(Val(game.Data.StringListObj(SF_ModelTypePic_sid).Data(n, 1))) = StyleEmpire AndAlso CInt(Val(game.Data.StringListObj(SF_ModelTypePic_sid).Data(n, 2))) < 1 Then
                    ModuleModelPicPath = game.Data.StringListObj(SF_ModelTypePic_sid).Data(n, 4)
                End If
            Next
            'fall back on the default picture
            If ModuleModelPicPath.Length < 1 Then
                ' With no style-specific picture, rows whose column 1 is below 1 act as the
                ' default, again with the last match winning.
                For n = 0 To game.Data.StringListObj(SF_ModelTypePic_sid).Length
                    If CInt(Val(game.Data.StringListObj(SF_ModelTypePic_sid).Data(n, 0))) = ModelTypeID AndAlso CInt(Val(game.Data.StringListObj(SF_ModelTypePic_sid).Data(n, 1))) < 1 Then
                        ModuleModelPicPath = game.Data.StringListObj(SF_ModelTypePic_sid).Data(n, 4)
                    End If
                Next
            End If
            If ModuleModelPicPath.Length > 0 Then
                IO_AddTemporaryPic(sx, tx, 210, 120, ModuleModelPicPath, Color.White, 0)
            End If

            stattext = game.Data.StringListObj(SF_EventASPModelDesign_sid).GetData(0, ModelTypeID, 1)
            IO_AddText(stattext, sx + 240, tx, 750, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            bpCost = CInt(Val(game.Data.StringListObj(SF_EventASPModelDesign_sid).GetData(0, ModelTypeID, 3)))
            stattext = bpCost.ToString + "BP cost to discover. "
            IO_AddText(stattext, sx + 240, tx + 25, 750, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ' tx moves past the 120-pixel picture area whether or not a picture was drawn, so both
            ' tabs start their tables at the same height.
            tx += 120

            If TabNr = 1 Then
                IO_AddText("Statistic", sx, tx, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                IO_AddText("Calculation", sx + 280, tx, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                tx += 25
                ' Tab 1 gives one line per calc row (column 0 id, column 1 name, column 3 hidden
                ' flag), skipping rows with a hidden value of 1 or more or a name shorter than two
                ' characters.
                For row = 0 To game.Data.StringListObj(SF_ModelStatCalc_sid).Length
                    idNr = CInt(Val(game.Data.StringListObj(SF_ModelStatCalc_sid).Data(row, 0)))
                    hidden = CInt(Val(game.Data.StringListObj(SF_ModelStatCalc_sid).Data(row, 3)))
                    StatIDNr = idNr
                    statname = game.Data.StringListObj(SF_ModelStatCalc_sid).Data(row, 1)
                    If statname.Length > 1 And hidden < 1 Then
                        ' mh keeps this row's name because the name-substitution loop below reuses
                        ' statname.
                        mh = statname
                        stattext = ""
                        'first pass adds the parts, second pass wraps them in the formula
                        For pass = 1 To 2
                            For n = 0 To game.Data.StringListObj(SF_EventASPModelTypeDesign_sid).Length
                                sKey = game.Data.StringListObj(SF_EventASPModelTypeDesign_sid).Data(n, 0)
                                rowStat = CInt(Val(game.Data.StringListObj(SF_EventASPModelTypeDesign_sid).Data(n, 1)))
                                formulaPart = game.Data.StringListObj(SF_EventASPModelTypeDesign_sid).Data(n, 2)
                                valueText = game.Data.StringListObj(SF_EventASPModelTypeDesign_sid).Data(n, 3)
                                ' Only design rows whose column 1 is this stat and whose column 0
                                ' key contains the bracketed model type id contribute.
                                If rowStat = StatIDNr AndAlso InStr(sKey, CatLink) > 0 Then
                                    ' Pass 1 joins the non-blank column 2 parts with " + ", so the
                                    ' parts "5" and "STAT.3" give "5 + STAT.3".
                                    If pass = 1 And Trim(formulaPart).Length > 0 Then
                                        If stattext.Length > 0 Then
                                            stattext += " + "
                                        End If
                                        stattext += formulaPart
                                    End If
                                    ' Pass 2 runs only after all parts are joined. Each non-blank
                                    ' column 3 template has every "VALUE" replaced by the
                                    ' bracketed text so far and then becomes the new text. For
                                    ' example, "VALUE*2" turns "5 + STAT.3" into "(5 + STAT.3)*2",
                                    ' and a second template would wrap that result again.
                                    If pass = 2 And Trim(valueText).Length > 0 Then
                                        While InStr(valueText, "VALUE") > 0
                                            valueText = valueText.Replace("VALUE", "(" + stattext + ")")
                                        End While
                                        stattext = valueText
                                    End If
                                End If
                            Next
                        Next
                        ' Turns STAT.<id> references into stat names from the name list, skipping
                        ' ids of 0 or less and empty names.
                        For n = 0 To game.Data.StringListObj(SF_ModelStatName_sid).Length
                            idNr = CInt(Val(game.Data.StringListObj(SF_ModelStatName_sid).Data(n, 0)))
                            statname = game.Data.StringListObj(SF_ModelStatName_sid).Data(n, 1)
                            If idNr > 0 And statname.Length > 0 Then
                                While InStr(stattext, "STAT." + idNr.ToString) > 0
                                    stattext = stattext.Replace("STAT." + idNr.ToString, statname)
                                End While
                            End If
                        Next
                        ' A stat with no matching parts or templates ends with empty text and gets
                        ' no line at all.
                        If stattext.Length > 0 Then
                            IO_AddText(mh, sx, tx, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            textHeight = IO_AddTextAndReturnHeight(stattext, sx + 280, tx, 800, IO_ColNr.Black, IO_FontNr.Regular)
                            ' Each line takes at least 20 pixels, and more when the formula wraps.
                            tx += Max(textHeight, 20)
                        End If
                    End If
                Next
            End If

            ' The Design tab table has columns at offsets 0, 350 and 700 from the left margin.
            If TabNr = 2 Then
                IO_AddText("Model Stat", sx, tx, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                IO_AddText("Base Value", sx + 350, tx, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                IO_AddText("Tech Bonus", sx + 700, tx, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                tx += 25
                ' One candidate line per stat in the name list. Link rows whose column 0 contains
                ' the bracketed model type id and whose column 1 equals the stat supply base text
                ' from column 2, joined with ", ". A column 3 value of 1 on any of those rows
                ' marks the stat fixed.
                For row = 0 To game.Data.StringListObj(SF_ModelStatName_sid).Length
                    idNr = CInt(Val(game.Data.StringListObj(SF_ModelStatName_sid).Data(row, 0)))
                    statNr = idNr
                    statname = game.Data.StringListObj(SF_ModelStatName_sid).Data(row, 1)
                    fixedStat = False
                    statFound = False
                    valueText = ""
                    For n = 0 To game.Data.StringListObj(SF_BuildingCategoryLink_sid).Length
                        LinkSection = game.Data.StringListObj(SF_BuildingCategoryLink_sid).Data(n, 0)
                        If InStr(LinkSection, "[" + ModelTypeID.ToString + "]") > 0 Then
                            rowStat = CInt(Val(game.Data.StringListObj(SF_BuildingCategoryLink_sid).Data(n, 1)))
                            If rowStat = idNr Then
                                statFound = True
                                fixedFlag = CInt(Val(game.Data.StringListObj(SF_BuildingCategoryLink_sid).Data(n, 3)))
                                If fixedFlag = 1 Then
                                    fixedStat = True
                                End If
                                LinkText = game.Data.StringListObj(SF_BuildingCategoryLink_sid).Data(n, 2)
                                If LinkText.Length > 0 Then
                                    If valueText.Length > 0 Then
                                        valueText += ", "
                                    End If
                                    valueText += LinkText
                                End If
                            End If
                        End If
                    Next
                    ' Stats with no link row for this model type are left out, as are ids of 0 or
                    ' less and empty names.
                    If statNr > 0 And statname.Length > 0 And statFound Then
                        If fixedStat Then
                            ' The asterisk is the mark the footnote at the bottom of this tab
                            ' explains.
                            statname += "*"
                        End If
                        IO_AddText(statname.ToString, sx, tx, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        ' Only the exact lowercase "stat" is normalised, so "stat." and "STAT."
                        ' references both reach the replacement below.
                        valueText = valueText.Replace("stat", "STAT")
                        For n = 0 To game.Data.StringListObj(SF_ModelStatName_sid).Length
                            idNr = CInt(Val(game.Data.StringListObj(SF_ModelStatName_sid).Data(n, 0)))
                            statname = game.Data.StringListObj(SF_ModelStatName_sid).Data(n, 1)
                            If idNr > 0 And statname.Length > 0 Then
                                ' The lookahead (?!\d) keeps STAT.1 from matching the start of
                                ' STAT.12. The lambda inserts the name literally, so a "$" in a
                                ' stat name is not read as a group reference.
                                valueText = Regex.Replace(valueText, "STAT\." + idNr.ToString + "(?!\d)", Function(m As Match) statname)
                            End If
                        Next
                        ' Counting down matters here: "dth(12" must become "12d" before the n = 1
                        ' step, which would otherwise turn it into "1d2".
                        For n = 12 To 1 Step -1
                            valueText = valueText.Replace("dth(" + n.ToString, n.ToString + "d")
                        Next
                        ' The closing ",n)" is then folded into the number for n from 1 to 20 and
                        ' for 100, so "dth(3,6)" ends as "3d6" and "dth(1,100)" as "1d100". The
                        ' ")" keeps ",1)" from matching inside ",10)".
                        For n = 1 To 20
                            valueText = valueText.Replace("," + n.ToString + ")", n.ToString)
                        Next
                        n = 100
                        valueText = valueText.Replace("," + n.ToString + ")", n.ToString)
                        ' baseText keeps the finished base value because stattext and statname are
                        ' reused for the tech bonus column.
                        baseText = valueText
                        stattext = ""
                        ' Each tech row whose column 1 is this model type and column 2 this stat
                        ' adds "+" and its column 3 formula. In that formula, "VALUE" is replaced
                        ' by the tech name from column 1 of the tech list row keyed by column 0.
                        ' Entries are joined with ", ", giving for example "+X*5, +Y".
                        For n = 0 To game.Data.StringListObj(SF_EventASPTechCategory_sid).Length
                            techID = CInt(Val(game.Data.StringListObj(SF_EventASPTechCategory_sid).Data(n, 0)))
                            techModelTypeID = CInt(Val(game.Data.StringListObj(SF_EventASPTechCategory_sid).Data(n, 1)))
                            techStatID = CInt(Val(game.Data.StringListObj(SF_EventASPTechCategory_sid).Data(n, 2)))
                            bonusFormula = game.Data.StringListObj(SF_EventASPTechCategory_sid).Data(n, 3)
                            techExtra = game.Data.StringListObj(SF_EventASPTechCategory_sid).Data(n, 5)
                            If techModelTypeID = ModelTypeID And techStatID = statNr Then
                                statname = game.Data.StringListObj(SF_EventASPZoneTech_sid).GetData(0, techID, 1)
                                If stattext.Length > 0 Then
                                    stattext += ", "
                                End If
                                formulaPart = bonusFormula
                                formulaPart = formulaPart.Replace("VALUE", statname)
                                stattext = stattext + "+" + formulaPart
                            End If
                        Next
                        ' The tech bonus text gets the same STAT.<id> to name substitution as the
                        ' base text.
                        stattext = stattext.Replace("stat", "STAT")
                        For n = 0 To game.Data.StringListObj(SF_ModelStatName_sid).Length
                            idNr = CInt(Val(game.Data.StringListObj(SF_ModelStatName_sid).Data(n, 0)))
                            statname = game.Data.StringListObj(SF_ModelStatName_sid).Data(n, 1)
                            If idNr > 0 And statname.Length > 0 Then
                                stattext = Regex.Replace(stattext, "STAT\." + idNr.ToString + "(?!\d)", Function(m As Match) statname)
                            End If
                        Next
                        ' The reset stops a stat with no tech bonus from inheriting the previous
                        ' row's height. textHeight2 only counts when base text was drawn.
                        textHeight = 0
                        If stattext.Length > 0 Then
                            textHeight = IO_AddTextAndReturnHeight(stattext, sx + 700, tx, 450, IO_ColNr.Black, IO_FontNr.Regular)
                        End If
                        If baseText.Length > 0 Then
                            textHeight2 = IO_AddTextAndReturnHeight(baseText.ToString, sx + 350, tx, 330, IO_ColNr.Black, IO_FontNr.Regular)
                            If textHeight2 > textHeight Then
                                textHeight = textHeight2
                            End If
                        End If
                        ' The row advances by the taller of its two text columns, at least 20
                        ' pixels.
                        tx += Max(textHeight, 20)
                    End If
                Next
                ' A 10-pixel gap separates the table from the footnote explaining the asterisk.
                tx += 10
                stattext = "* = fixed model statistic"
                IO_AddText(stattext, sx, tx, 650, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If
        End If
    End Sub

#End Region

#End Region

End Class
