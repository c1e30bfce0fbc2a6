' Queues story cinematics on the first round and measures hop distances between map zones.
' RunHardcodedEarlyCinematics finds the highest level already present in the nemesis string list.
' It seeds a Random with the game ID so the three plot picks repeat for the same game. It then
' either runs three customization passes or queues a fixed cinematic series at the levels just
' above that highest level. Helper_GetZoneDistance runs a breadth-first search over the zone rows
' of an "SE_Data" string list, one ring of neighbours per pass.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Partial Public Class EventRelatedClass
    Public Sub RunHardcodedEarlyCinematics()
        '==============================
        'This sub adds pre-determinted cinematics at turn 1, regardless of the level of the story level
        '==============================
        Dim CustomSEST As Integer
        Dim NemStringlistID, CustomEventSEStringList As Integer
        Dim FinalLevel As Integer
        Dim plot1, plot2, plot3 As Integer
        Dim tmpRandy, i As Integer
        Dim seq As Random

        ' The nemesis string list is located through rule variable 971.
        NemStringlistID = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))
        CustomEventSEStringList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0))
        ' A value of 1 selects the customization path. Anything else, including text that Val
        ' turns into 0, selects the fixed cinematic list.
        CustomSEST = Val(game.Data.StringListObj(CustomEventSEStringList).GetData(0, 43, 2)) '43 - Estimated Duration
        FinalLevel = game.Data.StringListObj(NemStringlistID).GetHighestValue(0, False)
        ' Assigning the Double quotient to an Integer rounds to nearest, with halves going to
        ' even: 47 gives 4.7 and then 5, while 45 gives 4.5 and then 4.
        FinalLevel = FinalLevel / 10
        If FinalLevel < 0 Then
            FinalLevel = 0
        End If

        ' Seeding with GameID makes plot1..plot3 the same on every call within one game. Each
        ' value falls in 0..99, so the test "< 50" splits the two branches evenly.
        seq = New Random(game.Data.GameID)
        plot1 = seq.Next(0, 100)
        plot2 = seq.Next(0, 100)
        plot3 = seq.Next(0, 100)

        If game.Data.Round = 1 Then
            If CustomSEST = 1 Then
                ' Each pass clears unused story data, sets TempVar(0) only for the arc matching i,
                ' and stores a CHOICE of 1 to 3 (the upper bound 4 is exclusive) before running
                ' the turn-1 customization.
                For i = 1 To 3
                    IO_AddClear() 'clear in story SE if there is any that has not been used.
                    If plot1 < 50 Then
                        If i = 1 Then
                            'current: Positive
                            game.Data.TempVar(0) = 110
                            tmpRandy = DrawMod.RandyNumber.Next(1, 4)
                            SetUDSKey("CHOICE", tmpRandy)
                        End If
                    Else
                        If i = 1 Then
                            'current: New Era
                            game.Data.TempVar(0) = 120
                            tmpRandy = DrawMod.RandyNumber.Next(1, 4)
                            SetUDSKey("CHOICE", tmpRandy)
                        End If
                    End If

                    If plot2 < 50 Then
                        If i = 2 Then
                            'current: Negative
                            game.Data.TempVar(0) = 130
                            tmpRandy = DrawMod.RandyNumber.Next(1, 4)
                            SetUDSKey("CHOICE", tmpRandy)
                        End If
                    Else
                        If i = 2 Then
                            'current: Religion
                            game.Data.TempVar(0) = 140
                            tmpRandy = DrawMod.RandyNumber.Next(1, 4)
                            SetUDSKey("CHOICE", tmpRandy)
                        End If
                    End If

                    If plot3 < 50 Then
                        If i = 3 Then
                            'current: War
                            game.Data.TempVar(0) = 150
                            tmpRandy = DrawMod.RandyNumber.Next(1, 4)
                            SetUDSKey("CHOICE", tmpRandy)
                        End If
                    Else
                        If i = 3 Then
                            'current: Neutral - Market boom
                            game.Data.TempVar(0) = 160
                            tmpRandy = DrawMod.RandyNumber.Next(1, 4)
                            SetUDSKey("CHOICE", tmpRandy)
                        End If
                    End If
                    Hardcoded_Customization_Turn1(0)
                Next

                FinalLevel += 1
                ' The same cinematic is queued first on the other path, one level above the
                ' existing highest level.
                Call Helper_AddCinematic(FinalLevel, "592", "10", "", "shadow/complex1/custom9.jpg", 16, -1, Nothing, -1, -1, "", "")
            Else
                ' This path queues five cinematics at consecutive levels. For example, a
                ' FinalLevel of 5 gives levels 6 to 10, and the codes "110" to "160" match the
                ' TempVar(0) arcs used above.
                FinalLevel += 1
                Call Helper_AddCinematic(FinalLevel, "592", "10", "", "shadow/complex1/custom9.jpg", 16, -1, Nothing, -1, -1, "", "")

                FinalLevel += 1
                Call Helper_AddCinematic(FinalLevel, "575", "10", "", "shadow/complex1/custom1.jpg", 12, -1, Nothing, -1, -1, "", "")
                If plot1 < 50 Then
                    FinalLevel += 1
                    Call Helper_AddCinematic(FinalLevel, "575", "110", "", "shadow/complex1/custom2.jpg", 12, -1, Nothing, -1, -1, "", "")
                Else
                    FinalLevel += 1
                    Call Helper_AddCinematic(FinalLevel, "575", "120", "", "shadow/complex1/custom3.jpg", 12, -1, Nothing, -1, -1, "", "")
                End If

                If plot2 < 50 Then
                    FinalLevel += 1
                    Call Helper_AddCinematic(FinalLevel, "575", "130", "", "shadow/complex1/custom4.jpg", 12, -1, Nothing, -1, -1, "", "")
                Else
                    FinalLevel += 1
                    Call Helper_AddCinematic(FinalLevel, "575", "140", "", "shadow/complex1/custom5.jpg", 12, -1, Nothing, -1, -1, "", "")
                End If

                If plot3 < 50 Then
                    FinalLevel += 1
                    Call Helper_AddCinematic(FinalLevel, "575", "150", "", "shadow/complex1/custom6.jpg", 12, -1, Nothing, -1, -1, "", "")
                Else
                    FinalLevel += 1
                    Call Helper_AddCinematic(FinalLevel, "575", "160", "", "shadow/complex1/custom7.jpg", 12, -1, Nothing, -1, -1, "", "")
                End If
            End If
        End If
    End Sub
    Public Sub RunHardcodedComplexStories_Nemesis()
        'extra story based on a multi-arc plot...
        'need to do this carefully so everything works well...

        Dim CustomEventStringList As String
        Dim NemID As Integer

        CustomEventStringList = "SE_Data"
        ' The regime at index Turn is read, and its ID is kept only in this local.
        NemID = game.Data.RegimeObj(game.Data.Turn).ID

    End Sub

    Public Function Helper_GetZoneDistance(ByVal zone1id As Integer, ByVal zone2id As Integer, ByVal allowSea As Boolean) As Integer
        Dim i, j As Integer
        Dim mostDistantZoneRange As Integer
        Dim mostDistantZoneID As Integer
        Dim searchComplete As Boolean
        Dim tempC As Integer
        Dim zoneStringList As String
        Dim landFlag As Integer
        Dim regimeSlots As Integer
        Dim neighbourDetailsArray As Integer()
        Dim distanceList As Integer()
        Dim neighbourSlots As SimpleList

        ' 9999 is the result when zone2id is never reached.
        Helper_GetZoneDistance = 9999
        zoneStringList = "SE_Data"
        ' Despite its name, this holds the index of the zone table. In each row, column 0 is a
        ' zone ID and column 1 is a land flag.
        mostDistantZoneID = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(zoneStringList, 123, 0, 0))
        regimeSlots = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(zoneStringList, 157, 0, 0))

        ' Identical zones return 0 before any list is read.
        If zone1id = zone2id Then
            Return 0
        End If

        mostDistantZoneRange = game.Data.StringListObj(mostDistantZoneID).GetHighestValue(0, False)
        ' The arrays are sized by the highest zone ID, so zone IDs index them directly. An ID
        ' above that maximum would be out of range.
        ReDim distanceList(mostDistantZoneRange)


        For i = 0 To mostDistantZoneRange
            distanceList(i) = 9999
        Next
        ' Holds the ring in which each zone was first reached, with 0 meaning unvisited. The start
        ' zone is ring 1.
        ReDim neighbourDetailsArray(mostDistantZoneRange)

        neighbourDetailsArray(zone1id) = 1
        distanceList(zone1id) = 0
        j = 0
        searchComplete = True
        ' Pass j expands every zone in ring j and repeats while a new zone was found.
        Do While searchComplete = True
            searchComplete = False
            j += 1

            For i = 0 To game.Data.StringListObj(mostDistantZoneID).Length
                tempC = Val(game.Data.StringListObj(mostDistantZoneID).Data(i, 0))
                landFlag = Val(game.Data.StringListObj(mostDistantZoneID).Data(i, 1))
                ' Only land zones pass the search on unless allowSea is set. Sea zones can still
                ' receive a distance but are not expanded further.
                If neighbourDetailsArray(tempC) = j And (landFlag = 1 Or allowSea = True) Then
                    Dim tempInt As Integer
                    neighbourSlots = helper_GetZoneNeighbourSlots(tempC)
                    For tempInt = 0 To neighbourSlots.Counter
                        Dim zoneToCheckID As Integer
                        ' Neighbour slots are row indices into the same table, mapped to zone IDs
                        ' through column 0.
                        zoneToCheckID = Val(game.Data.StringListObj(mostDistantZoneID).Data(neighbourSlots.Id(tempInt), 0))
                        ' The first visit fixes the distance. For example, if the start zone 7 has
                        ' neighbours 3 and 9, those get ring 2 and distance 1, and their unvisited
                        ' neighbours get distance 2.
                        If neighbourDetailsArray(zoneToCheckID) = 0 And distanceList(zoneToCheckID) > distanceList(tempC) Then
                            neighbourDetailsArray(zoneToCheckID) = j + 1
                            distanceList(zoneToCheckID) = distanceList(tempC) + 1
                            searchComplete = True
                        End If
                    Next
                End If
            Next

            ' The search stops after 100 passes, so zones farther away keep 9999.
            If j > 99 Then
                searchComplete = False
            End If
        Loop
        Helper_GetZoneDistance = distanceList(zone2id)

    End Function

End Class
