Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Public Class EventRelatedClass

    Sub ExecHardcodedStory_Encyclopedia_Stratagems(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim a As Integer
        Dim i As Integer
        Dim j As Integer
        Dim s As String
        Dim t As Integer
        Dim Depth As Integer
        Dim iempire As Integer
        Dim arrayempire As Integer
        Dim str As String
        Dim targetText As String
        Dim stratagemDesc As String
        Dim stratName As String
        Dim needsText As String
        Dim needsCondition As String
        Dim selectedSubTab As Integer
        Dim scopeType As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer
        Dim i6 As Integer
        Dim i7 As Integer
        Dim ABC As String = "SE_Data"
        Dim id_stratname As Integer
        Dim id_source As Integer
        Dim id_group As Integer
        Dim id_unit As Integer
        Dim id_needs As Integer
        Dim teilerid As Integer
        Dim arrayallrealms As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim iRegime As Integer
        Dim iRegimeRefinedId As Integer
        Dim stragListref As Integer
        Dim featListref As Integer

        iRegime = Game.Data.RegimeObj(Game.Data.Turn).id
        stragListref = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(ABC, 277, 0, 0))
        featListref = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(ABC, 387, 0, 0))

        '--*--*--*--*--*--READ TAB
        selectedSubTab = 1
        selectedSubTab = CInt(Val(CheckUDSKey("SUBTAB3", "", 0, 0)))

        Dim subTabKnown As Boolean

        subTabKnown = False
        If selectedSubTab = 0 Then
            subTabKnown = True
        End If
        If selectedSubTab = 1 Then
            subTabKnown = True
        End If
        If selectedSubTab = 14 Then
            subTabKnown = True
        End If
        If selectedSubTab = 33 Then
            subTabKnown = True
        End If
        If selectedSubTab = 18 Then
            subTabKnown = True
        End If
        If selectedSubTab = 30 Then
            subTabKnown = True
        End If
        If selectedSubTab = 31 Then
            subTabKnown = True
        End If
        If selectedSubTab = 32 Then
            subTabKnown = True
        End If
        If selectedSubTab = 108 Then
            subTabKnown = True
        End If
        If selectedSubTab = 109 Then
            subTabKnown = True
        End If
        If selectedSubTab = 110 Then
            subTabKnown = True
        End If
        If selectedSubTab = 111 Then
            subTabKnown = True
        End If
        If subTabKnown = False Then
            selectedSubTab = 0
        End If


        '*- HEADER 

        str = "Stratagem Encyclopedia"

        IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        IO_AddTextAndReturnHeight(str, -3, 12, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)


        Dim stratagemList As SimpleList
        stratagemList = New SimpleList


        For i = 0 To Game.Data.StringListObj(stragListref).Length
            '0 name
            '1 desc
            '2 groups
            '3 cost
            '4 base cost
            '5 units
            '6 unit
            '7 scope 
            '8 targets need to own
            '9 targets selection type 0 ? sm 1 setTarget
            '10 effect type
            '11 reference
            '12 diplolevel
            '13 needs
            '14 needsfeature

            a = CInt(Val(Game.Data.StringListObj(stragListref).Data(i, 0)))
            i2 = CInt(Val(Game.Data.StringListObj(stragListref).Data(i, 2)))
            i1 = CInt(Val(Game.Data.StringListObj(stragListref).Data(i, 10)))
            i3 = CInt(Val(Game.Data.StringListObj(stragListref).Data(i, 11)))
            i4 = CInt(Val(Game.Data.StringListObj(stragListref).Data(i, 12)))
            i5 = CInt(Val(Game.Data.StringListObj(stragListref).Data(i, 5)))
            i6 = CInt(Val(Game.Data.StringListObj(stragListref).Data(i, 14)))


            i7 = 0
            teilerid = 0

            If a = 2101 Then
                a = a
            End If

            If i4 = 17 Then
                i7 = 108
            ElseIf i3 = 9 Then
                i7 = 109
            ElseIf i4 = 17 Then
                i7 = 108
            ElseIf i3 = 10 Then
                i7 = 110
            ElseIf i3 = 11 Then
                i7 = 111
            ElseIf i4 > 0 And i4 < 999 Then

                If i5 > 0 Then
                    i7 = i5
                End If

                If i6 > 0 Then
                    teilerid = i6
                End If

            End If

            If i4 >= 999 And i1 < 1 Then
                i7 = 0
                teilerid = 0
            End If

            If i7 > 0 Or teilerid > 0 Then
                stratagemList.Add(a, i2, i7, teilerid, 0, 0, 0, True, False)
            Else
                i7 = i7
            End If

        Next


        stratagemList.Sort()

        j = 40

        str = "There are " + (stratagemList.Counter + 1).ToString + " Stratagems in this Encyclopedia."
        IO_AddText(str, 0, j, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        j += 30


        t = 0

        Dim tabStartX As Integer
        Dim tabStartY As Integer


        tabStartX = t
        tabStartY = j

        Dim GrowTabSupressed As Integer
        Dim TabCounter As Integer
        Dim CorrespondingEventId As Integer
        GrowTabSupressed = 1
        CorrespondingEventId = CheckGetEventByLib("SE_Present", 901, 0, 0)
        Game.EditObj.UdsInsideTabOpenMode = True
        Game.EditObj.udsInsideTabOpenModeList = New SimpleList
        Game.EditObj.udsInsideTabOpenModeList.Add(GrowTabSupressed, 1, 0, 0, 0, 0, 0, True, False)

        If selectedSubTab = 1 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Economic C.", t, j, 185, "SUBTAB3", 1, TabCounter, "Economic Council", GrowTabSupressed, 3)
        j += 28

        If selectedSubTab = 31 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Interior C.", t, j, 185, "SUBTAB3", 31, TabCounter, "Interior Council", GrowTabSupressed, 3)
        j += 28

        If selectedSubTab = 0 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("All Councils", t, j, 185, "SUBTAB3", 0, TabCounter, "All Councils", GrowTabSupressed, 3)

        j = tabStartY
        t += 200

        If selectedSubTab = 32 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Supreme Com. C.", t, j, 185, "SUBTAB3", 32, TabCounter, "Supreme Command Council", GrowTabSupressed, 3)
        j += 28

        If selectedSubTab = 14 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Staff C.", t, j, 185, "SUBTAB3", 14, TabCounter, "Staff Council", GrowTabSupressed, 3)
        j += 28


        If selectedSubTab = 109 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Fate", t, j, 185, "SUBTAB3", 109, TabCounter, "Fate Stratagems", GrowTabSupressed, 3)

        j = tabStartY
        t += 200

        If selectedSubTab = 18 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Secret Service C.", t, j, 185, "SUBTAB3", 18, TabCounter, "Secret Service Council", GrowTabSupressed, 3)
        j += 28

        If selectedSubTab = 30 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Foreign Aff. C.", t, j, 185, "SUBTAB3", 30, TabCounter, "Foreign Affairs Council", GrowTabSupressed, 3)
        j += 28

        If selectedSubTab = 110 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Artifacts", t, j, 185, "SUBTAB3", 110, TabCounter, "Archeological Artifact Stratagems", GrowTabSupressed, 3)

        j = tabStartY
        t += 200
        j = j + 28

        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            If selectedSubTab = 108 Then
                TabCounter = 1
            Else
                TabCounter = 0
            End If
            IO_AddButton("Political", t, j, 185, "SUBTAB3", 108, TabCounter, "Political Stratagems", GrowTabSupressed, 3)
        End If
        j += 28

        If selectedSubTab = 111 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Faction", t, j, 185, "SUBTAB3", 111, TabCounter, "Faction Stratagems", GrowTabSupressed, 3)



        t = tabStartX
        j = tabStartY + 100

        Dim seven As Integer
        Dim overviewTable As StringListClass
        seven = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        overviewTable = game.Data.StringListObj(seven)
        overviewTable.Clear()

        overviewTable.AddCol(0, "Stratagem Name".ToUpper)
        overviewTable.AddCol(1, "Source".ToUpper)
        overviewTable.AddCol(2, "Needs".ToUpper)
        overviewTable.AddCol(3, "Cost".ToUpper)

        overviewTable.ColValueType(0) = NewEnums.LibVarValueType.Text
        overviewTable.ColValueType(1) = NewEnums.LibVarValueType.Text
        overviewTable.ColValueType(2) = NewEnums.LibVarValueType.Text
        overviewTable.ColValueType(3) = NewEnums.LibVarValueType.Number

        overviewTable.ColWidth(0) = 220
        overviewTable.ColWidth(1) = 180
        overviewTable.ColWidth(2) = 360
        overviewTable.ColWidth(3) = 40
        For i = 0 To stratagemList.Counter
            a = stratagemList.Id(i)
            If a = 2101 Then
                a = a
            End If

            If stratagemList.Data1(i) = selectedSubTab Or (selectedSubTab = 0 And stratagemList.Data1(i) > 0 And stratagemList.Data1(i) < 100) Or (stratagemList.Data2(i) = selectedSubTab And selectedSubTab <> 0) Then

                stratName = Game.Data.StringListObj(stragListref).GetData(0, a, 1)
                needsCondition = Game.Data.StringListObj(stragListref).GetData(0, a, 6)

                scopeType = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 7)))


                i4 = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 9)))
                i6 = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 11)))

                stratagemDesc = Game.Data.StringListObj(stragListref).GetData(0, a, 4)
                targetText = Game.Data.StringListObj(stragListref).GetData(0, a, 8)

                needsText = "-"
                If stratagemList.Data1(i) = 111 Then
                    teilerid = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 10)))
                    If teilerid > 0 Then
                        s = Game.Data.StringListObj(featListref).GetData(0, teilerid, 3)
                        s = s + " (" + Game.Data.StringListObj(featListref).GetData(0, teilerid, 5) + "-" + Game.Data.StringListObj(featListref).GetData(0, teilerid, 20) + ")"
                        needsText = s
                    Else
                        '-/- doesnt happen
                    End If
                ElseIf stratagemList.Data1(i) = 110 Then
                    teilerid = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 10)))
                    If teilerid > 0 Then
                        If i4 = 1 Then
                            needsText = "Very Rare"
                        End If
                        If i4 = 2 Then
                            needsText = "Rare"
                        End If
                        If i4 = 3 Then
                            needsText = "Uncommon"
                        End If
                        If i4 = 4 Then
                            needsText = "Common"
                        End If
                        needsText = needsText + " archeology finds"
                    Else
                        '-/- doesnt happen
                    End If
                ElseIf stratagemList.Data1(i) = 108 Then
                    teilerid = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 39)))

                    If teilerid > 0 Then
                        If teilerid = 1 Then
                            needsText = "[1] Common"
                        End If
                        If teilerid = 2 Then
                            needsText = "[2] Uncommon"
                        End If
                        If teilerid = 3 Then
                            needsText = "[3] Rare"
                        End If
                        If teilerid = 4 Then
                            needsText = "[4] Very Rare"
                        End If
                        If teilerid = 5 Then
                            needsText = "[5] Legendary"
                        End If
                    End If

                    teilerid = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 38)))
                    If teilerid > 0 Then
                        needsText = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(teilerid) + " - " + needsText
                    End If


                ElseIf needsCondition.Length > 2 Then
                    If InStr(needsCondition, "REGIMEFEAT.") > 0 Then
                        i2 = InStr(needsCondition, "REGIMEFEAT.")
                        i7 = InStr(needsCondition, ">")
                        If i2 > 0 And i7 > 0 Then
                            str = Mid(needsCondition, i2 + 11, i7 - (i2 + 11))
                            str = System.Text.RegularExpressions.Regex.Replace(str, "[^\d]", " ")
                            teilerid = CInt(Val(str))
                            If teilerid > 0 Then
                                s = Game.Data.StringListObj(featListref).GetData(0, teilerid, 3)
                                s = s + " (" + Game.Data.StringListObj(featListref).GetData(0, teilerid, 5) + "-" + Game.Data.StringListObj(featListref).GetData(0, teilerid, 20) + ")"
                                needsText = s
                            End If
                        End If
                    ElseIf stratagemList.Data1(i) = 109 And InStr(needsCondition, ".techLevel") > 0 Then
                        i2 = InStr(needsCondition, ".techLevel")
                        i7 = InStr(needsCondition, ";")
                        If i7 > 1 Then
                            If i7 < i2 Then
                                i7 = InStr(i2, needsCondition, ";")
                                If i7 > i2 Then
                                    needsText = Mid(needsCondition, i2 + 1, i7 - (i2 + 1))
                                Else
                                    needsText = Mid(needsCondition, i2 + 1)
                                End If
                            Else
                                needsText = Mid(needsCondition, i2 + 1, i7 - (i2 + 1))
                            End If
                        Else
                            needsText = Mid(needsCondition, i2 + 1)
                        End If
                    ElseIf stratagemList.Data1(i) = 109 And InStr(needsCondition, ".cultureLevel") > 0 Then
                        i2 = InStr(needsCondition, ".cultureLevel")
                        i7 = InStr(i2, needsCondition, ";")
                        If i7 > 1 Then
                            needsText = Mid(needsCondition, i2 + 1, i7 - (i2 + 1))
                        Else
                            needsText = Mid(needsCondition, i2 + 1)
                        End If
                    End If
                End If


                str = "Unknown"
                If stratagemList.Data1(i) = 1 Then
                    str = "Economic C."
                End If
                If stratagemList.Data1(i) = 2 Then
                    str = "Mil.Research C."
                End If
                If stratagemList.Data1(i) = 13 Then
                    str = "Model C."
                End If
                If stratagemList.Data1(i) = 14 Then
                    str = "Staff C."
                End If
                If stratagemList.Data1(i) = 18 Then
                    str = "Secret Service C."
                End If
                If stratagemList.Data1(i) = 30 Then
                    str = "Foreign Aff. C."
                End If
                If stratagemList.Data1(i) = 31 Then
                    str = "Interior C."
                End If
                If stratagemList.Data1(i) = 32 Then
                    str = "Supreme Com. C."
                End If
                If stratagemList.Data1(i) = 108 Then
                    str = "Political Packs"
                End If
                If stratagemList.Data1(i) = 109 Then
                    str = "Fate Packs"
                End If
                If stratagemList.Data1(i) = 110 Then
                    str = "Archeology"
                End If
                If stratagemList.Data1(i) = 111 Then
                    str = "Factions"
                End If


                If stratagemList.Data2(i) > 0 Then
                    str = str + "*"
                End If


                overviewTable.AddRowWithData(stratName, str, needsText, stratagemList.Weight(i).ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                If scopeType = 0 Then
                    targetText = "GLOBAL EFFECT STRATAGEM"
                End If
                If scopeType = 1 Then
                    targetText = "PLAY ON ANOTHER REGIME"
                End If
                If scopeType = 2 Then
                    targetText = "PLAY ON A ZONE"
                End If
                If scopeType = 3 Then
                    targetText = "PLAY ON A HQ"
                End If
                If scopeType = 4 Then
                    targetText = "PLAY ON A LEADER"
                End If
                If scopeType = 5 Then
                    targetText = "PLAY ON A UNIT"
                End If
                targetText = targetText + " "
                If i6 = 1 Then
                    targetText = targetText + "(Major Diplomatics)"
                End If
                If i6 = 2 Then
                    targetText = targetText + "(Minor Diplomatics)"
                End If
                If i6 = 3 Then
                    targetText = targetText + "(Covert Ops)"
                End If

                overviewTable.TempDesc(overviewTable.Length, 0) = targetText + ChrW(13) + ChrW(10) + stratagemDesc

            End If
        Next



        iempire = Game.ScreenHeight - 730
        If Game.EditObj.GuiDown = True Then
            iempire += 220
        End If
        If iempire < 200 Then
            iempire = 200
        End If
        j -= 10
        IO_AddTable(seven, 0, j, 820, iempire, 25)


    End Sub


    Sub ExecHardcodedStory_Secretary_ZoneOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim a As Integer
        Dim i As Integer
        Dim j As Integer
        Dim s As Integer
        Dim t As Integer
        Dim Depth As Integer
        Dim iempire As Integer
        Dim arrayempire As Integer
        Dim str As String
        Dim zoneLabel As String
        Dim s2 As String
        Dim selectedSubTab As Integer
        Dim i0 As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim zoneOwnerRegime As Integer
        Dim i5 As Integer
        Dim i6 As Integer
        Dim i7 As Integer
        Dim ABC As String = "SE_Data"
        Dim id_stratname As Integer
        Dim id_source As Integer
        Dim id_group As Integer
        Dim id_unit As Integer
        Dim id_needs As Integer
        Dim teilerid As Integer
        Dim arrayallrealms As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim iRegime As Integer
        Dim iRegimeRefinedId As Integer
        Dim stragListref As Integer
        Dim featListref As Integer
        Dim dynListRef As Integer
        Dim zoneListRef As Integer
        Dim locrefList As Integer
        Dim FeatureLeaderList As Integer
        Dim eventsList As Integer
        Dim ev_name As Integer
        Dim ev_act As Integer
        Dim ev_cost As Integer
        Dim ev_city As Integer
        Dim ev_intensity As Integer
        Dim ev_script As Integer
        Dim ev_target As Integer
        Dim addStringssize As Integer = 500
        Dim success As Boolean = False
        Dim rValue As Boolean

        iRegime = Game.Data.RegimeObj(Game.Data.Turn).id
        stragListref = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(ABC, 277, 0, 0))
        featListref = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(ABC, 387, 0, 0))
        zoneListRef = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(ABC, 123, 0, 0))
        locrefList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(ABC, 160, 0, 0))

        '--*--*--*--*--*--READ TAB
        selectedSubTab = 1
        selectedSubTab = CInt(Val(CheckUDSKey("SUBTAB4", "", 0, 0)))

        Dim subTabKnown As Boolean

        subTabKnown = False
        If selectedSubTab = 0 Then
            subTabKnown = True
        End If
        If subTabKnown = False Then
            selectedSubTab = 0
        End If

        '*- HEADER 

        str = "Zone Overview"

        IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        IO_AddTextAndReturnHeight(str, -3, 12, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)


        Dim ownedZones As SimpleList
        ownedZones = New SimpleList


        For i = 0 To Game.Data.StringListObj(zoneListRef).Length
            a = CInt(Val(Game.Data.StringListObj(zoneListRef).Data(i, 0)))
            zoneOwnerRegime = CInt(Val(Game.Data.StringListObj(zoneListRef).Data(i, 8)))
            If zoneOwnerRegime = iRegime Then
                ownedZones.Add(a, 1, 0, 0, 0, 0, 0, True, False)
            End If
        Next


        ownedZones.Sort()

        j = 40

        str = "There are " + (ownedZones.Counter + 1).ToString + " Zones in your control."
        IO_AddText(str, 0, j, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        j += 25


        t = 0

        Dim tabStartX As Integer
        Dim tabStartY As Integer


        tabStartX = t
        tabStartY = j

        Dim GrowTabSupressed As Integer
        Dim TabCounter As Integer
        Dim CorrespondingEventId As Integer
        GrowTabSupressed = 1
        CorrespondingEventId = CheckGetEventByLib("SE_Present", 902, 0, 0)
        Game.EditObj.UdsInsideTabOpenMode = True
        Game.EditObj.udsInsideTabOpenModeList = New SimpleList
        Game.EditObj.udsInsideTabOpenModeList.Add(GrowTabSupressed, 1, 0, 0, 0, 0, 0, True, False)

        If selectedSubTab = 0 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Core Data", t, j, 185, "SUBTAB4", 0, TabCounter, "Present Core Data on our Zones", GrowTabSupressed, 3)


        t = tabStartX
        j = tabStartY + 50


        Dim seven As Integer
        Dim overviewTable As StringListClass
        seven = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        overviewTable = game.Data.StringListObj(seven)
        overviewTable.Clear()

        success = False
        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            success = True
        End If

        overviewTable.AddCol(0, "Zone Name".ToUpper)
        overviewTable.AddCol(1, "Pop".ToUpper)
        overviewTable.AddCol(2, "Worker".ToUpper)
        overviewTable.AddCol(3, "Pop Hap.".ToUpper)
        overviewTable.AddCol(4, "Work.Hap.".ToUpper)
        overviewTable.AddCol(5, "Loyalty".ToUpper)
        overviewTable.AddCol(6, "CAS".ToUpper)
        If success = False Then
            overviewTable.AddCol(7, "Pop Hung.".ToUpper)
            overviewTable.AddCol(8, "Work.Hung.".ToUpper)
        Else
            overviewTable.AddCol(7, "P.hun".ToUpper)
            overviewTable.AddCol(8, "W.hun".ToUpper)
            overviewTable.AddCol(9, "Fief".ToUpper)
        End If


        overviewTable.ColValueType(0) = NewEnums.LibVarValueType.Text
        overviewTable.ColValueType(1) = NewEnums.LibVarValueType.Number
        overviewTable.ColValueType(2) = NewEnums.LibVarValueType.Number
        overviewTable.ColValueType(3) = NewEnums.LibVarValueType.Number
        overviewTable.ColValueType(4) = NewEnums.LibVarValueType.Number
        overviewTable.ColValueType(5) = NewEnums.LibVarValueType.Number
        overviewTable.ColValueType(6) = NewEnums.LibVarValueType.Number
        overviewTable.ColValueType(7) = NewEnums.LibVarValueType.Number
        overviewTable.ColValueType(8) = NewEnums.LibVarValueType.Number
        If success = True Then
            overviewTable.ColValueType(9) = NewEnums.LibVarValueType.Text
        End If


        overviewTable.ColWidth(0) = 160
        overviewTable.ColWidth(1) = 80
        overviewTable.ColWidth(2) = 80
        overviewTable.ColWidth(3) = 80
        overviewTable.ColWidth(4) = 80
        overviewTable.ColWidth(5) = 80
        overviewTable.ColWidth(6) = 80
        If success = False Then
            overviewTable.ColWidth(7) = 80
            overviewTable.ColWidth(8) = 80
        Else
            overviewTable.ColWidth(7) = 50
            overviewTable.ColWidth(8) = 50
            overviewTable.ColWidth(9) = 60
        End If

        Dim zone_z As String
        Dim replacementString2 As String
        Dim ev_indcit As Integer
        Dim dynastyName As String
        Dim iDynLeader As Integer

        dynListRef = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(ABC, 200, 0, 0))

        Dim zid As Integer
        Dim zonePopValue As Integer
        Dim zoneWorkerValue As Integer
        Dim zonePopHap As Integer
        Dim zoneWorkerHap As Integer
        Dim zoneLoyaltyValue As Integer
        Dim zoneCasValue As Integer
        Dim zonePopHunger As Integer
        Dim zoneWorkerHunger As Integer
        Dim dynastyId As Integer
        Dim capitalCityId As Integer
        Dim lidx As Integer

        For i = 0 To ownedZones.Counter
            a = ownedZones.Id(i)

            If ownedZones.Data1(i) = selectedSubTab Or (selectedSubTab = 0 And ownedZones.Data1(i) > 0 And ownedZones.Data1(i) < 100) Or (ownedZones.Data2(i) = selectedSubTab And selectedSubTab <> 0) Then

                'zone name
                zoneLabel = Game.Data.StringListObj(zoneListRef).GetData(0, a, 7)

                'pop
                zonePopValue = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "pop", 2))) * 100
                'worker
                zoneWorkerValue = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "worker", 2))) * 100
                'hapPop
                zonePopHap = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "popHapiness", 2)))
                'hapWork
                zoneWorkerHap = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "workerHapiness", 2)))
                'loyalty
                zoneLoyaltyValue = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "popLoyalty", 2)))
                'cas
                zoneCasValue = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "cas", 2)))

                zonePopHunger = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "popHunger", 2)))
                zoneWorkerHunger = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "workerHunger", 2)))


                dynastyName = ""

                'capital city
                capitalCityId = CInt(Val(Game.Data.StringListObj(zoneListRef).GetData(0, a, 6)))
                ev_indcit = -1
                If capitalCityId > 0 Then
                    ev_indcit = game.HandyFunctionsObj.GetLocationByID(capitalCityId)
                End If

                If success = False Then
                    overviewTable.AddRowWithData(zoneLabel, zonePopValue.ToString, zoneWorkerValue.ToString, zonePopHap.ToString, zoneWorkerHap.ToString, zoneLoyaltyValue.ToString, zoneCasValue.ToString, zonePopHunger.ToString, zoneWorkerHunger.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                Else
                    'dynname
                    dynastyId = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "dynasty", 2)))
                    If dynastyId > 0 Then
                        dynastyName = Game.Data.StringListObj(dynListRef).GetData(0, dynastyId, 10)
                    Else
                        dynastyName = "none"
                    End If

                    overviewTable.AddRowWithData(zoneLabel, zonePopValue.ToString, zoneWorkerValue.ToString, zonePopHap.ToString, zoneWorkerHap.ToString, zoneLoyaltyValue.ToString, zoneCasValue.ToString, zonePopHunger.ToString, zoneWorkerHunger.ToString, dynastyName, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

                If ev_indcit > -1 Then
                    overviewTable.TempDesc(overviewTable.Length, 0) = "Click to go to Zone#HARDXY#" + game.Data.LocObj(ev_indcit).X.ToString + "#" + game.Data.LocObj(ev_indcit).Y.ToString + "#1"
                Else
                    overviewTable.TempDesc(overviewTable.Length, 0) = "Zone has no City"
                End If

            End If

        Next

        iempire = Game.ScreenHeight - 730
        If Game.EditObj.GuiDown = True Then
            iempire += 220
        End If
        If iempire < 200 Then
            iempire = 200
        End If
        j -= 10
        IO_AddTable(seven, 0, j, 820, iempire, 25)


    End Sub

End Class
