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
        Dim str2 As String
        Dim str3 As String
        Dim s1 As String
        Dim s2 As String
        Dim s4 As String
        Dim a1 As Integer
        Dim i0 As Integer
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
        a1 = 1
        a1 = CInt(Val(CheckUDSKey("SUBTAB3", "", 0, 0)))

        Dim exists3 As Boolean

        exists3 = False
        If a1 = 0 Then
            exists3 = True
        End If
        If a1 = 1 Then
            exists3 = True
        End If
        If a1 = 14 Then
            exists3 = True
        End If
        If a1 = 33 Then
            exists3 = True
        End If
        If a1 = 18 Then
            exists3 = True
        End If
        If a1 = 30 Then
            exists3 = True
        End If
        If a1 = 31 Then
            exists3 = True
        End If
        If a1 = 32 Then
            exists3 = True
        End If
        If a1 = 108 Then
            exists3 = True
        End If
        If a1 = 109 Then
            exists3 = True
        End If
        If a1 = 110 Then
            exists3 = True
        End If
        If a1 = 111 Then
            exists3 = True
        End If
        If exists3 = False Then
            a1 = 0
        End If


        '*- HEADER 

        str = "Stratagem Encyclopedia"

        IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        IO_AddTextAndReturnHeight(str, -3, 12, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)


        Dim slist1 As SimpleList
        slist1 = New SimpleList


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
                slist1.Add(a, i2, i7, teilerid, 0, 0, 0, True, False)
            Else
                i7 = i7
            End If

        Next


        slist1.Sort()

        j = 40

        str = "There are " + (slist1.Counter + 1).ToString + " Stratagems in this Encyclopedia."
        IO_AddText(str, 0, j, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        j += 30


        t = 0

        Dim t0 As Integer
        Dim t1 As Integer


        t0 = t
        t1 = j

        Dim GrowTabSupressed As Integer
        Dim TabCounter As Integer
        Dim CorrespondingEventId As Integer
        GrowTabSupressed = 1
        CorrespondingEventId = CheckGetEventByLib("SE_Present", 901, 0, 0)
        Game.EditObj.UdsInsideTabOpenMode = True
        Game.EditObj.udsInsideTabOpenModeList = New SimpleList
        Game.EditObj.udsInsideTabOpenModeList.Add(GrowTabSupressed, 1, 0, 0, 0, 0, 0, True, False)

        If a1 = 1 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Economic C.", t, j, 185, "SUBTAB3", 1, TabCounter, "Economic Council", GrowTabSupressed, 3)
        j += 28

        If a1 = 31 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Interior C.", t, j, 185, "SUBTAB3", 31, TabCounter, "Interior Council", GrowTabSupressed, 3)
        j += 28

        If a1 = 0 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("All Councils", t, j, 185, "SUBTAB3", 0, TabCounter, "All Councils", GrowTabSupressed, 3)

        j = t1
        t += 200

        If a1 = 32 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Supreme Com. C.", t, j, 185, "SUBTAB3", 32, TabCounter, "Supreme Command Council", GrowTabSupressed, 3)
        j += 28

        If a1 = 14 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Staff C.", t, j, 185, "SUBTAB3", 14, TabCounter, "Staff Council", GrowTabSupressed, 3)
        j += 28


        If a1 = 109 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Fate", t, j, 185, "SUBTAB3", 109, TabCounter, "Fate Stratagems", GrowTabSupressed, 3)

        j = t1
        t += 200

        If a1 = 18 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Secret Service C.", t, j, 185, "SUBTAB3", 18, TabCounter, "Secret Service Council", GrowTabSupressed, 3)
        j += 28

        If a1 = 30 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Foreign Aff. C.", t, j, 185, "SUBTAB3", 30, TabCounter, "Foreign Affairs Council", GrowTabSupressed, 3)
        j += 28

        If a1 = 110 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Artifacts", t, j, 185, "SUBTAB3", 110, TabCounter, "Archeological Artifact Stratagems", GrowTabSupressed, 3)

        j = t1
        t += 200
        j = j + 28

        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            If a1 = 108 Then
                TabCounter = 1
            Else
                TabCounter = 0
            End If
            IO_AddButton("Political", t, j, 185, "SUBTAB3", 108, TabCounter, "Political Stratagems", GrowTabSupressed, 3)
        End If
        j += 28

        If a1 = 111 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Faction", t, j, 185, "SUBTAB3", 111, TabCounter, "Faction Stratagems", GrowTabSupressed, 3)



        t = t0
        j = t1 + 100

        Dim seven As Integer
        Dim lb1 As StringListClass
        seven = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        lb1 = game.Data.StringListObj(seven)
        lb1.Clear()

        lb1.AddCol(0, "Stratagem Name".ToUpper)
        lb1.AddCol(1, "Source".ToUpper)
        lb1.AddCol(2, "Needs".ToUpper)
        lb1.AddCol(3, "Cost".ToUpper)

        lb1.ColValueType(0) = NewEnums.LibVarValueType.Text
        lb1.ColValueType(1) = NewEnums.LibVarValueType.Text
        lb1.ColValueType(2) = NewEnums.LibVarValueType.Text
        lb1.ColValueType(3) = NewEnums.LibVarValueType.Number

        lb1.ColWidth(0) = 220
        lb1.ColWidth(1) = 180
        lb1.ColWidth(2) = 360
        lb1.ColWidth(3) = 40
        For i = 0 To slist1.Counter
            a = slist1.Id(i)
            If a = 2101 Then
                a = a
            End If

            If slist1.Data1(i) = a1 Or (a1 = 0 And slist1.Data1(i) > 0 And slist1.Data1(i) < 100) Or (slist1.Data2(i) = a1 And a1 <> 0) Then

                s1 = Game.Data.StringListObj(stragListref).GetData(0, a, 1)
                s4 = Game.Data.StringListObj(stragListref).GetData(0, a, 6)

                i0 = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 7)))


                i4 = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 9)))
                i6 = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 11)))

                str3 = Game.Data.StringListObj(stragListref).GetData(0, a, 4)
                str2 = Game.Data.StringListObj(stragListref).GetData(0, a, 8)

                s2 = "-"
                If slist1.Data1(i) = 111 Then
                    teilerid = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 10)))
                    If teilerid > 0 Then
                        s = Game.Data.StringListObj(featListref).GetData(0, teilerid, 3)
                        s = s + " (" + Game.Data.StringListObj(featListref).GetData(0, teilerid, 5) + "-" + Game.Data.StringListObj(featListref).GetData(0, teilerid, 20) + ")"
                        s2 = s
                    Else
                        '-/- doesnt happen
                    End If
                ElseIf slist1.Data1(i) = 110 Then
                    teilerid = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 10)))
                    If teilerid > 0 Then
                        If i4 = 1 Then
                            s2 = "Very Rare"
                        End If
                        If i4 = 2 Then
                            s2 = "Rare"
                        End If
                        If i4 = 3 Then
                            s2 = "Uncommon"
                        End If
                        If i4 = 4 Then
                            s2 = "Common"
                        End If
                        s2 = s2 + " archeology finds"
                    Else
                        '-/- doesnt happen
                    End If
                ElseIf slist1.Data1(i) = 108 Then
                    teilerid = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 39)))

                    If teilerid > 0 Then
                        If teilerid = 1 Then
                            s2 = "[1] Common"
                        End If
                        If teilerid = 2 Then
                            s2 = "[2] Uncommon"
                        End If
                        If teilerid = 3 Then
                            s2 = "[3] Rare"
                        End If
                        If teilerid = 4 Then
                            s2 = "[4] Very Rare"
                        End If
                        If teilerid = 5 Then
                            s2 = "[5] Legendary"
                        End If
                    End If

                    teilerid = CInt(Val(Game.Data.StringListObj(stragListref).GetData(0, a, 38)))
                    If teilerid > 0 Then
                        s2 = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(teilerid) + " - " + s2
                    End If


                ElseIf s4.Length > 2 Then
                    If InStr(s4, "REGIMEFEAT.") > 0 Then
                        i2 = InStr(s4, "REGIMEFEAT.")
                        i7 = InStr(s4, ">")
                        If i2 > 0 And i7 > 0 Then
                            str = Mid(s4, i2 + 11, i7 - (i2 + 11))
                            str = System.Text.RegularExpressions.Regex.Replace(str, "[^\d]", " ")
                            teilerid = CInt(Val(str))
                            If teilerid > 0 Then
                                s = Game.Data.StringListObj(featListref).GetData(0, teilerid, 3)
                                s = s + " (" + Game.Data.StringListObj(featListref).GetData(0, teilerid, 5) + "-" + Game.Data.StringListObj(featListref).GetData(0, teilerid, 20) + ")"
                                s2 = s
                            End If
                        End If
                    ElseIf slist1.Data1(i) = 109 And InStr(s4, ".techLevel") > 0 Then
                        i2 = InStr(s4, ".techLevel")
                        i7 = InStr(s4, ";")
                        If i7 > 1 Then
                            If i7 < i2 Then
                                i7 = InStr(i2, s4, ";")
                                If i7 > i2 Then
                                    s2 = Mid(s4, i2 + 1, i7 - (i2 + 1))
                                Else
                                    s2 = Mid(s4, i2 + 1)
                                End If
                            Else
                                s2 = Mid(s4, i2 + 1, i7 - (i2 + 1))
                            End If
                        Else
                            s2 = Mid(s4, i2 + 1)
                        End If
                    ElseIf slist1.Data1(i) = 109 And InStr(s4, ".cultureLevel") > 0 Then
                        i2 = InStr(s4, ".cultureLevel")
                        i7 = InStr(i2, s4, ";")
                        If i7 > 1 Then
                            s2 = Mid(s4, i2 + 1, i7 - (i2 + 1))
                        Else
                            s2 = Mid(s4, i2 + 1)
                        End If
                    End If
                End If


                str = "Unknown"
                If slist1.Data1(i) = 1 Then
                    str = "Economic C."
                End If
                If slist1.Data1(i) = 2 Then
                    str = "Mil.Research C."
                End If
                If slist1.Data1(i) = 13 Then
                    str = "Model C."
                End If
                If slist1.Data1(i) = 14 Then
                    str = "Staff C."
                End If
                If slist1.Data1(i) = 18 Then
                    str = "Secret Service C."
                End If
                If slist1.Data1(i) = 30 Then
                    str = "Foreign Aff. C."
                End If
                If slist1.Data1(i) = 31 Then
                    str = "Interior C."
                End If
                If slist1.Data1(i) = 32 Then
                    str = "Supreme Com. C."
                End If
                If slist1.Data1(i) = 108 Then
                    str = "Political Packs"
                End If
                If slist1.Data1(i) = 109 Then
                    str = "Fate Packs"
                End If
                If slist1.Data1(i) = 110 Then
                    str = "Archeology"
                End If
                If slist1.Data1(i) = 111 Then
                    str = "Factions"
                End If


                If slist1.Data2(i) > 0 Then
                    str = str + "*"
                End If


                lb1.AddRowWithData(s1, str, s2, slist1.Weight(i).ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                If i0 = 0 Then
                    str2 = "GLOBAL EFFECT STRATAGEM"
                End If
                If i0 = 1 Then
                    str2 = "PLAY ON ANOTHER REGIME"
                End If
                If i0 = 2 Then
                    str2 = "PLAY ON A ZONE"
                End If
                If i0 = 3 Then
                    str2 = "PLAY ON A HQ"
                End If
                If i0 = 4 Then
                    str2 = "PLAY ON A LEADER"
                End If
                If i0 = 5 Then
                    str2 = "PLAY ON A UNIT"
                End If
                str2 = str2 + " "
                If i6 = 1 Then
                    str2 = str2 + "(Major Diplomatics)"
                End If
                If i6 = 2 Then
                    str2 = str2 + "(Minor Diplomatics)"
                End If
                If i6 = 3 Then
                    str2 = str2 + "(Covert Ops)"
                End If

                lb1.TempDesc(lb1.Length, 0) = str2 + ChrW(13) + ChrW(10) + str3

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
        Dim s1 As String
        Dim s2 As String
        Dim a1 As Integer
        Dim i0 As Integer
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
        a1 = 1
        a1 = CInt(Val(CheckUDSKey("SUBTAB4", "", 0, 0)))

        Dim exists3 As Boolean

        exists3 = False
        If a1 = 0 Then
            exists3 = True
        End If
        If exists3 = False Then
            a1 = 0
        End If

        '*- HEADER 

        str = "Zone Overview"

        IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        IO_AddTextAndReturnHeight(str, -3, 12, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)


        Dim slist1 As SimpleList
        slist1 = New SimpleList


        For i = 0 To Game.Data.StringListObj(zoneListRef).Length
            a = CInt(Val(Game.Data.StringListObj(zoneListRef).Data(i, 0)))
            i4 = CInt(Val(Game.Data.StringListObj(zoneListRef).Data(i, 8)))
            If i4 = iRegime Then
                slist1.Add(a, 1, 0, 0, 0, 0, 0, True, False)
            End If
        Next


        slist1.Sort()

        j = 40

        str = "There are " + (slist1.Counter + 1).ToString + " Zones in your control."
        IO_AddText(str, 0, j, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        j += 25


        t = 0

        Dim t0 As Integer
        Dim t1 As Integer


        t0 = t
        t1 = j

        Dim GrowTabSupressed As Integer
        Dim TabCounter As Integer
        Dim CorrespondingEventId As Integer
        GrowTabSupressed = 1
        CorrespondingEventId = CheckGetEventByLib("SE_Present", 902, 0, 0)
        Game.EditObj.UdsInsideTabOpenMode = True
        Game.EditObj.udsInsideTabOpenModeList = New SimpleList
        Game.EditObj.udsInsideTabOpenModeList.Add(GrowTabSupressed, 1, 0, 0, 0, 0, 0, True, False)

        If a1 = 0 Then
            TabCounter = 1
        Else
            TabCounter = 0
        End If
        IO_AddButton("Core Data", t, j, 185, "SUBTAB4", 0, TabCounter, "Present Core Data on our Zones", GrowTabSupressed, 3)


        t = t0
        j = t1 + 50


        Dim seven As Integer
        Dim lb1 As StringListClass
        seven = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        lb1 = game.Data.StringListObj(seven)
        lb1.Clear()

        success = False
        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            success = True
        End If

        lb1.AddCol(0, "Zone Name".ToUpper)
        lb1.AddCol(1, "Pop".ToUpper)
        lb1.AddCol(2, "Worker".ToUpper)
        lb1.AddCol(3, "Pop Hap.".ToUpper)
        lb1.AddCol(4, "Work.Hap.".ToUpper)
        lb1.AddCol(5, "Loyalty".ToUpper)
        lb1.AddCol(6, "CAS".ToUpper)
        If success = False Then
            lb1.AddCol(7, "Pop Hung.".ToUpper)
            lb1.AddCol(8, "Work.Hung.".ToUpper)
        Else
            lb1.AddCol(7, "P.hun".ToUpper)
            lb1.AddCol(8, "W.hun".ToUpper)
            lb1.AddCol(9, "Fief".ToUpper)
        End If


        lb1.ColValueType(0) = NewEnums.LibVarValueType.Text
        lb1.ColValueType(1) = NewEnums.LibVarValueType.Number
        lb1.ColValueType(2) = NewEnums.LibVarValueType.Number
        lb1.ColValueType(3) = NewEnums.LibVarValueType.Number
        lb1.ColValueType(4) = NewEnums.LibVarValueType.Number
        lb1.ColValueType(5) = NewEnums.LibVarValueType.Number
        lb1.ColValueType(6) = NewEnums.LibVarValueType.Number
        lb1.ColValueType(7) = NewEnums.LibVarValueType.Number
        lb1.ColValueType(8) = NewEnums.LibVarValueType.Number
        If success = True Then
            lb1.ColValueType(9) = NewEnums.LibVarValueType.Text
        End If


        lb1.ColWidth(0) = 160
        lb1.ColWidth(1) = 80
        lb1.ColWidth(2) = 80
        lb1.ColWidth(3) = 80
        lb1.ColWidth(4) = 80
        lb1.ColWidth(5) = 80
        lb1.ColWidth(6) = 80
        If success = False Then
            lb1.ColWidth(7) = 80
            lb1.ColWidth(8) = 80
        Else
            lb1.ColWidth(7) = 50
            lb1.ColWidth(8) = 50
            lb1.ColWidth(9) = 60
        End If

        Dim zone_z As String
        Dim replacementString2 As String
        Dim ev_indcit As Integer
        Dim s3 As String
        Dim iDynLeader As Integer

        dynListRef = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(ABC, 200, 0, 0))

        Dim zid As Integer
        Dim z1 As Integer
        Dim z2 As Integer
        Dim z3 As Integer
        Dim z4 As Integer
        Dim z5 As Integer
        Dim z6 As Integer
        Dim z7 As Integer
        Dim z8 As Integer
        Dim z9 As Integer
        Dim z10 As Integer
        Dim lidx As Integer

        For i = 0 To slist1.Counter
            a = slist1.Id(i)

            If slist1.Data1(i) = a1 Or (a1 = 0 And slist1.Data1(i) > 0 And slist1.Data1(i) < 100) Or (slist1.Data2(i) = a1 And a1 <> 0) Then

                'zone name
                s1 = Game.Data.StringListObj(zoneListRef).GetData(0, a, 7)

                'pop
                z1 = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "pop", 2))) * 100
                'worker
                z2 = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "worker", 2))) * 100
                'hapPop
                z3 = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "popHapiness", 2)))
                'hapWork
                z4 = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "workerHapiness", 2)))
                'loyalty
                z5 = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "popLoyalty", 2)))
                'cas
                z6 = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "cas", 2)))

                z7 = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "popHunger", 2)))
                z8 = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "workerHunger", 2)))


                s3 = ""

                'capital city
                z10 = CInt(Val(Game.Data.StringListObj(zoneListRef).GetData(0, a, 6)))
                ev_indcit = -1
                If z10 > 0 Then
                    ev_indcit = game.HandyFunctionsObj.GetLocationByID(z10)
                End If

                If success = False Then
                    lb1.AddRowWithData(s1, z1.ToString, z2.ToString, z3.ToString, z4.ToString, z5.ToString, z6.ToString, z7.ToString, z8.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                Else
                    'dynname
                    z9 = CInt(Val(Game.Data.StringListObj(locrefList).GetData2(0, a, 1, "dynasty", 2)))
                    If z9 > 0 Then
                        s3 = Game.Data.StringListObj(dynListRef).GetData(0, z9, 10)
                    Else
                        s3 = "none"
                    End If

                    lb1.AddRowWithData(s1, z1.ToString, z2.ToString, z3.ToString, z4.ToString, z5.ToString, z6.ToString, z7.ToString, z8.ToString, s3, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

                If ev_indcit > -1 Then
                    lb1.TempDesc(lb1.Length, 0) = "Click to go to Zone#HARDXY#" + game.Data.LocObj(ev_indcit).X.ToString + "#" + game.Data.LocObj(ev_indcit).Y.ToString + "#1"
                Else
                    lb1.TempDesc(lb1.Length, 0) = "Zone has no City"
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
