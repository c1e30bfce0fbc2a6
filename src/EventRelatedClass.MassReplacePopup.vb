' Builds and carries out a "mass replace" of one troop type with another drawn from a higher HQ.
' Hardcoded_Gui_MassReplace_Popup runs each time the popup is shown. It reads its state from UDS
' keys (SFNR, UNR, QTY, CHOICE, MASSKEY, PREVCHOICE), rejects cases that cannot be replaced, and
' totals matching subformations within the chosen scope. It then lists candidate replacements held
' by the higher HQ and draws a slider, a table and buttons. Helper_ReplaceTroops performs one swap
' between a unit and that higher HQ and returns the quantity moved. Both routines run move
' predictions that reuse game.EditObj.TempValue(0), so each copies that matrix first and writes it
' back before returning.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass
	
	

#Region "Gui"

    ''' <summary>
    ''' Redraws the whole popup from scratch. Every flag, the slider and every table row re-raise
    ''' event PopupNr, so this runs again after each click with the updated UDS keys.
    ''' </summary>
    Sub Hardcoded_Gui_MassReplace_Popup(ByVal feedback As Integer)
        'Cheks if you want to replace one Troop Model with another

        Dim xstr As String = "SE_Data"
        Dim fixnr As Integer
        Dim tempqty As Integer
        Dim HUnr As Integer
        Dim UnitHQ As Integer

        Dim ii As Integer
        Dim CNC1 As Integer = CheckStringlistID("SE_IO", 158, 0, 0) 'vilka nations trupper man kan rekrytera dar
        Dim CNC4 As Integer = CheckStringlistID("SE_Present", 165, 0, 0) 'vilka enheter man luta kan accessa i 
        Dim CLE1 As Integer = game.HandyFunctionsObj.GetStringListByID(CNC4)

        Dim cld1 As Integer
        Dim cld12 As Integer
        Dim cld14 As Integer
        Dim cld3 As Integer
        Dim cld31 As Integer
        Dim cld33 As Integer
        Dim cld32 As Integer
        Dim cld34 As Integer
        Dim cld10 As Integer
        Dim cld17 As Integer
        Dim cld6 As Integer

        Dim cld18 As Integer
        Dim clerec9 As Integer

        Dim cld7 As Integer
        Dim cld2 As Integer
        Dim ikid As Integer
        Dim pc As Integer
        Dim Xp As Integer
        Dim lCoH As Integer
        Dim GRI As Integer
        Dim woid As Integer
        Dim lCON11 As Integer
        Dim lCON191 As Integer
        Dim mCON9 As Integer
        Dim cleselR3 As Integer
        Dim cleselE5 As Integer
        Dim lCNT22 As Integer
        Dim cislchistcl6 As Integer

        Dim IO As StringListClass
        Dim ParityID As Integer
        Dim TempWeight As Integer

        Dim CHOICE As Integer 'the SubType currently picked
        Dim PrevChoice As Integer

        Dim REGIMEID As Integer

        Dim x As Integer
        Dim y As Integer

        Dim HistUnrL As Integer
        Dim HistUnr As Integer
        Dim t As Integer
        Dim val0 As Integer
        Dim val1 As Integer
        Dim val2 As Integer
        Dim val3 As Integer
        Dim val4 As Integer
        Dim var1 As Integer
        Dim var2 As Integer

        Dim texty As String
        Dim NoGo As Integer
        Dim QtyOk As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim SFC As Integer
        Dim TypeID As Integer
        Dim TypeID2 As Integer
        Dim s As String
        Dim s1 As String
        Dim s2 As String
        Dim PopupNr As Integer
        Dim klar As Boolean
        Dim e As Integer
        Dim TempList As SimpleList
        Dim HLHistUnrList As SimpleList
        Dim TempList2 As SimpleList
        Dim totalweight As Integer
        Dim totalreplaceableqty As Integer
        Dim SFnr_Type As Integer
        Dim subtyp2 As Boolean

        Dim lCH2 As Integer

        Dim maxneeded As Integer
        Dim LogPoints As Integer

        ' Of these lookups, cld12, cld14 and lCH2 feed the checks and filters below, and cleselR3
        ' has regime and round values written into it.
        cld3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 123, 0, 0)) 'VilkaOMslandsomendast
        cld17 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 160, 0, 0)) '- model Id
        cld6 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 148, 0, 0)) 'REGID
        cld1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 144, 0, 0)) 'Model-Id
        cld7 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 149, 0, 0)) 'Subtyp
        clerec9 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 166, 0, 0)) 'VilkaFinnsForFixning
        cld14 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 225, 0, 0)) 'Vapen
        cld12 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 228, 0, 0)) 'VapenAttackModifier
        cld32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 228, 0, 0)) 'ArmorDefModifier
        cld33 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 236, 0, 0)) 'WeaponTalents
        cld34 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 238, 0, 0)) 'ArmorTalents
        cld31 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 237, 0, 0)) 'WeaponArmorModifiers
        cleselR3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 169, 0, 0)) 'Fixtrupp
        cleselE5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 168, 0, 0)) 'VarianterAvMonster
        lCH2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 143, 0, 0)) 'WeaponArmorTech

        REGIMEID = game.Data.RegimeObj(game.Data.Turn).id
        ' Row 0 of cleselR3 gets the current regime id under both REGID and REGIMEID, plus the
        ' current round.
        game.Data.StringListObj(cleselR3).SetData(0, "REGID", 1, REGIMEID, True)
        game.Data.StringListObj(cleselR3).SetData(0, "REGIMEID", 1, REGIMEID, True)
        game.Data.StringListObj(cleselR3).SetData(0, "ROUND", 1, game.Data.Round, True)

        ' SFNR is the subformation being replaced and UNR is the unit holding it; both are written
        ' back as hidden fields below so they persist between redraws.
        cld10 = CInt(Val(CheckUDSKey("SFNR", "", 0, 0)))

        HUnr = CInt(Val(CheckUDSKey("UNR", "", 0, 0)))

        ' QTY comes from the slider; it is clamped to the total found in scope further down.
        tempqty = CInt(Val(CheckUDSKey("QTY", "", 0, 0)))

        CHOICE = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))

        ' MASSKEY is the scope picked with the three flags: 1 is this unit, 2 is the same OHQ, 3
        ' is the same SHQ.
        fixnr = CInt(Val(CheckUDSKey("MASSKEY", "", 0, 0)))

        PrevChoice = CInt(Val(CheckUDSKey("PREVCHOICE", "", 0, 0)))
        ' If no replacement was picked in this round, the previous pick is reused. Together with
        ' the hidden PREVCHOICE written below, this keeps the selection when only the slider or
        ' scope changes.
        If CHOICE < 1 And PrevChoice > 0 Then
            CHOICE = PrevChoice
        End If

        lCON11 = game.Data.UnitObj(HUnr).Historical
        lCoH = game.Data.UnitObj(HUnr).HQ
        cislchistcl6 = game.Data.SFObj(cld10).People

        subtyp2 = False
        ' A positive historical variable 11 marks militia, which the checks below reject.
        If game.Data.HistoricalUnitObj(lCON11).GiveHisVarValue(11) > 0 Then subtyp2 = True
        ' When the unit is itself an HQ, it counts as its own HQ, so the OHQ scope centres on it.
        If game.Data.UnitObj(HUnr).IsHQ Then lCoH = HUnr

        UnitHQ = -1
        ' lCON191 becomes the SHQ-level unit that supplies replacements. If lCoH's historical type
        ' is SHQ, lCoH itself is used; otherwise lCoH's own HQ is used. For example, a unit under
        ' an OHQ that sits under an SHQ gets that SHQ. It stays -1 when there is no HQ.
        If lCoH > -1 Then
            UnitHQ = game.Data.UnitObj(lCoH).Historical
        End If
        lCON191 = -1
        If UnitHQ > -1 Then
            If game.Data.HistoricalUnitObj(UnitHQ).Type = tHistUnitType.SHQ Then 'the UnitHQ is HHQ
                lCON191 = lCoH
            Else
                lCON191 = game.Data.UnitObj(lCoH).HQ
            End If
        End If

        SFnr_Type = game.Data.SFObj(cld10).Type
        GRI = 0
        ' GRI is the cld12 row matched to the type's Id, and woid is the weapon id read from that
        ' row; a -1 in either means the type is not built from a Model.
        GRI = CInt(Val(game.Data.StringListObj(cld12).GetData(5, game.Data.SFTypeObj(SFnr_Type).Id, 0)))
        woid = 0
        woid = CInt(Val(game.Data.StringListObj(cld12).GetData(0, GRI, 1)))
        y = -1
        y = CInt(Val(game.Data.StringListObj(cld12).GetData(0, GRI, 9)))
        ' e is the event fired by the MASS REPLACE button. PopupNr is the event re-raised by the
        ' popup's own controls.
        e = CheckGetEventByLib("SE_Present", 849, 0, 0)
        PopupNr = CheckGetEventByLib("SE_Present", 848, 0, 0)

        ' maxneeded is column 14 of the weapon's cld14 row. Only replacements whose weapon has the
        ' same value are offered in the choice loop.
        maxneeded = CInt(Val(game.Data.StringListObj(cld14).GetData(0, woid, 14)))

        Dim UnitX As Integer = game.Data.UnitObj(HUnr).X
        Dim UnitY As Integer = game.Data.UnitObj(HUnr).Y

        ' Marks the popup as open and clears any earlier IO elements before new ones are added.
        SetUDSKey("POPUP", 1)
        IO_AddClear()
        IO_AddHidden("SFNR", cld10)
        IO_AddHidden("UNR", HUnr)
        ' Stores the current pick so the next redraw can fall back to it.
        IO_AddHidden("PREVCHOICE", CHOICE)

        ' val0 is the left margin, val1 the running vertical cursor and val3 the text width.
        val0 = 50
        val1 = 0
        val3 = 800
        s1 = "MASS REPLACE " & game.Data.SFTypeObj(game.Data.SFObj(cld10).Type).Name

        IO_AddText(s1, val0 - 5, val1, val3, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        val1 = val1 + 105

        s = ""
        ' Only the first failing check sets a message, in order: militia, no Model, irreplaceable
        ' equipment, no higher HQ. The popup then shows only that text. This exit comes before the
        ' TempValue(0) backup, so that matrix has not been touched yet.
        If subtyp2 Then
            s = "Militia troops cannot have their equipment replaced. "
        ElseIf GRI = -1 Or woid = -1 Then
            s = "Selected troops are not based on one of your Models and can thus not be replaced."
        ElseIf maxneeded < 1 Then
            s = "Selected troops have equipment that cannot be replaced. Try upgrading them."
        ElseIf lCON191 = -1 Then
            s = "Selected troops have no higher HQ to draw replacements from."
        End If

        If s.Length > 0 Then
            IO_AddText(s, val0, val1, val3, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            val1 = val1 + 40
            Exit Sub
        End If
        '------------------------- END OF check if it's not possible to REPLACE troops-----------------------------------

        If fixnr < 1 Then fixnr = 1

        ' mCON9 is 1 only for the flag matching the current scope, so exactly one of the three
        ' flags shows as set. Each flag writes its own value (1, 2 or 3) to MASSKEY and re-raises
        ' PopupNr.
        mCON9 = 0
        If fixnr = 1 Then mCON9 = 1

        texty = "Nothing very MASS about this option. It will just Replace this Model in the selected Unit. Could be several different Subunits though."
        IO_AddFlag(val0, val1, texty, "MASSKEY", 1, 0, mCON9, 1, PopupNr)
        IO_AddText("Only in the selected Unit", val0 + 40, val1 + 2, 550, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        val1 = val1 + 40

        mCON9 = 0
        texty = "Will Replace the Model in all Units under the same OHQ (incuding the OHQ itself and any possible auxiliary Units)."
        If fixnr = 2 Then mCON9 = 1
        IO_AddFlag(val0, val1, texty, "MASSKEY", 2, 0, mCON9, 1, PopupNr)
        IO_AddText("In all the Units belonging to the same OHQ", val0 + 40, val1 + 2, 550, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        val1 = val1 + 40

        mCON9 = 0
        texty = "Will Replace the Model in all Units under the same SHQ (incuding the SHQ itself)."
        If fixnr = 3 Then mCON9 = 1
        IO_AddFlag(val0, val1, texty, "MASSKEY", 3, 0, mCON9, 1, PopupNr)
        IO_AddText("In all the Units belonging to the same SHQ", val0 + 40, val1 + 2, 550, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        val1 = val1 + 40


        '#########################evaluate troops under different formations

        TempList = New SimpleList
        ' TempList collects matching subformations, TempList2 their units, and HLHistUnrList the
        ' OHQs among those units, each weighted by Qty.
        TempList2 = New SimpleList
        HLHistUnrList = New SimpleList
        totalreplaceableqty = 0
        totalweight = 0

        ' Scans every unit owned by the current regime that has a historical unit and is not
        ' militia.
        For HistUnr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(HistUnr).Historical > -1 AndAlso (game.Data.UnitObj(HistUnr).Regime = game.Data.Turn And game.Data.HistoricalUnitObj(game.Data.UnitObj(HistUnr).Historical).GiveHisVarValue(11) < 1) Then
                klar = False
                ' The scopes are cumulative because of the >= tests. Scope 3 takes units whose HQ
                ' is lCON191, lCON191 itself, and units two levels below it, in addition to
                ' everything scopes 1 and 2 take.
                If fixnr >= 1 AndAlso HistUnr = HUnr Then klar = True
                If fixnr >= 2 AndAlso (game.Data.UnitObj(HistUnr).HQ = lCoH Or HistUnr = lCoH) Then klar = True
                If fixnr >= 3 Then
                    If game.Data.UnitObj(HistUnr).HQ = lCON191 Or HistUnr = lCON191 Then klar = True
                    If game.Data.UnitObj(HistUnr).HQ > -1 AndAlso game.Data.UnitObj(game.Data.UnitObj(HistUnr).HQ).HQ = lCON191 Then klar = True
                End If
                For t = 0 To game.Data.UnitObj(HistUnr).SFCount
                    SFC = game.Data.UnitObj(HistUnr).SFList(t)
                    TypeID = game.Data.SFObj(SFC).Type
                    ' totalreplaceableqty counts matches regardless of scope and is reset before
                    ' the choice loop; only in-scope matches (klar) add to totalweight and the
                    ' lists.
                    If TypeID = game.Data.SFObj(cld10).Type And game.Data.PeopleObj(game.Data.SFObj(cld10).People).tv1 < 11 Then
                        totalreplaceableqty = totalreplaceableqty + game.Data.SFObj(SFC).Qty
                        If klar Then
                            totalweight = totalweight + game.Data.SFObj(SFC).Qty
                            TempList.AddWeight(SFC, game.Data.SFObj(SFC).Qty, 0, 0, 0, 0, 0, True, False, False)
                            TempList2.AddWeight(HistUnr, game.Data.SFObj(SFC).Qty, 0, 0, 0, 0, 0, True, False, False)
                            If game.Data.UnitObj(HistUnr).IsHQ Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(HistUnr).Historical).Type = tHistUnitType.OHQ Then
                                    HLHistUnrList.AddWeight(HistUnr, game.Data.SFObj(SFC).Qty, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next

        ' Keeps the slider start within its range. For example, a stored QTY of 30 with 12 in
        ' scope becomes 12.
        If tempqty > totalweight Then tempqty = totalweight


        ' The move predictions below reuse game.EditObj.TempValue(0), so a full copy is taken here
        ' and written back at the end of the Sub.
        Dim backupfieldtemp2 As MapMatrix2
        'backup before

        backupfieldtemp2 = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)


        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                backupfieldtemp2.Value(i, j) = game.EditObj.TempValue(0).Value(i, j)
            Next j
        Next i

        Dim MoveRegentList As CoordList
        MoveRegentList = New CoordList

        Dim HistUnitMovePts2 As Integer
        ' Historical variables 71 and 72 supply the unit and HQ movement points for the
        ' prediction. The prediction's range is twice the unit's points.
        HistUnitMovePts2 = game.Data.HistoricalUnitObj(lCON11).GiveHisVarValue(71)
        Dim hQ_MovePts As Integer
        hQ_MovePts = game.Data.HistoricalUnitObj(lCON11).GiveHisVarValue(72)

        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, hQ_MovePts, 0, HistUnitMovePts2 * 2, game.Data.UnitObj(HUnr).X, game.Data.UnitObj(HUnr).Y, game.Data.UnitObj(HUnr).Map, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)


        ' The unit's own hex goes in first with score 100, so the list is never empty even if no
        ' other hex qualifies.
        MoveRegentList.AddCoord(game.Data.UnitObj(HUnr).X, game.Data.UnitObj(HUnr).Y, 0, 0, 100) 'marks the current position as best
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                ' Reads the values left in TempValue(0) by the prediction. Hexes whose value is
                ' positive and no greater than HistUnitMovePts2 become candidate meeting points.
                If game.EditObj.TempValue(0).Value(i, j) > 0 Then
                    HistUnrL = game.EditObj.TempValue(0).Value(i, j)
                    TypeID = 0
                    var1 = TypeID
                    var2 = 0
                    If var1 <= HistUnitMovePts2 Then
                        var2 = 100
                    ElseIf var1 < HistUnitMovePts2 * 2 Then
                        var2 = 100 - CInt((100 * (var1 - HistUnitMovePts2)) / HistUnitMovePts2)
                    End If
                    If HistUnrL <= HistUnitMovePts2 Then
                        MoveRegentList.AddCoord(i, j, 0, 100, var2)
                    End If
                End If

            Next j
        Next i

        ' Runs the logistics prediction from the supplying HQ. The best coordinate and trajectory
        ' lookups that follow depend on it.
        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(lCON191).X, game.Data.UnitObj(lCON191).Y, game.Data.UnitObj(lCON191).Map, -1, False, False, False, 0, 999, False, False, False, -1)

        Dim LastCoord As Coordinate
        LastCoord = game.ProcessingObj.LIS_GetUnitBestCoordinate(MoveRegentList, 0, False, -1, -1)
        LogPoints = 0
        ' LogPoints is the lowest point value on the trajectory from the best candidate hex to the
        ' supplying HQ. It stays 0 when no hex is on the map or the value is below 1.
        If LastCoord.onmap Then LogPoints = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(LastCoord.x, LastCoord.y, game.Data.UnitObj(lCON191).X, game.Data.UnitObj(lCON191).Y, True, 0, 1)
        If LogPoints < 1 Then LogPoints = 0


        '###########################################List Creation###########################################
        s = ""
        ' With no pick yet, "..." stands in for the replacement name in the slider label.
        If CHOICE > 0 Then
            s = game.Data.SFTypeObj(game.Data.SFObj(CHOICE).Type).Name
            s1 = "Replace with: " & s
        Else
            s1 = "Replace with: None selected yet"
            s = "..."
        End If
        ' Counter + 1 is reported as the count, matching the zero-based last-index use of counters
        ' in these loops. The troop figure is subunits times the type's Ratio; for example, 12
        ' subunits with Ratio 10 shows 120.
        s1 = s1 & ". In the selected " & CStr(TempList2.Counter + 1) & " Units and " & CStr(HLHistUnrList.Counter + 1) & " OHQs there are " & CStr(totalweight * game.Data.SFTypeObj(SFnr_Type).Ratio) & " " & game.Data.SFTypeObj(SFnr_Type).Name & "."

        val1 = val1 + IO_AddTextAndReturnHeight(s1, val0, val1, val3, IO_ColNr.Black, IO_FontNr.Regular)
        val1 = val1 + 10

        '#22##############################################ANTAL########################################
        val2 = val1 + 10
        ' val2 remembers a slot above the slider, where the chosen people name and the weight line
        ' are drawn later in this Sub.
        val1 = val1 + 55
        s1 = "Replace how many?"
        IO_AddText(s1, val0, val1, val3, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


        val1 = val1 + 20
        s1 = "<value> x " & game.Data.SFTypeObj(SFnr_Type).Ratio.ToString & " " & game.Data.SFTypeObj(SFnr_Type).Name & " with" & s
        ' The slider writes QTY in subunits, from 0 up to the in-scope total.
        IO_AddSlider(s1, "QTY", tempqty, 0, totalweight, val0, val1, 500, IO_ColNr.Black, IO_FontNr.Regular, PopupNr)
        ' val4 keeps the slider's row so the MASS REPLACE button lines up beside it.
        val4 = val1

        val1 = val1 + 50


        '#######################################################################################GET CHOICE LIST################################################

        TypeID2 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        IO = game.Data.StringListObj(TypeID2)
        ' The SE_IO table list is shared, so it is cleared and its three columns rebuilt on every
        ' redraw.
        IO.Clear()

        IO.AddCol(0, "qty".ToUpper)
        IO.AddCol(1, "name".ToUpper)
        IO.AddCol(2, "people".ToUpper)
        IO.ColValueType(0) = NewEnums.LibVarValueType.Number
        IO.ColValueType(1) = NewEnums.LibVarValueType.Text
        IO.ColValueType(2) = NewEnums.LibVarValueType.Text
        IO.ColWidth(0) = 100
        IO.ColWidth(1) = 500
        IO.ColWidth(2) = 460
        totalreplaceableqty = 0
        ' ParityID is column 2 of the current regime's lCH2 row. A candidate's people must have
        ' tv0 equal to it.
        ParityID = CInt(Val(game.Data.StringListObj(lCH2).GetData(0, REGIMEID, 2)))


        '-----------------------------------Make ChoiceList Loop-----------------------------------

        For ii = 0 To game.Data.UnitObj(lCON191).SFCount
            ' Candidates are the subformations held by the supplying HQ lCON191.
            cld2 = game.Data.UnitObj(lCON191).SFList(ii)
            ikid = game.Data.SFObj(cld2).Type
            pc = game.Data.SFTypeObj(ikid).Id
            Xp = game.Data.SFObj(cld2).People
            cld18 = CInt(Val(game.Data.StringListObj(cld12).GetData(5, pc, 0)))
            woid = CInt(Val(game.Data.StringListObj(cld12).GetData(0, cld18, 1)))


            ' A candidate is skipped if it has no people, its people's tv1 lies outside 1 to 9,
            ' its people's tv0 differs from ParityID, it is the same type being replaced, or its
            ' weapon's column 14 differs from maxneeded.
            If Xp < 0 Then Continue For
            If game.Data.PeopleObj(Xp).tv1 < 1 Then Continue For
            If game.Data.PeopleObj(Xp).tv1 > 9 Then Continue For
            If game.Data.PeopleObj(Xp).tv0 <> ParityID Then Continue For
            If ikid = SFnr_Type Then Continue For
            If CInt(Val(game.Data.StringListObj(cld14).GetData(0, woid, 14))) <> maxneeded Then Continue For


            s2 = game.Data.PeopleObj(Xp).Name
            IO.AddRowWithData(game.Data.SFObj(cld2).Qty.ToString, game.Data.SFTypeObj(ikid).Name, s2)
            ' Each cell's text carries PopupNr, the key CHOICE and this subformation number,
            ' separated by '#', so clicking a row selects it as the replacement.
            IO.TempDesc(IO.Length, 0) = "Click to select replacements#" & PopupNr.ToString & "#CHOICE#" & cld2.ToString
            IO.TempDesc(IO.Length, 1) = "Click to select replacements#" & PopupNr.ToString & "#CHOICE#" & cld2.ToString
            IO.TempDesc(IO.Length, 2) = "Click to select replacements#" & PopupNr.ToString & "#CHOICE#" & cld2.ToString
            '-----------------------------------MARKS THE CHOSEN LINE-----------------------------------
            If cld2 = CHOICE Then
                x = 50
                ' For the picked row, totalreplaceableqty becomes the quantity available at the
                ' HQ, and the people name is drawn in the slot saved in val2.
                totalreplaceableqty = game.Data.SFObj(cld2).Qty
                x = x + IO_AddTextAndReturnWidth("People: " & s2, x, val2 - 5, 600, IO_ColNr.Black, IO_FontNr.Regular)
                x = x + 20
            End If


        Next ii

        QtyOk = True
        ' Not enough subunits at the HQ to cover the slider quantity disables the action.
        If totalreplaceableqty < tempqty Then
            QtyOk = False
        End If
        '-------------------------------------------- Table -----------------------------------
        lCNT22 = 350

        val1 = val1 + 10
        IO_AddTable(TypeID2, 50, val1, 1060, lCNT22, 40)

        val1 = val1 + lCNT22 + 30
        klar = True

        '-------------------------------------------- Txt rows -----------------------------------

        If CHOICE > 0 Then
            ' The weight counts both directions, new troops going out and old troops coming back,
            ' at the same rate used by Helper_ReplaceTroops. For example, Weight2 of 3 and 2 with
            ' quantity 4 gives 20.
            TempWeight = game.Data.SFTypeObj(game.Data.SFObj(CHOICE).Type).Weight2 * tempqty
            TempWeight = TempWeight + game.Data.SFTypeObj(game.Data.SFObj(cld10).Type).Weight2 * tempqty
            x = 50
            val2 = val2 + 20
            x = x + IO_AddTextAndReturnWidth("Total Weight: " & TempWeight.ToString & ". Sufficient Log.Pts to each Unit never guaranteed.", x, val2, 800, IO_ColNr.Black, IO_FontNr.Regular)
        End If

        NoGo = 0
        ' The MASS REPLACE button is disabled when there is no pick, when the HQ has too few
        ' subunits, or when the quantity is below 1.
        If CHOICE < 1 Then NoGo = 1
        If Not QtyOk Then NoGo = 1
        If tempqty < 1 Then NoGo = 1
        IO_AddButton("MASS REPLACE", val0 + 550, val4, 200, "CHOICE", CHOICE, NoGo, "Click to start the specified Replacement", e, 0)

        ' Cancel writes CHOICE 0 and raises no event.
        IO_AddButton("Cancel", val0, val1, 120, "CHOICE", 0, 0, "Abort recruitment", -1, 0)

        ' Puts back the TempValue(0) contents saved before the move predictions.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                game.EditObj.TempValue(0).Value(i, j) = backupfieldtemp2.Value(i, j)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Swaps curQty subunits of sfnr in unit unr with the type of subformation CHOICE held by the
    ''' supplying HQ, and returns the quantity moved. It returns 0 when there is no HQ, or, for
    ''' human regimes, when logistics allow none.
    ''' </summary>
    Function Helper_ReplaceTroops(ByVal unr As Integer, ByVal sfnr As Integer, ByVal curQty As Integer, CHOICE As Integer, ByRef ref_texty As String, ByRef ref_pop As Integer, ByRef ref_IL As SimpleList) As Integer

        Dim xstr As String = "SE_Data"
        Dim fixnr As Integer
        Dim OHQ As Integer
        Dim UnitHQ As Integer

        Dim cld6 As Integer 'REGID

        Dim GRI As Integer
        Dim woid As Integer

        Dim cislctemp As Integer
        Dim cislchistcl6 As Integer

        Dim HistUnrL As Integer
        Dim HistUnr As Integer
        Dim pophist As Integer
        Dim val0 As Integer
        Dim val3 As Integer

        Dim i As Integer
        Dim j As Integer
        Dim y As Integer
        Dim e As Integer
        Dim EventHolder As Integer
        Dim totalweight As Integer
        Dim subtyp As Integer
        Dim subtyp2 As Boolean

        Dim pop_people As Integer
        Dim pop_nr As Integer
        Dim pop_type1 As Integer
        Dim curWeight As Integer
        Dim curWeight0 As Integer
        Dim stlID23 As Integer
        Dim stlID24 As Integer
        Dim stlID25 As Integer
        Dim stlID26 As Integer
        Dim stlID32 As Integer

        Dim MoveRegentList2 As CoordList
        Dim HistUnitMovePts2 As Integer
        Dim hQ_MovePts As Integer
        Dim LastCoord As Coordinate
        'tempdata for the sftype it's going to be
        Dim Tdata_NewTypeID As Integer

        Dim SFnr_oldtype As Integer

        Dim backupfieldtemp2 As MapMatrix2
        Dim px As Integer
        Dim py As Integer


        stlID23 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 123, 0, 0))
        stlID24 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 160, 0, 0))
        stlID25 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 148, 0, 0))
        stlID26 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 144, 0, 0))
        stlID32 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 149, 0, 0))
        Dim stlID33 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 166, 0, 0))

        Dim stlID34 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 225, 0, 0))
        Dim stlID35 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 228, 0, 0))
        Dim stlID36 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 228, 0, 0))
        Dim stlID37 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 236, 0, 0))
        Dim stlID38 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 238, 0, 0))
        Dim stlID39 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 237, 0, 0))
        Dim stlID40 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 169, 0, 0))
        Dim stlID41 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 168, 0, 0))

        Dim stlID43 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(xstr, 156, 0, 0))

        ' subtyp is column 2 of row 37 in list stlID43. It decides below whether people go with
        ' the troops or stay where they are.
        subtyp = CInt(Val(game.Data.StringListObj(stlID43).GetData(0, 37, 2)))

        cld6 = game.Data.RegimeObj(game.Data.Turn).id

        HistUnr = game.Data.UnitObj(unr).Historical
        cislctemp = game.Data.UnitObj(unr).HQ
        cislchistcl6 = game.Data.SFObj(sfnr).People


        subtyp2 = False
        If game.Data.HistoricalUnitObj(HistUnr).GiveHisVarValue(11) > 0 Then subtyp2 = True
        ' The supplying HQ (UnitHQ) is resolved the same way as lCON191 in the popup: the SHQ
        ' itself, or the HQ above a non-SHQ.
        If game.Data.UnitObj(unr).IsHQ Then cislctemp = unr
        OHQ = -1
        If cislctemp > -1 Then
            OHQ = game.Data.UnitObj(cislctemp).Historical
        End If
        UnitHQ = -1
        If OHQ > -1 Then
            If game.Data.HistoricalUnitObj(OHQ).Type = tHistUnitType.SHQ Then 'the OHQ is SHQ
                UnitHQ = cislctemp
            Else
                UnitHQ = game.Data.UnitObj(cislctemp).HQ
            End If
        End If

        ' This return happens before the TempValue(0) backup, so nothing needs restoring.
        If UnitHQ = -1 Then Return 0

        SFnr_oldtype = game.Data.SFObj(sfnr).Type
        GRI = 0
        GRI = CInt(Val(game.Data.StringListObj(stlID35).GetData(5, game.Data.SFTypeObj(SFnr_oldtype).Id, 0)))
        woid = 0
        woid = CInt(Val(game.Data.StringListObj(stlID35).GetData(0, GRI, 1)))
        fixnr = -1
        fixnr = CInt(Val(game.Data.StringListObj(stlID35).GetData(0, GRI, 9)))

        e = CheckGetEventByLib("SE_Present", 582, 0, 0)
        EventHolder = CheckGetEventByLib("SE_Present", 581, 0, 0)

        px = game.Data.UnitObj(unr).X
        py = game.Data.UnitObj(unr).Y

        '#################################################################################################################################################
        backupfieldtemp2 = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        'backup before

        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                backupfieldtemp2.Value(i, j) = game.EditObj.TempValue(0).Value(i, j)
            Next
        Next

        ' CHOICE is a subformation number here. Its type, people and type Id become the
        ' replacement data.
        pop_type1 = CHOICE 'select the correct choice from listbox
        Tdata_NewTypeID = game.Data.SFObj(pop_type1).Type
        pop_people = game.Data.SFObj(pop_type1).People
        pop_nr = game.Data.SFTypeObj(Tdata_NewTypeID).Id

        ' Only human regimes are limited by logistics. The prediction and candidate-hex steps
        ' match the popup's.
        If Not game.Data.RegimeObj(game.Data.Turn).AI Then

            MoveRegentList2 = New CoordList()
            HistUnitMovePts2 = game.Data.HistoricalUnitObj(HistUnr).GiveHisVarValue(71)
            hQ_MovePts = game.Data.HistoricalUnitObj(HistUnr).GiveHisVarValue(72)

            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, hQ_MovePts, 0, HistUnitMovePts2 * 2, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

            MoveRegentList2.AddCoord(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, 0, 100) 'marks the current position as best
            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    If game.EditObj.TempValue(0).Value(i, j) > 0 Then
                        HistUnrL = game.EditObj.TempValue(0).Value(i, j)
                        pophist = 0
                        val0 = pophist
                        val3 = 0
                        If val0 <= HistUnitMovePts2 Then
                            val3 = 100
                        ElseIf val0 < HistUnitMovePts2 * 2 Then
                            val3 = 100 - CInt((100 * (val0 - HistUnitMovePts2)) / HistUnitMovePts2)
                        End If
                        If HistUnrL <= HistUnitMovePts2 Then
                            MoveRegentList2.AddCoord(i, j, 0, 100, val3)
                        End If
                    End If

                Next
            Next

            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(UnitHQ).X, game.Data.UnitObj(UnitHQ).Y, game.Data.UnitObj(UnitHQ).Map, -1, False, False, False, 0, 999, False, False, False, -1)

            LastCoord = game.ProcessingObj.LIS_GetUnitBestCoordinate(MoveRegentList2, 0, False, -1, -1)
            ' When the HQ stands on the unit's own hex, that hex is used as the meeting point and
            ' marked on the map.
            If px = game.Data.UnitObj(UnitHQ).X And py = game.Data.UnitObj(UnitHQ).Y Then 'hq stands on the targetpoint
                LastCoord.x = px
                LastCoord.y = py
                LastCoord.onmap = True
            End If

            y = 0
            If LastCoord.onmap Then y = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(LastCoord.x, LastCoord.y, game.Data.UnitObj(UnitHQ).X, game.Data.UnitObj(UnitHQ).Y, True, 0, 1)
            If y < 1 Then y = 0

            curWeight = curQty
            ' Each swapped subunit costs the new and old Weight2 combined. For example, 50 points
            ' with weights 3 and 2 allow floor(50/5) = 10. With a combined weight of 0 there is no
            ' cap.
            curWeight0 = game.Data.SFTypeObj(Tdata_NewTypeID).Weight2 + game.Data.SFTypeObj(SFnr_oldtype).Weight2
            If curWeight0 > 0 Then
                curWeight = CInt(Math.Floor(y / curWeight0))
            End If

            ' The cap applies only when HQ and unit are on different hexes.
            If Not (game.Data.UnitObj(UnitHQ).X = game.Data.UnitObj(unr).X And game.Data.UnitObj(UnitHQ).Y = game.Data.UnitObj(unr).Y) AndAlso curQty > curWeight Then
                curQty = curWeight
            End If

            ' Nothing can move, so TempValue(0) is restored before returning 0.
            If curQty < 1 Then
                '-------------------------------------------------------------------------------RESTORE BACKUP-------------------------------------------------------------------------
                For i = 0 To game.Data.MapObj(0).MapWidth
                    For j = 0 To game.Data.MapObj(0).MapHeight
                        game.EditObj.TempValue(0).Value(i, j) = backupfieldtemp2.Value(i, j)
                    Next j
                Next i

                Return 0

            End If
        End If

        ' For AI regimes, CHOICE is used directly as the new type, and the old people are kept.
        If game.Data.RegimeObj(game.Data.Turn).AI Then
            Tdata_NewTypeID = CHOICE
            pop_people = cislchistcl6
            pop_nr = game.Data.SFTypeObj(Tdata_NewTypeID).Id
        End If
        totalweight = 0
        ' totalweight is what the trajectory is charged below. For example, 10 subunits with
        ' weights 2 and 3 gives 50.
        totalweight = totalweight + (game.Data.SFTypeObj(SFnr_oldtype).Weight2 * curQty) 'oldtroops
        totalweight = totalweight + (game.Data.SFTypeObj(Tdata_NewTypeID).Weight2 * curQty) 'newtroops

        ' For a human regime, when exactly one of the two peoples has tv0 equal to subtyp, people
        ' and stats travel with their troops. Otherwise each location keeps its own people and
        ' stats and only the types trade places. In both branches the additions read stats from
        ' sfnr and pop_type1, so they run before the removals that draw down those subformations.
        If ((game.Data.PeopleObj(pop_people).tv0 = subtyp And game.Data.PeopleObj(cislchistcl6).tv0 <> subtyp) Or (game.Data.PeopleObj(pop_people).tv0 <> subtyp And game.Data.PeopleObj(cislchistcl6).tv0 = subtyp)) And Not game.Data.RegimeObj(game.Data.Turn).AI Then
            game.HandyFunctionsObj.AddTroops3(unr, Tdata_NewTypeID, pop_people, curQty, game.Data.SFObj(pop_type1).Xp, game.Data.SFObj(pop_type1).Rdn, 0, game.Data.SFObj(pop_type1).Mor, -1, game.Data.SFObj(pop_type1).CurrentEntrench, game.Data.SFObj(pop_type1).OffMod, game.Data.SFObj(pop_type1).DefMod, game.Data.SFObj(pop_type1).MoveType, 0, 100)
            game.HandyFunctionsObj.AddTroops3(UnitHQ, SFnr_oldtype, cislchistcl6, curQty, game.Data.SFObj(sfnr).Xp, game.Data.SFObj(sfnr).Rdn, 0, game.Data.SFObj(sfnr).Mor, -1, game.Data.SFObj(sfnr).CurrentEntrench, game.Data.SFObj(sfnr).OffMod, game.Data.SFObj(sfnr).DefMod, game.Data.SFObj(sfnr).MoveType, 0, 100)

            game.HandyFunctionsObj.RemoveTroops(UnitHQ, Tdata_NewTypeID, pop_people, curQty, -1)
            game.HandyFunctionsObj.RemoveTroops(unr, SFnr_oldtype, cislchistcl6, curQty, -1)

        Else
            game.HandyFunctionsObj.AddTroops3(unr, Tdata_NewTypeID, cislchistcl6, curQty, game.Data.SFObj(sfnr).Xp, game.Data.SFObj(sfnr).Rdn, 0, game.Data.SFObj(sfnr).Mor, -1, game.Data.SFObj(sfnr).CurrentEntrench, game.Data.SFObj(sfnr).OffMod, game.Data.SFObj(sfnr).DefMod, game.Data.SFObj(sfnr).MoveType, 0, 100)
            game.HandyFunctionsObj.AddTroops3(UnitHQ, SFnr_oldtype, pop_people, curQty, game.Data.SFObj(pop_type1).Xp, game.Data.SFObj(pop_type1).Rdn, 0, game.Data.SFObj(pop_type1).Mor, -1, game.Data.SFObj(pop_type1).CurrentEntrench, game.Data.SFObj(pop_type1).OffMod, game.Data.SFObj(pop_type1).DefMod, game.Data.SFObj(pop_type1).MoveType, 0, 100)
            ' For AI regimes the new troops are not taken out of the HQ.
            If Not game.Data.RegimeObj(game.Data.Turn).AI Then
                game.HandyFunctionsObj.RemoveTroops(UnitHQ, Tdata_NewTypeID, pop_people, curQty, -1)
            End If
            game.HandyFunctionsObj.RemoveTroops(unr, SFnr_oldtype, cislchistcl6, curQty, -1)

        End If


        ' Log points are deducted along the trajectory only for human regimes whose HQ is on
        ' another hex, matching the cap above.
        If Not (game.Data.UnitObj(UnitHQ).X = game.Data.UnitObj(unr).X And game.Data.UnitObj(UnitHQ).Y = game.Data.UnitObj(unr).Y) AndAlso Not game.Data.RegimeObj(game.Data.Turn).AI Then
            game.ProcessingObj.LIS_RemovePointsFromTrajectory(LastCoord.x, LastCoord.y, totalweight, -1, 1, 1)
        End If

        '-------------------------------------------------------------------------------RESTORE BACKUP-------------------------------------------------------------------------
        For i = 0 To game.Data.MapObj(0).MapWidth
            ' Restores the TempValue(0) contents saved before the predictions.
            For j = 0 To game.Data.MapObj(0).MapHeight
                game.EditObj.TempValue(0).Value(i, j) = backupfieldtemp2.Value(i, j)
            Next
        Next


        ' Returns the possibly capped quantity, which may be less than the amount requested.
        Return curQty

    End Function

#End Region

End Class
