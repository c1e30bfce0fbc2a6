' Randomly chooses target markers for the AI from grids and marker lists held on the partial
' class. GetRandomAttackMarkers turns a candidate list into a weighted lottery by adding each
' active entry several times, based on supply distance or bottleneck value. It then draws one copy
' and returns the Ids of every entry in the drawn window that shares its (Data3, Data4) pair.
' GetRandomBottleneckMarkers keeps entries whose bottleneck value beats a random cutoff and
' weights them by MoveMatrix value divided by bottleneck value. ReturnShockAndAweMarker draws one
' MarkerList marker that both ArtMarkerList and AirMarkerList cover, then returns the index of a
' reachable entry in the given list that shares its target. All three functions read MoveMatrix
' for the slot or unit passed in.
Imports irrKlang.NET4
Imports System.Web
Imports System.Net.Http

Imports System.Math

Partial Public Class NewAIClass


    ''' <summary>
    ''' Returns a list whose entries carry only an Id with weight 1, and the same Id may appear more
    ''' than once. The list is empty when MoveMatrixUnit gives -1 for the slot or when no entry of
    ''' tlist qualifies. AverageSupplyPercentage is only compared against thresholds to decide how
    ''' many copies each candidate gets.
    ''' </summary>
    Function GetRandomAttackMarkers(ByVal movematrixnr As Integer, ByVal tlist As SimpleList, ByVal AverageSupplyPercentage As Integer) As SimpleList
        Dim ei As Integer
        Dim r As Integer
        Dim tunr As Integer
        Dim tlist3 As SimpleList

        ' tunr serves only as a guard: -1 means the slot has no unit, and the still-empty result
        ' is returned at once.
        tunr = MoveMatrixUnit(movematrixnr)

        ' The function's own result is used as a scratch list for the weighted copies, while
        ' tlist3 collects the final output that replaces it at the end.
        GetRandomAttackMarkers = New SimpleList
        tlist3 = New SimpleList

        If tunr = -1 Then
            Exit Function
        End If


        ' Counter is the last index, so 0 To Counter visits every entry, and an empty list
        ' (Counter -1) skips the loop.
        For ei = 0 To tlist.Counter
            ' Entries whose Weight is not 1, or whose Data3 is -1 or lower, are dropped entirely
            ' and can never be drawn.
            If tlist.Weight(ei) = 1 And tlist.Data3(ei) > -1 Then
                ' The ElseIf chain is tested top to bottom and only the first match adds copies.
                ' With supply below STRATEGY_MOVEDIVIDER, targets at distance 1, 2 and 3 get 20, 5
                ' and 3 copies. Below 35, distance 1 and 2 get 9 and 2 copies, and below
                ' STRATEGY_MINIMUMEPATURN, distance 1 gets 5. Bottleneck above 35, above
                ' STRATEGY_MOVEDIVIDER and above 5 gives 16, 7 and 2 copies, and anything else
                ' gets 1.
                If AverageSupplyPercentage < STRATEGY_MOVEDIVIDER And DistanceFromSuppliedHex(tlist.Data3(ei), tlist.Data4(ei)) <= 1 Then
                    ' Each copy stores the source index ei, the MoveMatrix value at (Data1, Data2)
                    ' as weight, and the four data fields unchanged. Identical copies only raise
                    ' the chance that this entry is the one drawn later.
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                ElseIf AverageSupplyPercentage < STRATEGY_MOVEDIVIDER And DistanceFromSuppliedHex(tlist.Data3(ei), tlist.Data4(ei)) <= 2 Then
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                ElseIf AverageSupplyPercentage < STRATEGY_MOVEDIVIDER And DistanceFromSuppliedHex(tlist.Data3(ei), tlist.Data4(ei)) <= 3 Then
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                ElseIf AverageSupplyPercentage < 35 And DistanceFromSuppliedHex(tlist.Data3(ei), tlist.Data4(ei)) <= 1 Then
                    ' This tier is reached only when none of the STRATEGY_MOVEDIVIDER tiers
                    ' matched, for example when the supply figure is not below
                    ' STRATEGY_MOVEDIVIDER or the target lies more than three away from a supplied
                    ' hex.
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                ElseIf AverageSupplyPercentage < 35 And DistanceFromSuppliedHex(tlist.Data3(ei), tlist.Data4(ei)) <= 2 Then
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                ElseIf AverageSupplyPercentage < STRATEGY_MINIMUMEPATURN And DistanceFromSuppliedHex(tlist.Data3(ei), tlist.Data4(ei)) <= 1 Then
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                ElseIf BottleNeckMatrix(tlist.Data1(ei), tlist.Data2(ei)) > 35 Then
                    ' Bottleneck tiers read (Data1, Data2) rather than the target pair and ignore
                    ' supply entirely. They apply only when no supply tier matched; for example, a
                    ' bottleneck value of 36 then yields 16 copies.
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                ElseIf BottleNeckMatrix(tlist.Data1(ei), tlist.Data2(ei)) > STRATEGY_MOVEDIVIDER Then
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                ElseIf BottleNeckMatrix(tlist.Data1(ei), tlist.Data2(ei)) > 5 Then
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                Else
                    ' Every qualifying entry gets at least one copy, so even a low-priority
                    ' candidate can still be drawn.
                    GetRandomAttackMarkers.Add(ei, MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)), tlist.Data1(ei), tlist.Data2(ei), tlist.Data3(ei), tlist.Data4(ei), 0, True, False)
                End If
            End If
        Next

        ' Counter above -1 means at least one copy was added. Otherwise tlist3 stays empty and
        ' becomes the result.
        If GetRandomAttackMarkers.Counter > -1 Then
            ' Sorting happens before the draw, so the order SimpleList.Sort produces decides which
            ' copies fall inside the window of the first Min(ROLEARMOUR, Counter)+1 positions.
            GetRandomAttackMarkers.Sort()
            ' Rnd returns a value in [0,1), so r is an index from 0 to Min(ROLEARMOUR, Counter).
            ' For example, Counter 9 with ROLEARMOUR at least 9 gives Int(Rnd()*10), which is 0
            ' through 9. An entry with 20 copies inside the window is twenty times as likely to be
            ' drawn as one with a single copy.
            r = Int(Rnd() * (Min(ROLEARMOUR, GetRandomAttackMarkers.Counter) + 1))

            ' Only the same window is scanned, and every position whose (Data3, Data4) equals the
            ' drawn entry's is collected. The output can therefore repeat one Id (from its copies)
            ' and also hold Ids of different source entries that share the target pair.
            For ei = 0 To Min(ROLEARMOUR, GetRandomAttackMarkers.Counter)
                If GetRandomAttackMarkers.Data3(ei) = GetRandomAttackMarkers.Data3(r) And GetRandomAttackMarkers.Data4(ei) = GetRandomAttackMarkers.Data4(r) Then
                    ' Only the Id is carried over; the weight is set to 1 and the coordinates are
                    ' not copied into the output.
                    tlist3.Add(GetRandomAttackMarkers.Id(ei), 1, 0, 0, 0, 0, 0, True, False)
                End If
            Next
        End If

        ' Assigning tlist3 discards the weighted scratch list. The early exit on the tunr guard
        ' returns the empty scratch list instead.
        GetRandomAttackMarkers = tlist3
    End Function

    ''' <summary>
    ''' Builds bottleneck candidates from tlist, each passing a fresh random cutoff, and returns
    ''' them after SimpleList.Sort. Unlike GetRandomAttackMarkers, it ignores the input's Weight,
    ''' Data3 and Data4. It returns an empty list when MoveMatrixUnit gives -1 for the slot.
    ''' </summary>
    Function GetRandomBottleneckMarkers(ByVal movematrixnr As Integer, ByVal tlist As SimpleList) As SimpleList
        Dim ei As Integer
        Dim tunr As Integer
        Dim tlist2 As SimpleList

        tunr = MoveMatrixUnit(movematrixnr)

        GetRandomBottleneckMarkers = New SimpleList
        tlist2 = New SimpleList


        If tunr = -1 Then
            Exit Function
        End If

        For ei = 0 To tlist.Counter
            ' The cutoff 5 + Rnd()*20 lies in [5, 25) and is drawn anew for each entry. Values of
            ' 5 or less never pass and values of 25 or more always pass, while a value of 15
            ' passes only when Rnd() is below 0.5, half the time.
            If BottleNeckMatrix(tlist.Data1(ei), tlist.Data2(ei)) > 5 + Rnd() * 20 Then
                ' The weight is the MoveMatrix value divided by the bottleneck value and rounded
                ' by CInt with banker's rounding, so 40/16 = 2.5 gives 2 and 60/16 = 3.75 gives 4.
                ' The divisor is above 5 here, so it is never zero. (Data1, Data2) is stored in
                ' both coordinate pairs, making the hex its own target, and the Id is the source
                ' index ei.
                GetRandomBottleneckMarkers.Add(ei, CInt(MoveMatrix(movematrixnr, tlist.Data1(ei), tlist.Data2(ei)) / BottleNeckMatrix(tlist.Data1(ei), tlist.Data2(ei))), tlist.Data1(ei), tlist.Data2(ei), tlist.Data1(ei), tlist.Data2(ei), 0, True, False)
            End If
        Next

        GetRandomBottleneckMarkers.Sort()
    End Function

    ''' <summary>
    ''' Returns an index into tMarkerlist, or -1. trnd chooses which covered marker of the
    ''' class-level MarkerList is used. Rnd then chooses among the tMarkerlist entries that share
    ''' that marker's (Data3, Data4) and that the unit can reach.
    ''' </summary>
    Function ReturnShockAndAweMarker(ByVal tMarkerlist As SimpleList, ByVal trnd As Single, ByVal UnitSlot As Integer, ByVal unr As Integer) As Integer
        Dim ei As Integer
        Dim ei2 As Integer
        Dim hasAir As Integer
        Dim hasArti As Integer
        ' MoveCost counts the matching, reachable tMarkerlist entries for the chosen marker; it is
        ' not a movement cost.
        Dim MoveCost As Integer = 0

        ' cnt holds the number of covered markers found by the first pass. cnt2 is reused: first
        ' as the running position in the second pass, then as the running count of matching
        ' tMarkerlist entries.
        Dim cnt As Integer = 0
        Dim cnt2 As Integer = 0

        Dim rndNr As Integer

        hasArti = 0
        hasAir = 0


        ' The first pass counts MarkerList entries with Weight 1 that are covered by both lists;
        ' the second pass repeats the identical test so its positions line up with this count.
        For ei = 0 To MarkerList.Counter
            If MarkerList.Weight(ei) = 1 Then
                hasArti = 0
                hasAir = 0
                For ei2 = 0 To ArtMarkerList.Counter
                    ' A marker counts as covered when any entry with Weight 1 has the same (Data3,
                    ' Data4). The scan does not stop at the first hit.
                    If ArtMarkerList.Weight(ei2) = 1 And ArtMarkerList.Data3(ei2) = MarkerList.Data3(ei) And ArtMarkerList.Data4(ei2) = MarkerList.Data4(ei) Then
                        hasArti = 1
                    End If
                Next
                ' Counter below 1 means ArtMarkerList holds at most one entry, and coverage is
                ' then granted regardless of the loop. For example, an empty ArtMarkerList
                ' (Counter -1) never filters a marker out.
                If ArtMarkerList.Counter < 1 Then
                    hasArti = 1
                End If
                For ei2 = 0 To AirMarkerList.Counter
                    If AirMarkerList.Weight(ei2) = 1 And AirMarkerList.Data3(ei2) = MarkerList.Data3(ei) And AirMarkerList.Data4(ei2) = MarkerList.Data4(ei) Then
                        hasAir = 1
                    End If
                Next
                ' The same waiver applies to AirMarkerList: with at most one entry, it filters
                ' nothing.
                If AirMarkerList.Counter < 1 Then
                    hasAir = 1
                End If

                If hasArti = 1 And hasAir = 1 Then
                    cnt = cnt + 1
                End If
            End If
        Next

        ' With no covered marker there is nothing to choose from.
        If cnt = 0 Then
            Return -1
        End If

        ' The second pass must keep exactly the same tests as the first. Otherwise the target
        ' position derived from cnt could lie past the last qualifying marker, and the function
        ' would fall through to -1.
        For ei = 0 To MarkerList.Counter
            If MarkerList.Weight(ei) = 1 Then
                hasArti = 0
                hasAir = 0
                For ei2 = 0 To ArtMarkerList.Counter
                    If ArtMarkerList.Weight(ei2) = 1 And ArtMarkerList.Data3(ei2) = MarkerList.Data3(ei) And ArtMarkerList.Data4(ei2) = MarkerList.Data4(ei) Then
                        hasArti = 1
                    End If
                Next
                If ArtMarkerList.Counter < 1 Then
                    hasArti = 1
                End If
                For ei2 = 0 To AirMarkerList.Counter
                    If AirMarkerList.Weight(ei2) = 1 And AirMarkerList.Data3(ei2) = MarkerList.Data3(ei) And AirMarkerList.Data4(ei2) = MarkerList.Data4(ei) Then
                        hasAir = 1
                    End If
                Next
                If AirMarkerList.Counter < 1 Then
                    hasAir = 1
                End If

                If hasArti = 1 And hasAir = 1 Then
                    cnt2 = cnt2 + 1

                    ' With trnd in [0,1), Int(trnd*cnt)+1 lies in 1..cnt. For example, cnt 4 and
                    ' trnd 0.6 give Int(2.4)+1 = 3, which selects the third covered marker. A trnd
                    ' of 1 or more matches no marker.
                    If cnt2 = Int(trnd * cnt) + 1 Then
                        'looken hier wel naar tmarkerlist en niet naar markerlist
                        For ei2 = 0 To tMarkerlist.Counter
                            ' An entry counts when the unit in UnitSlot has a MoveMatrix value
                            ' below 9999 at (Data1, Data2), or when unit unr currently stands
                            ' there, and its (Data3, Data4) equals the chosen marker's. UnitSlot
                            ' indexes MoveMatrix, while unr indexes game.Data.UnitObj.
                            If MoveMatrix(UnitSlot, tMarkerlist.Data1(ei2), tMarkerlist.Data2(ei2)) < 9999 Or (game.Data.UnitObj(unr).X = tMarkerlist.Data1(ei2) And game.Data.UnitObj(unr).Y = tMarkerlist.Data2(ei2)) Then
                                If tMarkerlist.Data3(ei2) = MarkerList.Data3(ei) And tMarkerlist.Data4(ei2) = MarkerList.Data4(ei) Then
                                    MoveCost = MoveCost + 1
                                End If
                            End If
                        Next

                        ' rndNr lies in 1..MoveCost. When MoveCost is 0 it evaluates to 1 but is
                        ' never used.
                        rndNr = Int(Rnd() * MoveCost) + 1

                        If MoveCost > 0 Then
                            ' Resetting cnt2 is possible because the marker position is no longer
                            ' needed; every path from here returns.
                            cnt2 = 0

                            For ei2 = 0 To tMarkerlist.Counter
                                ' This walk repeats the counting loop's test so the rndNr-th match
                                ' is the same entry counted before. For example, MoveCost 3 and
                                ' rndNr 2 return the index of the second matching entry.
                                If MoveMatrix(UnitSlot, tMarkerlist.Data1(ei2), tMarkerlist.Data2(ei2)) < 9999 Or (game.Data.UnitObj(unr).X = tMarkerlist.Data1(ei2) And game.Data.UnitObj(unr).Y = tMarkerlist.Data2(ei2)) Then

                                    If tMarkerlist.Data3(ei2) = MarkerList.Data3(ei) And tMarkerlist.Data4(ei2) = MarkerList.Data4(ei) Then
                                        cnt2 = cnt2 + 1
                                    End If
                                End If

                                ' The check sits outside the match test, but cnt2 changes only on
                                ' a match and starts at 0 while rndNr is at least 1. So it first
                                ' succeeds on the very entry that brings cnt2 up to rndNr.
                                If cnt2 = rndNr Then
                                    Return ei2
                                End If
                            Next

                        End If

                        ' Once a marker is chosen, no other is tried. If no reachable tMarkerlist
                        ' entry shares its target, the result is -1 even when other covered
                        ' markers might have had one.
                        Return -1

                    End If
                End If
            End If
        Next

        ' Reached only when Int(trnd*cnt)+1 falls outside 1..cnt, so no covered marker was
        ' selected.
        Return -1

    End Function

End Class
