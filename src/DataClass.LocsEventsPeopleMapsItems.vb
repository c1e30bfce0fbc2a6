' Keeps the scenario's arrays of locations, events, people, maps, item types and action cards,
' each paired with a Counter field that holds its highest used index and is -1 when the array is
' empty. Add methods grow an array by one slot with ReDim Preserve and fill the new last slot.
' Remove methods first rewrite every stored reference to the doomed index through the matching
' Change...Nr method, then move each later entry down one slot and call Change...Nr(i + 1, i) so
' that references follow the move, and finally shrink the array. Events and people are reordered
' the same way, by swapping slots and remapping references, while the Find methods locate entries
' by library name and library id rather than by array index.
Imports WindowsApplication1.Structures
Imports WindowsApplication1.NewEnums
Imports WindowsApplication1.InitialDataClass
Imports System.Web
Partial Class DataClass
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Source of location ids: AddLoc and AddLoc2 increment it and store CInt of it as the new
    ''' location's ID, so ids keep rising even after locations are removed.
    ''' </summary>
    Public LocIdCounter As Object




    ''' <summary>
    ''' Rewrites every reference to location type Oldnr as Newnr in string lists, library variables,
    ''' locations and location type prerequisites. A Newnr of -1 means the type is being deleted, so
    ''' the library variables tied to it are removed and so are the locations of that type; for
    ''' example, with Oldnr 3 and Newnr -1 a location of type 3 gets Type -1 and is then passed to
    ''' RemoveLoc.
    ''' </summary>
    Sub ChangeLocTypeNr(Oldnr As Integer, Newnr As Integer)
        Dim newvalue As Integer
        Dim i As Integer
        Dim f As Integer
        Dim g As Integer
        Dim j As Integer

        ' Only columns whose ColValueType is LocationTypeId are touched, and empty cells are
        ' skipped; every other cell in such a column is rewritten as an integer string even when
        ' it does not match, so "3.0" becomes "3" and non-numeric text becomes "0" through Val.
        For j = 0 To StringListCounter
            For f = 0 To StringListObj(j).Width
                For g = 0 To StringListObj(j).Length
                    If StringListObj(j).ColValueType(f) = NewEnums.LibVarValueType.LocationTypeId AndAlso StringListObj(j).Data(g, f).Length > 0 Then
                        newvalue = CInt(Val(StringListObj(j).Data(g, f)))
                        If newvalue = Oldnr Then
                            newvalue = Newnr
                        End If
                        StringListObj(j).Data(g, f) = newvalue.ToString
                    End If
                Next
            Next
        Next
        For j = LibVarCounter To 0 Step -1
            ' Library variables of type LocationType store the type number they belong to in
            ' instanceId.id.
            If LibVarObj(j).type = NewEnums.LibVarType.LocationType And LibVarObj(j).instanceId.id = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(j)
                Else
                    LibVarObj(j).instanceId.id = Newnr
                End If
            End If
        Next
        For j = LibVarCounter To 0 Step -1
            ' Handles variables whose value, not their instance, holds a location type number;
            ' only variables with an instance id of -1 or more are considered.
            If LibVarObj(j).instanceId.id > -1 And LibVarObj(j).valueType = NewEnums.LibVarValueType.LocationTypeId And LibVarObj(j).value = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(j)
                Else
                    LibVarObj(j).value = Newnr
                End If
            End If
        Next
        ' Walks from the top because RemoveLoc moves every later location down one slot, and
        ' indices below i are not affected by that shift.
        For i = LocCounter To 0 Step -1
            If LocObj(i).Type = Oldnr Then
                LocObj(i).Type = Newnr
            End If
            ' Tested after the reassignment, so a location whose type was already -1 is removed as
            ' well, not only one that has just lost its type.
            If LocObj(i).Type = -1 Then
                RemoveLoc(i)
            End If
        Next
        ' fwPreReq holds a location type number, so a prerequisite on Oldnr follows it to Newnr,
        ' or becomes -1 when the type is deleted.
        For i = LocTypeCounter To 0 Step -1
            If LocTypeObj(i).fwPreReq = Oldnr Then
                LocTypeObj(i).fwPreReq = Newnr
            End If
        Next
    End Sub
    ''' <summary>
    ''' Appends a location under the thread lock and gives it the next id and an empty ItemList; the
    ''' clamp makes a counter that was zero or negative start ids at 1, e.g. a counter of -5 becomes
    ''' -4 and is then raised to 1.
    ''' </summary>
    Sub AddLoc(x As Integer, y As Integer, map As Integer)
        ThreadBlock()
        LocIdCounter += 1
        If LocIdCounter < 1 Then LocIdCounter = 1
        LocCounter += 1
        ReDim Preserve LocObj(LocCounter)
        LocObj(LocCounter) = New LocationClass(0)
        LocObj(LocCounter).LoadSprites()
        LocObj(LocCounter).X = x
        LocObj(LocCounter).Y = y
        LocObj(LocCounter).Map = map
        LocObj(LocCounter).ID = CInt(LocIdCounter)
        LocObj(LocCounter).items = New ItemList()
        ThreadRelease()
    End Sub


    ''' <summary>
    ''' Works like AddLoc, but there is no lower clamp on the id, no ItemList is created, and
    ''' LocSlot is set to 2.
    ''' </summary>
    Sub AddLoc2(x As Integer, y As Integer, map As Integer)
        ThreadBlock()
        LocIdCounter += 1
        LocCounter += 1
        ReDim Preserve LocObj(LocCounter)
        LocObj(LocCounter) = New LocationClass(0)
        LocObj(LocCounter).LoadSprites()
        LocObj(LocCounter).X = x
        LocObj(LocCounter).Y = y
        LocObj(LocCounter).LocSlot = 2
        LocObj(LocCounter).Map = map
        LocObj(LocCounter).ID = CInt(LocIdCounter)
        ThreadRelease()
    End Sub
    ''' <summary>
    ''' Removes location nr under the lock: hex references to it become -1, then each later location
    ''' moves down one slot. Example: removing 2 of 0..4 moves 3 to 2 and 4 to 3, leaving LocCounter
    ''' at 3.
    ''' </summary>
    Sub RemoveLoc(nr As Integer)
        Dim i As Integer
        ThreadBlock()
        LocObj(nr).Kill()
        ChangeLocNr(nr, -1)
        If nr < LocCounter Then
            For i = nr To LocCounter - 1
                LocObj(i) = LocObj(i + 1)
                ' Runs after the copy, while LocObj(i + 1) still holds the same object, so
                ' ChangeLocNr reads the moved location's own X, Y and Map and finds its hex
                ' directly.
                ChangeLocNr(i + 1, i)
            Next
        End If

        LocCounter -= 1
        ' When the counter reaches -1 the array is left at its current size rather than resized.
        If LocCounter <> -1 Then
            ReDim Preserve LocObj(LocCounter)
        End If
        ThreadRelease()
    End Sub
    ''' <summary>
    ''' Replaces hex references to location Oldnr with Newnr. The fast path reads the location's own
    ''' X, Y and Map and patches only that hex. Every hex of every map is scanned instead when the
    ''' fast path cannot run (Oldnr out of range, or coordinates outside the map), or when rule
    ''' variable 726 is positive and the location's type is a supply source. Location2 and Location3
    ''' are only touched when Product is 6 or more.
    ''' </summary>
    Sub ChangeLocNr(Oldnr As Integer, Newnr As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim newcode As Boolean = False
        Dim executeOldCode As Boolean
        Dim mapNr As Integer
        executeOldCode = False
        ' Reads LocObj(Oldnr) before any bounds test, so Oldnr must be a valid location index
        ' whenever RuleVar(726) is positive.
        If DrawMod.TGame.Data.RuleVar(726) > 0 And Oldnr > -1 Then
            If LocObj(Oldnr).Type > -1 AndAlso DrawMod.TGame.Data.LocTypeObj(LocObj(Oldnr).Type).isSupplySource Then
                executeOldCode = True
            End If
        End If
        If Oldnr >= 0 And Newnr >= -1 And Not executeOldCode Then
            If Oldnr <= LocCounter Then
                x = LocObj(Oldnr).X
                y = LocObj(Oldnr).Y
                mapNr = LocObj(Oldnr).Map
                If x >= 0 And y >= 0 Then
                    ' MapWidth and MapHeight are inclusive upper bounds, matching the 0 To
                    ' MapWidth loops of the full scan below.
                    If x <= MapObj(mapNr).MapWidth And y <= MapObj(mapNr).MapHeight Then
                        newcode = True
                        If MapObj(mapNr).HexObj(x, y).Location = Oldnr Then
                            MapObj(mapNr).HexObj(x, y).Location = Newnr
                        End If
                        If Product >= 6 Then
                            If MapObj(mapNr).HexObj(x, y).Location2 = Oldnr Then
                                MapObj(mapNr).HexObj(x, y).Location2 = Newnr
                            End If
                            If MapObj(mapNr).HexObj(x, y).Location3 = Oldnr Then
                                MapObj(mapNr).HexObj(x, y).Location3 = Newnr
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Full scan: every hex slot still equal to Oldnr is rewritten, whether or not it is the
        ' location's own hex.
        If Not newcode Or executeOldCode Then
            If Oldnr >= 0 And Newnr >= -1 Then
                For mapNr = 0 To MapCounter
                    For x = 0 To MapObj(mapNr).MapWidth
                        For y = 0 To MapObj(mapNr).MapHeight
                            If MapObj(mapNr).HexObj(x, y).Location = Oldnr Then
                                MapObj(mapNr).HexObj(x, y).Location = Newnr
                            End If
                            If Product >= 6 Then
                                If MapObj(mapNr).HexObj(x, y).Location2 = Oldnr Then
                                    MapObj(mapNr).HexObj(x, y).Location2 = Newnr
                                End If
                                If MapObj(mapNr).HexObj(x, y).Location3 = Oldnr Then
                                    MapObj(mapNr).HexObj(x, y).Location3 = Newnr
                                End If
                            End If
                        Next
                    Next
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of the first event from the named library whose Name matches e and whose
    ''' library id equals e.Id, or -1. Events with no library slot (-1) never match.
    ''' </summary>
    Function FindEvent(ByRef e As EventClass, libname As String) As Integer
        Dim i As Integer
        For i = 0 To EventCounter
            If EventObj(i).LibId.libSlot > -1 AndAlso LibraryObj(EventObj(i).LibId.libSlot).name = libname AndAlso (EventObj(i).Name = e.Name And EventObj(i).LibId.id = e.Id) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Like FindEvent, but matches on library name and library id only, ignoring the event name.
    ''' </summary>
    Function FindEvent2(libname As String, id As Integer) As Integer
        Dim i As Integer
        For i = 0 To EventCounter
            If EventObj(i).LibId.libSlot > -1 AndAlso LibraryObj(EventObj(i).LibId.libSlot).name = libname AndAlso EventObj(i).LibId.id = id Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The first loop raises EventIdCounter to the largest existing Id, so the new id is one above
    ''' every id in use; e.g. a counter of 5 with an event of Id 9 gives the new event Id 10.
    ''' </summary>
    Sub AddEvent(Optional ByVal insert As Integer = -1)
        Dim i As Integer
        For i = 0 To EventCounter
            If EventObj(i).Id >= EventIdCounter Then EventIdCounter = EventObj(i).Id
        Next
        EventCounter += 1
        ReDim Preserve EventObj(EventCounter)
        EventObj(EventCounter) = New EventClass(0)
        EventIdCounter += 1
        EventObj(EventCounter).Id = EventIdCounter
        ' With insert, the new event lands at insert + 1. Example: EventCounter now 5 and insert
        ' 1: slots 5, 4 and 3 take 4, 3 and 2, and slot 2 gets a fresh event. When insert is the
        ' old last index the new event is already in place, so nothing moves.
        If insert > -1 AndAlso insert < EventCounter - 1 Then
            For i = EventCounter To insert + 2 Step -1
                EventObj(i) = EventObj(i - 1)
                ' Moving from the top means each ChangeEventNr2 shifts references into a number
                ' whose own references have already moved up, so none are merged.
                ChangeEventNr2(i - 1, i)
            Next
            ' The object made above was overwritten during the shift, so a new one is created here
            ' with the same id.
            EventObj(insert + 1) = New EventClass(0)
            EventObj(insert + 1).Id = EventIdCounter
        End If
    End Sub
    ''' <summary>
    ''' Rewrites every stored event index equal to fromnr as toonr in action cards, the ten variant
    ''' event slots, historical unit auto-events, SF type model events and location type AI events.
    ''' It works in one direction only: references already holding toonr stay, so callers move
    ''' references into numbers that are not in use.
    ''' </summary>
    Sub ChangeEventNr2(fromnr As Integer, toonr As Integer)
        Dim i As Integer
        Dim j As Integer

        For i = 0 To ActionCardCounter
            If ActionCardObj(i).ExecuteEvent = fromnr Then
                ActionCardObj(i).ExecuteEvent = toonr
            End If
            If ActionCardObj(i).PreExecuteEvent = fromnr Then
                ActionCardObj(i).PreExecuteEvent = toonr
            End If
        Next
        For i = 0 To 9
            If VariantEvent(i) = fromnr Then
                VariantEvent(i) = toonr
            End If
        Next
        For i = 0 To HistoricalUnitCounter
            For j = 0 To HistoricalUnitObj(i).AutoEventCounter
                If HistoricalUnitObj(i).AutoEvent(j) = fromnr Then
                    HistoricalUnitObj(i).AutoEvent(j) = toonr
                End If
            Next
        Next
        For i = 0 To SFTypeCounter
            If SFTypeObj(i).ModelNewEvent = fromnr Then
                SFTypeObj(i).ModelNewEvent = toonr
            End If
            For j = 0 To SFTypeObj(i).ModelImproveEvent.GetUpperBound(0)
                If SFTypeObj(i).ModelImproveEvent(j) = fromnr Then
                    SFTypeObj(i).ModelImproveEvent(j) = toonr
                End If
            Next
            If SFTypeObj(i).ModelInitialEvent = fromnr Then
                SFTypeObj(i).ModelInitialEvent = toonr
            End If
            For j = 0 To SFTypeObj(i).ModelVariantCounter
                If SFTypeObj(i).ModelVariantCheck(j) = fromnr Then
                    SFTypeObj(i).ModelVariantCheck(j) = toonr
                End If
                If SFTypeObj(i).ModelVariantExec(j) = fromnr Then
                    SFTypeObj(i).ModelVariantExec(j) = toonr
                End If
            Next
        Next


        For i = 0 To LocTypeCounter
            If LocTypeObj(i).AIEvent = fromnr Then
                LocTypeObj(i).AIEvent = toonr
            End If
            If LocTypeObj(i).AILocEvent = fromnr Then
                LocTypeObj(i).AILocEvent = toonr
            End If
            If LocTypeObj(i).AIAfterBuildEvent = fromnr Then
                LocTypeObj(i).AIAfterBuildEvent = toonr
            End If
        Next
    End Sub
    ''' <summary>
    ''' Swaps two event numbers everywhere ChangeEventNr2 looks: fromnr becomes toonr and toonr
    ''' becomes fromnr. The ElseIf stops a value that has just been rewritten from being switched
    ''' back; e.g. AIEvent 4 with a switch of 4 and 5 becomes 5 and stays 5.
    ''' </summary>
    Sub ChangeEventSwitchNr(fromnr As Integer, toonr As Integer)
        Dim i As Integer
        Dim j As Integer

        For i = 0 To ActionCardCounter
            If ActionCardObj(i).ExecuteEvent = fromnr Then
                ActionCardObj(i).ExecuteEvent = toonr
            ElseIf ActionCardObj(i).ExecuteEvent = toonr Then
                ActionCardObj(i).ExecuteEvent = fromnr
            End If
            If ActionCardObj(i).PreExecuteEvent = fromnr Then
                ActionCardObj(i).PreExecuteEvent = toonr
            ElseIf ActionCardObj(i).PreExecuteEvent = toonr Then
                ActionCardObj(i).PreExecuteEvent = fromnr
            End If
        Next
        For i = 0 To 9
            If VariantEvent(i) = fromnr Then
                VariantEvent(i) = toonr
            ElseIf VariantEvent(i) = toonr Then
                VariantEvent(i) = fromnr
            End If
        Next
        For i = 0 To HistoricalUnitCounter
            For j = 0 To HistoricalUnitObj(i).AutoEventCounter
                If HistoricalUnitObj(i).AutoEvent(j) = fromnr Then
                    HistoricalUnitObj(i).AutoEvent(j) = toonr
                ElseIf HistoricalUnitObj(i).AutoEvent(j) = toonr Then
                    HistoricalUnitObj(i).AutoEvent(j) = fromnr
                End If
            Next
        Next
        For i = 0 To SFTypeCounter
            If SFTypeObj(i).ModelNewEvent = fromnr Then
                SFTypeObj(i).ModelNewEvent = toonr
            ElseIf SFTypeObj(i).ModelNewEvent = toonr Then
                SFTypeObj(i).ModelNewEvent = fromnr
            End If
            ' The improve-event arrays are walked up to ResearchCounter here, so each must have at
            ' least that many entries.
            For j = 0 To ResearchCounter
                If SFTypeObj(i).ModelImproveEvent(j) = fromnr Then
                    SFTypeObj(i).ModelImproveEvent(j) = toonr
                ElseIf SFTypeObj(i).ModelImproveEvent(j) = toonr Then
                    SFTypeObj(i).ModelImproveEvent(j) = fromnr
                End If
            Next
            If SFTypeObj(i).ModelInitialEvent = fromnr Then
                SFTypeObj(i).ModelInitialEvent = toonr
            ElseIf SFTypeObj(i).ModelInitialEvent = toonr Then
                SFTypeObj(i).ModelInitialEvent = fromnr
            End If
            For j = 0 To SFTypeObj(i).ModelVariantCounter
                If SFTypeObj(i).ModelVariantCheck(j) = fromnr Then
                    SFTypeObj(i).ModelVariantCheck(j) = toonr
                ElseIf SFTypeObj(i).ModelVariantCheck(j) = toonr Then
                    SFTypeObj(i).ModelVariantCheck(j) = fromnr
                End If
                If SFTypeObj(i).ModelVariantExec(j) = fromnr Then
                    SFTypeObj(i).ModelVariantExec(j) = toonr
                ElseIf SFTypeObj(i).ModelVariantExec(j) = toonr Then
                    SFTypeObj(i).ModelVariantExec(j) = fromnr
                End If
            Next
        Next



        For i = 0 To LocTypeCounter
            If LocTypeObj(i).AIEvent = fromnr Then
                LocTypeObj(i).AIEvent = toonr
            ElseIf LocTypeObj(i).AIEvent = toonr Then
                LocTypeObj(i).AIEvent = fromnr
            End If
            If LocTypeObj(i).AILocEvent = fromnr Then
                LocTypeObj(i).AILocEvent = toonr
            ElseIf LocTypeObj(i).AILocEvent = toonr Then
                LocTypeObj(i).AILocEvent = fromnr
            End If
            If LocTypeObj(i).AIAfterBuildEvent = fromnr Then
                LocTypeObj(i).AIAfterBuildEvent = toonr
            ElseIf LocTypeObj(i).AIAfterBuildEvent = toonr Then
                LocTypeObj(i).AIAfterBuildEvent = fromnr
            End If
        Next
    End Sub
    ''' <summary>
    ''' Clears references to nr, then moves each later event down one slot, remapping references as
    ''' it goes.
    ''' </summary>
    Sub RemoveEvent(nr As Integer)
        Dim i As Integer
        ChangeEventNr2(nr, -1)
        If nr < EventCounter Then
            For i = nr To EventCounter - 1
                EventObj(i) = EventObj(i + 1)
                ChangeEventNr2(i + 1, i)
            Next
        End If
        ' Clears any reference that still points at the top index, which falls outside the array
        ' once it shrinks.
        ChangeEventNr2(EventCounter, -1)
        EventCounter -= 1
        If EventCounter <> -1 Then
            ReDim Preserve EventObj(EventCounter)
        End If
    End Sub
    ''' <summary>
    ''' Swaps event nr with the one after it, using Clone copies, and swaps references to the two
    ''' numbers; it acts only when nr is between 0 and EventCounter - 1.
    ''' </summary>
    Sub eventdown(nr As Integer)
        Dim a As EventClass
        If nr < EventCounter And nr > -1 Then
            a = EventObj(nr).Clone
            EventObj(nr) = EventObj(nr + 1).Clone
            EventObj(nr + 1) = a
            ChangeEventSwitchNr(nr, nr + 1)

        End If
    End Sub
    ''' <summary>
    ''' Swaps event nr with the one before it; only nr &gt; 0 is checked, so nr must also be no
    ''' higher than EventCounter.
    ''' </summary>
    Sub eventup(nr As Integer)
        Dim a As EventClass
        If nr > 0 Then
            a = EventObj(nr).Clone
            EventObj(nr) = EventObj(nr - 1).Clone
            EventObj(nr - 1) = a
            ChangeEventSwitchNr(nr, nr - 1)
        End If

    End Sub
    ''' <summary>
    ''' Matches on library name and on a library id equal to ppl.id; people without a library slot
    ''' never match.
    ''' </summary>
    Function FindPeople(ByRef ppl As PeopleClass, libName As String) As Integer
        Dim i As Integer
        For i = 0 To Me.PeopleCounter
            If Me.PeopleObj(i).LibId.libSlot > -1 AndAlso Me.LibraryObj(Me.PeopleObj(i).LibId.libSlot).name = libName AndAlso Me.PeopleObj(i).LibId.id = ppl.id Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Appends a people with loaded sprites and the next PeopleIdCounter id; unlike AddEvent, it
    ''' does not scan existing ids first.
    ''' </summary>
    Sub AddPeople()
        Me.PeopleCounter += 1
        ReDim Preserve Me.PeopleObj(Me.PeopleCounter)
        Me.PeopleObj(Me.PeopleCounter) = New PeopleClass(0)
        Me.PeopleObj(Me.PeopleCounter).LoadSprites()
        Me.PeopleIdCounter += 1
        Me.PeopleObj(Me.PeopleCounter).id = Me.PeopleIdCounter
    End Sub
    ''' <summary>
    ''' Removes people nr: references are cleared through ChangePeopleNr, then later people move
    ''' down one slot with their references following.
    ''' </summary>
    Sub RemovePeople(nr As Integer)
        Dim i As Integer
        Me.PeopleObj(nr).Kill()
        Me.ChangePeopleNr(nr, -1)
        If nr < Me.PeopleCounter Then
            For i = nr To Me.PeopleCounter - 1
                Me.PeopleObj(i) = Me.PeopleObj(i + 1)
                Me.ChangePeopleNr(i + 1, i)
            Next
        End If
        Me.PeopleCounter -= 1
        If Me.PeopleCounter <> -1 Then
            ReDim Preserve Me.PeopleObj(Me.PeopleCounter)
        End If
    End Sub
    ''' <summary>
    ''' Rewrites references to people Oldnr as Newnr in string lists, library variables, locations,
    ''' SFs, regimes, item type modifiers and historical units.
    ''' </summary>
    Sub ChangePeopleNr(Oldnr As Integer, Newnr As Integer)
        Dim i As Integer
        Dim newvalue As Integer
        Dim q As Integer
        Dim s As Integer
        Dim j As Integer

        For j = 0 To StringListCounter
            For q = 0 To StringListObj(j).Width
                For s = 0 To StringListObj(j).Length
                    If StringListObj(j).ColValueType(q) = NewEnums.LibVarValueType.PeopleId AndAlso StringListObj(j).Data(s, q).Length > 0 Then
                        newvalue = CInt(Val(StringListObj(j).Data(s, q)))
                        If newvalue = Oldnr Then
                            newvalue = Newnr
                        End If
                        StringListObj(j).Data(s, q) = newvalue.ToString
                    End If
                Next
            Next
        Next


        ' People library variables are matched by the library id and slot of people Oldnr, and keep
        ' that library id when the people is renumbered.
        For j = LibVarCounter To 0 Step -1
            ' Reads PeopleObj(Oldnr), so Oldnr must be a valid people index here.
            If LibVarObj(j).type = NewEnums.LibVarType.People And LibVarObj(j).instanceId.id = Me.PeopleObj(Oldnr).LibId.id And LibVarObj(j).instanceId.libSlot = Me.PeopleObj(Oldnr).LibId.libSlot Then
                If Newnr = -1 Then
                    RemoveLibVar(j)
                Else
                    LibVarObj(j).instanceId.id = Me.PeopleObj(Oldnr).LibId.id
                End If
            End If
        Next
        For j = LibVarCounter To 0 Step -1
            ' Handles variables whose value holds a people index; on deletion they are removed,
            ' otherwise the value follows the new index.
            If LibVarObj(j).instanceId.id > -1 And LibVarObj(j).valueType = NewEnums.LibVarValueType.PeopleId And LibVarObj(j).value = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(j)
                Else
                    LibVarObj(j).value = Newnr
                End If
            End If
        Next
        ' From here on a deletion falls back to people 0 rather than -1 while more than one people
        ' exists. Example: removing 2 of 0..3 sets locations, SFs, regimes, item type modifiers
        ' and historical units that used 2 to 0, while string list cells above received "-1".
        If Newnr = -1 And Me.PeopleCounter > 0 Then Newnr = 0
        For i = 0 To Me.LocCounter
            If LocObj(i).People = Oldnr Then
                LocObj(i).People = Newnr
            End If
        Next
        For i = 0 To Me.SFCounter
            If Me.SFObj(i).People = Oldnr Then
                Me.SFObj(i).People = Newnr
            End If
        Next
        For i = 0 To Me.RegimeCounter
            If Me.RegimeObj(i).People = Oldnr Then
                Me.RegimeObj(i).People = Newnr
            End If
        Next
        For i = 0 To Me.ItemTypeCounter
            If Me.ItemTypeObj(i).PeopleMod = Oldnr Then
                Me.ItemTypeObj(i).PeopleMod = Newnr
            End If
        Next
        For i = 0 To Me.HistoricalUnitCounter
            If Me.HistoricalUnitObj(i).People = Oldnr Then
                Me.HistoricalUnitObj(i).People = Newnr
            End If
            If Me.HistoricalUnitObj(i).UsePeopleGfx = Oldnr Then
                Me.HistoricalUnitObj(i).UsePeopleGfx = Newnr
            End If
        Next
    End Sub
    ''' <summary>
    ''' Swaps people peopleNr and peopleNr + 1, using a temporary extra slot from AddPeople as
    ''' parking space so each ChangePeopleNr moves references into a number nothing else uses. With
    ''' the spare at C: references to p + 1 go to C, those to p go to p + 1, and those to C go to p.
    ''' </summary>
    Sub MovePeopleHigher(ByVal peopleNr As Integer)
        AddPeople()
        Dim spare As PeopleClass = Me.PeopleObj(Me.PeopleCounter)
        ' The swap is skipped when peopleNr is the last real people, but the spare slot is still
        ' added and removed.
        If peopleNr < Me.PeopleCounter - 1 Then
            Me.PeopleObj(Me.PeopleCounter) = Me.PeopleObj(peopleNr + 1)
            ChangePeopleNr((peopleNr + 1), Me.PeopleCounter)
            ChangePeopleNr(peopleNr, (peopleNr + 1))
            Me.PeopleObj(peopleNr + 1) = Me.PeopleObj(peopleNr)
            ChangePeopleNr(Me.PeopleCounter, peopleNr)
            Me.PeopleObj(peopleNr) = Me.PeopleObj(Me.PeopleCounter)
        End If
        ' The spare slot gets its own object back before RemovePeople kills it, and both moved
        ' slots reload their sprites afterwards.
        Me.PeopleObj(Me.PeopleCounter) = spare
        RemovePeople(Me.PeopleCounter)
        Me.PeopleObj(peopleNr).LoadSprites()
        Me.PeopleObj(peopleNr + 1).LoadSprites()
    End Sub
    ''' <summary>
    ''' Mirror of MovePeopleHigher that swaps PeopleNr with PeopleNr - 1 through the same spare
    ''' slot, skipping the swap at index 0.
    ''' </summary>
    Sub MovePeopleLower(ByVal PeopleNr As Integer)
        AddPeople()
        Dim spare As PeopleClass = Me.PeopleObj(Me.PeopleCounter)
        If PeopleNr > 0 Then
            Me.PeopleObj(Me.PeopleCounter) = Me.PeopleObj(PeopleNr - 1)
            ChangePeopleNr((PeopleNr - 1), Me.PeopleCounter)
            ChangePeopleNr(PeopleNr, (PeopleNr - 1))
            Me.PeopleObj(PeopleNr - 1) = Me.PeopleObj(PeopleNr)
            ChangePeopleNr(Me.PeopleCounter, PeopleNr)
            Me.PeopleObj(PeopleNr) = Me.PeopleObj(Me.PeopleCounter)
        End If
        Me.PeopleObj(Me.PeopleCounter) = spare
        RemovePeople(Me.PeopleCounter)
        Me.PeopleObj(PeopleNr).LoadSprites()
        If PeopleNr > 0 Then Me.PeopleObj(PeopleNr - 1).LoadSprites()
    End Sub
    ''' <summary>
    ''' Appends a w by h map and has each regime add matching per-map data, so regime data stays
    ''' aligned with map indices.
    ''' </summary>
    Sub AddMap(w As Integer, h As Integer)
        Dim i As Integer
        MapCounter += 1
        ReDim Preserve MapObj(MapCounter)
        MapObj(MapCounter) = New MapClass(0, RegimeCounter, w, h)

        For i = 0 To RegimeCounter
            RegimeObj(i).AddMap(w, h)
        Next
    End Sub
    ''' <summary>
    ''' ChangeMapNr with -1 deletes the units and locations on map nr and removes hex connections to
    ''' it; later maps then move down, and finally each regime drops its own data for index nr.
    ''' </summary>
    Sub RemoveMap(nr As Integer)
        Dim i As Integer
        ChangeMapNr(nr, -1)
        If nr < MapCounter Then
            For i = nr To MapCounter - 1
                MapObj(i) = MapObj(i + 1)
                ChangeMapNr(i + 1, i)
            Next
        End If
        MapCounter -= 1
        If MapCounter <> -1 Then
            ReDim Preserve MapObj(MapCounter)
        End If
        For i = 0 To RegimeCounter
            RegimeObj(i).RemoveMap(nr)
        Next
    End Sub
    ''' <summary>
    ''' Renumbers map Oldnr to Newnr in units, locations and hex connections; a Newnr of -1 deletes
    ''' the units and locations on that map and removes the connections to it.
    ''' </summary>
    Sub ChangeMapNr(Oldnr As Integer, Newnr As Integer)
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        Dim j As Integer

        For i = Me.UnitCounter To 0 Step -1
            If Me.UnitObj(i).Map = Oldnr And Newnr > -1 Then
                Me.UnitObj(i).Map = Newnr
            End If
            If Me.UnitObj(i).Map = Oldnr And Newnr = -1 Then
                Me.RemoveUnit(i, Nothing, False)
            End If
        Next
        ' Walks from the top because RemoveLoc moves later locations down, leaving lower indices
        ' in place.
        For i = LocCounter To 0 Step -1
            If LocObj(i).Map = Oldnr And Newnr > -1 Then
                LocObj(i).Map = Newnr
            End If
            If LocObj(i).Map = Oldnr And Newnr = -1 Then
                RemoveLoc(i)
            End If
        Next
        For i = 0 To Me.MapCounter
            For x = 0 To MapObj(i).MapWidth
                For y = 0 To MapObj(i).MapHeight
                    ' Connections are checked from ConnectionCount downwards, and on deletion each
                    ' one leading to map Oldnr is removed through RemoveConnection.
                    For j = Me.MapObj(i).HexObj(x, y).ConnectionCount To 0 Step -1
                        If Me.MapObj(i).HexObj(x, y).ConnectionMap(j) = Oldnr Then
                            If Newnr > -1 Then
                                Me.MapObj(i).HexObj(x, y).ConnectionMap(j) = Newnr
                            Else
                                Me.MapObj(i).HexObj(x, y).RemoveConnection(j)
                            End If
                        End If
                    Next
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Adds an item type and grows each regime's SProd (item type by round) and SASProdLost arrays
    ''' to cover it.
    ''' </summary>
    Sub AddItemType()
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim tempobj(,,) As Object
        For i = 0 To RegimeCounter
            ' This pass extends the round dimension to Round + 1 and keeps the existing values.
            ReDim Preserve Me.RegimeObj(i).SProd(ItemTypeCounter, Round + 1)
            ReDim Preserve Me.RegimeObj(i).SASProdLost(ItemTypeCounter)
        Next

        ItemTypeCounter += 1

        ReDim Preserve ItemTypeObj(ItemTypeCounter)
        ItemTypeObj(ItemTypeCounter) = New ItemTypeClass(0)
        ItemTypeObj(ItemTypeCounter).LoadSprites()
        ' ReDim Preserve can only resize the last dimension, so adding an item type row requires
        ' copying SProd into tempobj, reallocating it and copying back.
        ReDim tempobj(RegimeCounter, ItemTypeCounter, Round + 1)

        For i = 0 To RegimeCounter
            For j = 0 To Me.RegimeObj(i).SProd.GetUpperBound(0)
                For k = 0 To Round
                    tempobj(i, j, k) = Me.RegimeObj(i).SProd(j, k)
                Next
            Next
        Next
        For i = 0 To RegimeCounter
            ReDim Me.RegimeObj(i).SProd(ItemTypeCounter, Round + 1)
            ReDim Preserve Me.RegimeObj(i).SASProdLost(ItemTypeCounter)
        Next
        ' Cells that were never filled, such as the new item type's row, are Nothing in tempobj
        ' and become 0 through CInt.
        For i = 0 To RegimeCounter
            For j = 0 To ItemTypeCounter
                For k = 0 To Round + 1
                    Me.RegimeObj(i).SProd(j, k) = CInt(tempobj(i, j, k))
                Next
            Next
        Next


    End Sub
    ''' <summary>
    ''' Kills item type nr, clears references to it, then moves later item types down one slot with
    ''' their references following.
    ''' </summary>
    Sub RemoveItemType(nr As Integer)
        Dim i As Integer
        ItemTypeObj(nr).Kill()
        ChangeItemTypeNr(nr, -1)

        If nr < ItemTypeCounter Then
            For i = nr To ItemTypeCounter - 1
                ItemTypeObj(i) = ItemTypeObj(i + 1)
                ChangeItemTypeNr(i + 1, i)
            Next
        End If
        ItemTypeCounter -= 1
        If ItemTypeCounter <> -1 Then
            ReDim Preserve ItemTypeObj(ItemTypeCounter)
        End If
    End Sub
    ''' <summary>
    ''' Only item types' Blocks and SF types' ModelItemType are remapped; other stores of item type
    ''' numbers are left unchanged here.
    ''' </summary>
    Sub ChangeItemTypeNr(Oldnr As Integer, Newnr As Integer)
        Dim i As Integer
        For i = 0 To Me.ItemTypeCounter
            If Me.ItemTypeObj(i).Blocks = Oldnr Then
                Me.ItemTypeObj(i).Blocks = Newnr
            End If
        Next


        For i = 0 To Me.SFTypeCounter
            If Me.SFTypeObj(i).ModelItemType = Oldnr Then
                Me.SFTypeObj(i).ModelItemType = Newnr
            End If
        Next
    End Sub

    ''' <summary>
    ''' Compares origCardSlot with each card's library id within the named library; when e is
    ''' Nothing the title is ignored, otherwise the card's Title must match as well.
    ''' </summary>
    Function FindActionCard(ByRef e As ActionCardClass, origCardSlot As Integer, libname As String) As Integer
        Dim i As Integer

        If IsNothing(e) Then
            For i = 0 To ActionCardCounter
                If Me.ActionCardObj(i).LibId.libSlot > -1 AndAlso Me.LibraryObj(Me.ActionCardObj(i).LibId.libSlot).name = libname AndAlso Me.ActionCardObj(i).LibId.id = origCardSlot Then
                    Return i
                End If
            Next
        Else
            For i = 0 To ActionCardCounter
                If Me.ActionCardObj(i).LibId.libSlot > -1 AndAlso Me.LibraryObj(Me.ActionCardObj(i).LibId.libSlot).name = libname AndAlso (Me.ActionCardObj(i).Title = e.Title And Me.ActionCardObj(i).LibId.id = origCardSlot) Then
                    Return i
                End If
            Next
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Appends a default action card at the end; no id or library id is assigned here.
    ''' </summary>
    Sub AddActionCard()
        ActionCardCounter += 1

        ReDim Preserve ActionCardObj(ActionCardCounter)
        ActionCardObj(ActionCardCounter) = New ActionCardClass()
    End Sub


End Class
