' Manages several parallel arrays on DataClass: historical units, regimes, string lists, research
' fields and location types. Each array is paired with a counter that holds its highest valid
' index, and -1 means the array is empty. Adding a record grows the array by one slot. Removing a
' record first renumbers every reference to the doomed index to -1, then shifts later records down
' one slot, telling a Change…Nr routine about each move so stored indexes stay aligned. Regime and
' research changes also resize the per-regime or per-field data held by hexes, regimes and SF
' types, so those lists stay as long as the arrays they index.
Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Returns the first index whose LibId points at a library with this name and whose LibId.id
    ''' equals his.ID, or -1 if none matches. Records with LibId.libSlot of -1 are skipped before
    ''' LibraryObj is indexed.
    ''' </summary>
    Public Function FindHistorical(ByRef his As HistoricalUnitClass, ByVal libName As String) As Integer
        For b As Integer = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(b).LibId.libSlot > -1 AndAlso LibraryObj(HistoricalUnitObj(b).LibId.libSlot).name = libName AndAlso HistoricalUnitObj(b).LibId.id = his.ID Then Return b
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Same search as FindHistorical, but compares against his.LibId.id instead of his.ID, so it
    ''' matches a record imported from the same library entry.
    ''' </summary>
    Public Function FindHistoricalFromSameLib(ByRef his As HistoricalUnitClass, ByVal libName As String) As Integer
        For b As Integer = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(b).LibId.libSlot > -1 AndAlso LibraryObj(HistoricalUnitObj(b).LibId.libSlot).name = libName AndAlso HistoricalUnitObj(b).LibId.id = his.LibId.id Then Return b
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Matches on OffLibId instead of LibId: the first record whose OffLibId names this library and
    ''' whose OffLibId.id equals his.ID.
    ''' </summary>
    Public Function FindOffHistorical(ByRef his As HistoricalUnitClass, ByVal libName As String) As Integer
        For b As Integer = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(b).OffLibId.libSlot > -1 AndAlso LibraryObj(HistoricalUnitObj(b).OffLibId.libSlot).name = libName AndAlso HistoricalUnitObj(b).OffLibId.id = his.ID Then Return b
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Looks up the record whose own LibId (in the named library) equals the id in his.OffLibId,
    ''' returning the first match or -1.
    ''' </summary>
    Public Function FindOffHistoricalBySameLib(ByRef his As HistoricalUnitClass, ByVal libName As String) As Integer
        For b As Integer = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(b).LibId.libSlot > -1 AndAlso LibraryObj(HistoricalUnitObj(b).LibId.libSlot).name = libName AndAlso HistoricalUnitObj(b).LibId.id = his.OffLibId.id Then Return b
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Appends an empty historical unit and gives it an ID one higher than both HistoricalIDCounter
    ''' and every existing ID.
    ''' </summary>
    Public Sub AddHistoricalUnit()
        HistoricalUnitCounter += 1
        ReDim Preserve HistoricalUnitObj(HistoricalUnitCounter)
        HistoricalUnitObj(HistoricalUnitCounter) = New HistoricalUnitClass
        ' Raises HistoricalIDCounter to the largest ID present before incrementing. Example:
        ' counter 4 with existing IDs 2, 7 and 5 gives 7, then the new unit gets 8.
        For b = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(b).ID >= HistoricalIDCounter Then HistoricalIDCounter = HistoricalUnitObj(b).ID
        Next
        HistoricalIDCounter += 1
        HistoricalUnitObj(HistoricalUnitCounter).ID = HistoricalIDCounter
    End Sub
    ''' <summary>
    ''' Deletion is bracketed by ThreadBlock and ThreadRelease so the array and counter are not seen
    ''' half-shifted.
    ''' </summary>
    Public Sub RemoveHistoricalUnit(ByVal nr As Integer)
        ThreadBlock()
        ' References to nr are cleared to -1 before any shifting. Otherwise they would be mixed up
        ' with references to records that later move into slot nr.
        ChangeHistoricalUnitNr(nr, -1, False)
        If nr < HistoricalUnitCounter Then
            ' Each record moves down one slot, and references to its old index b+1 are rewritten
            ' to b. Example: removing 2 from 0..4 moves 3 to 2 and 4 to 3.
            For b As Integer = nr To HistoricalUnitCounter - 1
                HistoricalUnitObj(b) = HistoricalUnitObj(b + 1)
                ChangeHistoricalUnitNr(b + 1, b, False)
            Next
        End If
        HistoricalUnitCounter -= 1
        ' When the last record is removed the counter becomes -1 and the array is left as it was,
        ' so the counter, not the array length, is authoritative.
        If HistoricalUnitCounter <> -1 Then ReDim Preserve HistoricalUnitObj(HistoricalUnitCounter)
        ThreadRelease()
    End Sub
    ''' <summary>
    ''' Rewrites stored historical-unit indexes from Oldnr to Newnr in regime history grids, units
    ''' and other historical units. Newnr of -1 means the unit is being deleted.
    ''' </summary>
    Public Sub ChangeHistoricalUnitNr(ByVal Oldnr As Integer, ByVal Newnr As Integer, Optional ByVal QuickMode As Boolean = False)
        QuickMode = True
        Dim tempVal As Integer
        If HistoricalUnitObj(Oldnr).TempRegime = 43 And Newnr = -1 Then
            tempVal = tempVal
        End If

        If Not QuickMode Then
            ' String-list columns typed as historical, model or officer ids are parsed with Val.
            ' Matching cells are rewritten with the new index, and non-empty cells are re-stored
            ' in their CStr form.
            For stringCounter As Integer = 0 To StringListCounter
                For x As Integer = 0 To StringListObj(stringCounter).Width
                    If StringListObj(stringCounter).ColValueType(x) = LibVarValueType.HistoricalUnitId Or StringListObj(stringCounter).ColValueType(x) = LibVarValueType.HistoricalUnitModelId Or StringListObj(stringCounter).ColValueType(x) = LibVarValueType.OfficerId Then
                        For y As Integer = 0 To StringListObj(stringCounter).Length
                            If StringListObj(stringCounter).Data(y, x).Length > 0 Then
                                tempVal = Val(StringListObj(stringCounter).Data(y, x))
                                If tempVal = Oldnr Then tempVal = Newnr
                                StringListObj(stringCounter).Data(y, x) = CStr(tempVal)
                                StringListObj(stringCounter).Data(y, x) = CStr(tempVal)
                            End If
                        Next
                    End If
                Next
            Next
            ' Library variables attached to this unit are found differently depending on whether
            ' the unit came from a library (match on its LibId) or was created locally (match on
            ' the raw index with libSlot -1). Library-linked ones are only removed, never
            ' renumbered.
            For a = LibVarCounter To 0 Step -1
                If HistoricalUnitObj(Oldnr).LibId.libSlot > -1 And (LibVarObj(a).type = LibVarType.HistoricalUnit Or LibVarObj(a).type = LibVarType.HistoricalUnitModel Or LibVarObj(a).type = LibVarType.Officer) And LibVarObj(a).instanceId.id = HistoricalUnitObj(Oldnr).LibId.id And LibVarObj(a).instanceId.libSlot = HistoricalUnitObj(Oldnr).LibId.libSlot Then
                    If Newnr = -1 Then RemoveLibVar(a)
                End If
                If HistoricalUnitObj(Oldnr).LibId.libSlot = -1 And (LibVarObj(a).type = LibVarType.HistoricalUnit Or LibVarObj(a).type = LibVarType.HistoricalUnitModel Or LibVarObj(a).type = LibVarType.Officer) And LibVarObj(a).instanceId.id = Oldnr And LibVarObj(a).instanceId.libSlot = -1 Then
                    If Newnr = -1 Then RemoveLibVar(a) Else LibVarObj(a).instanceId.id = Newnr
                End If
            Next
            ' Loops run from the top down because RemoveLibVar shifts later entries, and
            ' descending order keeps the not-yet-visited indexes valid.
            For a = LibVarCounter To 0 Step -1
                If LibVarObj(a).instanceId.id > -1 And (LibVarObj(a).valueType = LibVarValueType.HistoricalUnitId Or LibVarObj(a).valueType = LibVarValueType.HistoricalUnitModelId Or LibVarObj(a).valueType = LibVarValueType.OfficerId) And LibVarObj(a).value = Oldnr Then
                    If Newnr = -1 Then RemoveLibVar(a) Else LibVarObj(a).value = CDbl(Newnr)
                End If
            Next
        End If

        ' Only for product 7, each active human regime's map-0 history grid stores historical
        ' indexes per hex. Those are renumbered across the whole map.
        If Product = 7 Then
            For c = 0 To RegimeCounter
                If RegimeObj(c).AI = False And RegimeObj(c).Sleep = False Then
                    For a = 0 To MapObj(0).MapWidth
                        For b = 0 To MapObj(0).MapHeight
                            If RegimeObj(c).HistoryHis(0).Value(a, b) = Oldnr Then RegimeObj(c).HistoryHis(0).Value(a, b) = Newnr
                        Next
                    Next
                End If
            Next
        End If

        For c = UnitCounter To 0 Step -1
            If UnitObj(c).Historical = Oldnr Then UnitObj(c).Historical = Newnr
        Next

        ' ModelMaster and UseModelCounter are both treated as indexes into HistoricalUnitObj, so
        ' they follow the renumbering too.
        For c = HistoricalUnitCounter To 0 Step -1
            If HistoricalUnitObj(c).ModelMaster = Oldnr Then HistoricalUnitObj(c).ModelMaster = Newnr
            If HistoricalUnitObj(c).UseModelCounter = Oldnr Then HistoricalUnitObj(c).UseModelCounter = Newnr
        Next

    End Sub


    ''' <summary>
    ''' Finds the regime whose LibId comes from the named library and whose LibId.id equals reg.id.
    ''' Returns the first index or -1.
    ''' </summary>
    Public Function FindRegime(ByRef reg As RegimeClass, ByVal libName As String) As Integer
        For a As Integer = 0 To RegimeCounter
            If RegimeObj(a).libId.libSlot > -1 AndAlso LibraryObj(RegimeObj(a).libId.libSlot).name = libName AndAlso RegimeObj(a).libId.id = reg.id Then Return a
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Ignores libName and matches only on Name, returning the first regime with an equal name.
    ''' </summary>
    Public Function FindRegimeFromSameLib(ByRef reg As RegimeClass, ByVal libName As String) As Integer
        For a As Integer = 0 To RegimeCounter
            If RegimeObj(a).Name = reg.Name Then Return a
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Appends a regime at index RegimeCounter, then widens every hex and every older regime so
    ''' their per-regime arrays cover the new index.
    ''' </summary>
    Public Sub AddRegime(Optional noRedimNecc As Boolean = False, Optional tMinimumDataUsage As Boolean = False)
        ThreadBlock()
        RegimeCounter += 1
        ReDim Preserve RegimeObj(RegimeCounter)
        ' The regime receives ResearchCounter so it can size its research data. Its id comes from
        ' RegimeIdCounter, which only grows and is never reused.
        RegimeObj(RegimeCounter) = New RegimeClass(0, RegimeCounter, ResearchCounter, Me, tMinimumDataUsage)
        RegimeObj(RegimeCounter).LoadSprites()
        RegimeIdCounter += 1
        RegimeObj(RegimeCounter).id = RegimeIdCounter
        Dim tU As Integer = -1
        For d As Integer = 0 To RegimeCounter
            If Not RegimeObj(d).minimumDataUsage Then tU = d
        Next

        For c = 0 To MapCounter
            For a = 0 To MapObj(c).MapWidth
                For b = 0 To MapObj(c).MapHeight
                    ' Each hex adds regime slots one at a time until its RegimeCount reaches
                    ' RegimeCounter. Each new slot is told whether that regime keeps full data,
                    ' which is the negation of its minimumDataUsage.
                    Do Until MapObj(c).HexObj(a, b).RegimeCount >= RegimeCounter
                        MapObj(c).HexObj(a, b).UNUSED_addnewregime(MapObj(c).HexObj(a, b).RegimeCount + 1, Not RegimeObj(MapObj(c).HexObj(a, b).RegimeCount + 1).minimumDataUsage, noRedimNecc)
                    Loop
                    ' Marks the new regime's last-seen terrain, owner and sprite for this hex as
                    ' unknown (-1).
                    MapObj(c).HexObj(a, b).LastLT(RegimeCounter) = -1
                    MapObj(c).HexObj(a, b).LastReg(RegimeCounter) = -1
                    MapObj(c).HexObj(a, b).LastSpr(RegimeCounter) = -1
                Next
            Next
        Next

        ' Only older regimes need extending. The new one was built with RegimeCounter in its
        ' constructor.
        If RegimeCounter > 0 Then
            For a As Integer = 0 To RegimeCounter - 1
                RegimeObj(a).AddRegime()
            Next
        End If



        ' With noRedimNecc, every regime's last-seen entries up to RegimeFullCount are reset, not
        ' just the new one's.
        If noRedimNecc Then
            For c = 0 To MapCounter
                For a = 0 To MapObj(c).MapWidth
                    For b = 0 To MapObj(c).MapHeight
                        For r As Integer = 0 To MapObj(c).HexObj(a, b).RegimeFullCount
                            MapObj(c).HexObj(a, b).LastLT(r) = -1
                            MapObj(c).HexObj(a, b).LastReg(r) = -1
                            MapObj(c).HexObj(a, b).LastSpr(r) = -1
                        Next
                    Next
                Next
            Next
        End If
        ThreadRelease()
    End Sub
    ''' <summary>
    ''' Swaps regime regnr with regnr+1, using a temporary extra regime slot at the end as scratch
    ''' space for renumbering. Example: with regimes 0..4 and regnr 2, slot 5 is added, 3 goes to 5,
    ''' 2 to 3, and 5 back to 2, then slot 5 is removed.
    ''' </summary>
    Public Sub MoveRegimeHigher(ByVal regnr As Integer)
        AddRegime()

        ' After AddRegime, RegimeCounter points at the scratch slot. This test therefore requires
        ' regnr+1 to be an existing regime below it.
        If regnr < RegimeCounter - 1 Then
            RegimeObj(RegimeCounter) = RegimeObj(regnr + 1)
            ChangeRegimeNr(regnr + 1, RegimeCounter, False)
            ' Each ChangeRegimeNr runs before the matching object copy because it reads
            ' RegimeObj(Oldnr).libId, which must still be the moved regime.
            ChangeRegimeNr(regnr, regnr + 1, False)
            RegimeObj(regnr + 1) = RegimeObj(regnr)
            ChangeRegimeNr(RegimeCounter, regnr, False)
            RegimeObj(regnr) = RegimeObj(RegimeCounter)
        End If

        RemoveRegime(RegimeCounter)

        RegimeObj(regnr).LoadSprites()
        RegimeObj(regnr + 1).LoadSprites()

        ' Relations are stored by regime index in every regime, so the two columns are swapped
        ' after the regimes themselves trade places.
        For b As Integer = 0 To RegimeCounter
            Dim a As Integer = RegimeObj(b).RegimeRel(regnr + 1)
            RegimeObj(b).RegimeRel(regnr + 1) = RegimeObj(b).RegimeRel(regnr)
            RegimeObj(b).RegimeRel(regnr) = a
        Next
    End Sub
    ''' <summary>
    ''' Mirror of MoveRegimeHigher: swaps regnr with regnr-1 through a temporary scratch slot, then
    ''' swaps the RegimeRel columns.
    ''' </summary>
    Public Sub MoveRegimeLower(ByVal regnr As Integer)
        AddRegime(False, False)
        If regnr > 0 Then
            RegimeObj(RegimeCounter) = RegimeObj(regnr - 1)
            ChangeRegimeNr(regnr - 1, RegimeCounter, False)
            ChangeRegimeNr(regnr, regnr - 1, False)
            RegimeObj(regnr - 1) = RegimeObj(regnr)
            ChangeRegimeNr(RegimeCounter, regnr, False)
            RegimeObj(regnr) = RegimeObj(RegimeCounter)
        End If

        RemoveRegime(RegimeCounter)

        RegimeObj(regnr).LoadSprites()
        RegimeObj(regnr - 1).LoadSprites()

        For b As Integer = 0 To RegimeCounter
            Dim a As Integer = RegimeObj(b).RegimeRel(regnr - 1)
            RegimeObj(b).RegimeRel(regnr - 1) = RegimeObj(b).RegimeRel(regnr)
            RegimeObj(b).RegimeRel(regnr) = a
        Next

    End Sub
    ''' <summary>
    ''' Deletes regime nr. The flag is read first because Kill and the shift below change what
    ''' occupies slot nr.
    ''' </summary>
    Public Sub RemoveRegime(ByVal nr As Integer)
        ThreadBlock()
        Dim tMinDataUs As Boolean = RegimeObj(nr).minimumDataUsage

        RegimeObj(nr).Kill()

        ' Renumbering to -1 removes this regime's library variables, units and temporary
        ' historical units, and clears HQ on locations in its hexes, before anything shifts.
        ChangeRegimeNr(nr, -1)

        If nr < RegimeCounter Then
            For b As Integer = nr To RegimeCounter - 1
                RegimeObj(b) = RegimeObj(b + 1)
                ChangeRegimeNr(b + 1, b)
            Next
        End If

        For c As Integer = 0 To MapCounter
            For a As Integer = 0 To MapObj(c).MapWidth
                For b As Integer = 0 To MapObj(c).MapHeight
                    ' Hexes drop the column for nr. The saved flag tells them whether that regime
                    ' had full per-hex data to remove.
                    MapObj(c).HexObj(a, b).removeregime(Not tMinDataUs, nr)
                Next
            Next
        Next

        ' Runs over the already-shifted survivors before the counter drops, so each remaining
        ' regime loses its entry for nr.
        For a As Integer = 0 To RegimeCounter - 1
            RegimeObj(a).Removeregime(nr)
        Next

        RegimeCounter -= 1
        If RegimeCounter <> -1 Then ReDim Preserve RegimeObj(RegimeCounter)
        ThreadRelease()
    End Sub
    ''' <summary>
    ''' Replaces every stored reference to regime Oldnr with Newnr across library variables, map
    ''' hexes, history, units, item types, historical units and people. Newnr of -1 deletes or
    ''' clears dependents.
    ''' </summary>
    Public Sub ChangeRegimeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer, Optional ByVal QuickMode As Boolean = False)
        QuickMode = True
        Dim tempVal As Integer
        Dim y As Integer
        If Not QuickMode Then
            For a As Integer = 0 To StringListCounter
                For b As Integer = 0 To StringListObj(a).Width
                    For c As Integer = 0 To StringListObj(a).Length
                        If StringListObj(a).ColValueType(b) = LibVarValueType.RegimeId AndAlso StringListObj(a).Data(c, b).Length > 0 Then
                            tempVal = Val(StringListObj(a).Data(c, b))
                            If tempVal = Oldnr Then tempVal = Newnr
                            StringListObj(a).Data(c, b) = CStr(tempVal)
                        End If
                    Next
                Next
            Next
        End If

        For a = LibVarCounter To 0 Step -1
            ' Uses RegimeObj(Oldnr).libId, so Oldnr must still be a valid slot holding the regime
            ' being moved when this is called.
            If LibVarObj(a).type = LibVarType.Regime And LibVarObj(a).instanceId.id = RegimeObj(Oldnr).libId.id And LibVarObj(a).instanceId.libSlot = RegimeObj(Oldnr).libId.libSlot Then
                If Newnr = -1 Then RemoveLibVar(a) Else LibVarObj(a).instanceId.id = Newnr
            End If
        Next

        For a = LibVarCounter To 0 Step -1
            If LibVarObj(a).instanceId.id > -1 And LibVarObj(a).valueType = LibVarValueType.RegimeId And LibVarObj(a).value = Oldnr Then
                If Newnr = -1 Then RemoveLibVar(a) Else LibVarObj(a).value = CDbl(Newnr)
            End If
        Next


        ' Only when the regime is being removed does a hex it owns clear the HQ of its location,
        ' if it has one.
        For stringCounter = 0 To MapCounter
            For y = 0 To MapObj(stringCounter).MapWidth
                For x = 0 To MapObj(stringCounter).MapHeight
                    If MapObj(stringCounter).HexObj(y, x).Regime = Oldnr And Newnr = -1 Then
                        If MapObj(stringCounter).HexObj(y, x).Location > -1 Then LocObj(MapObj(stringCounter).HexObj(y, x).Location).HQ = -1
                    End If
                    If MapObj(stringCounter).HexObj(y, x).Regime = Oldnr Then MapObj(stringCounter).HexObj(y, x).Regime = Newnr
                    ' Once a game has started (Round above 0, product 6 or later), each hex's
                    ' last-known-owner column for Oldnr is copied to Newnr. Any last-known owner
                    ' equal to Oldnr is then renumbered.
                    If Product >= 6 And Round > 0 Then
                        tempVal = MapObj(stringCounter).HexObj(y, x).LastReg(Oldnr)
                        If Newnr <> -1 Then MapObj(stringCounter).HexObj(y, x).LastReg(Newnr) = tempVal
                        For stringCounterTWO As Integer = 0 To RegimeCounter
                            If MapObj(stringCounter).HexObj(y, x).LastReg(stringCounterTWO) = Oldnr Then MapObj(stringCounter).HexObj(y, x).LastReg(stringCounterTWO) = Newnr
                        Next
                    End If
                Next
            Next
        Next

        If Product >= 6 And Round > 0 Then
            If Not IsNothing(TGame.EditObj.HisOwner(0)) Then
                Try
                    For y = 0 To MapObj(0).MapWidth
                        For x = 0 To MapObj(0).MapHeight
                            If TGame.EditObj.HisOwner(0).Value(y, x) = Oldnr Then TGame.EditObj.HisOwner(0).Value(y, x) = Newnr
                        Next
                    Next
                Catch
                    y = y
                End Try
            End If
        End If

        ' Every hex is resized to RegimeCounter regimes. tU is the highest index of a regime
        ' without minimumDataUsage, or -1 if there is none.
        If Product >= 6 And Round > 0 Then
            Dim tU As Integer = -1
            For i = 0 To RegimeCounter
                If Not RegimeObj(i).minimumDataUsage Then tU = i
            Next
            For stringCounter = 0 To MapCounter
                For y = 0 To MapObj(stringCounter).MapWidth
                    For x = 0 To MapObj(stringCounter).MapHeight
                        MapObj(stringCounter).HexObj(y, x).redimRegime(RegimeCounter, tU)
                    Next
                Next
            Next
        End If

        For a = RegimeCounter To 0 Step -1
            If Round > 0 Then
                ' Per-regime history, including the ownership grid and step owners or attackers or
                ' defenders, is rewritten only after round 0.
                If RegimeObj(a).UberRegime = Oldnr Then RegimeObj(a).UberRegime = Newnr
                Try
                    If Not IsNothing(RegimeObj(a).HistoryOwner(0)) Then
                        For y = 0 To MapObj(0).MapWidth
                            For x = 0 To MapObj(0).MapHeight
                                If RegimeObj(a).HistoryOwner(0).Value(y, x) = Oldnr Then RegimeObj(a).HistoryOwner(0).Value(y, x) = Newnr
                            Next
                        Next
                    End If

                    For b = 0 To RegimeObj(a).HistoryStepCounter
                        If RegimeObj(a).HistoryStep(b).Ownership = Oldnr Then RegimeObj(a).HistoryStep(b).Ownership = Newnr
                        If RegimeObj(a).HistoryStep(b).LossAttReg = Oldnr Then RegimeObj(a).HistoryStep(b).LossAttReg = Newnr
                        If RegimeObj(a).HistoryStep(b).LossDefReg = Oldnr Then RegimeObj(a).HistoryStep(b).LossDefReg = Newnr
                    Next
                Catch
                    a = a
                End Try
            End If
        Next

        ' Units of a removed regime are deleted rather than orphaned. The loop descends because
        ' RemoveUnit shifts later units.
        For a = UnitCounter To 0 Step -1
            If UnitObj(a).Regime = Oldnr Then
                If Newnr = -1 Then RemoveUnit(a, Nothing, True) Else UnitObj(a).Regime = Newnr
            End If
        Next

        For a = 0 To ItemTypeCounter
            If ItemTypeObj(a).RegimeSpecific > -1 And ItemTypeObj(a).RegimeSpecific = Oldnr Then ItemTypeObj(a).RegimeSpecific = Newnr
        Next

        ' Historical units tied to a removed regime through TempRegime are deleted with
        ' RemoveHistoricalUnit, which shifts the array, hence the descending loop.
        For a = HistoricalUnitCounter To 0 Step -1
            If HistoricalUnitObj(a).TempRegime = Oldnr Then
                If Newnr = -1 Then RemoveHistoricalUnit(a) Else HistoricalUnitObj(a).TempRegime = Newnr
            End If
        Next

        For a = 0 To PeopleCounter
            If PeopleObj(a).RegCol = Oldnr Then PeopleObj(a).RegCol = Newnr
        Next

    End Sub

    ''' <summary>
    ''' Matches on library name, list Name and LibId.id against e.ID. All three must agree.
    ''' </summary>
    Public Function FindStringList(ByRef e As StringListClass, ByVal libname As String) As Integer
        For b As Integer = 0 To StringListCounter
            If StringListObj(b).LibId.libSlot > -1 AndAlso LibraryObj(StringListObj(b).LibId.libSlot).name = libname AndAlso StringListObj(b).Name = e.Name And StringListObj(b).LibId.id = e.ID Then Return b
        Next
        Return -1
    End Function
    ''' <summary>
    ''' StringIDCounter is bumped, then raised past every existing ID. Example: counter 3 and
    ''' existing IDs 2 and 9 give 10 for the new list.
    ''' </summary>
    Public Sub AddStringList()
        StringListCounter += 1
        StringIDCounter += 1
        For b As Integer = 0 To StringListCounter - 1
            If StringListObj(b).ID >= StringIDCounter Then StringIDCounter = StringListObj(b).ID + 1
        Next
        ReDim Preserve StringListObj(StringListCounter)
        StringListObj(StringListCounter) = New StringListClass(StringIDCounter)
    End Sub
    ''' <summary>
    ''' Regimes whose OfficerPool points at nr are reset to -1, then later lists shift down one
    ''' slot.
    ''' </summary>
    Public Sub RemoveStringList(ByVal nr As Integer)
        For a = 0 To RegimeCounter
            If RegimeObj(a).OfficerPool = nr Then RegimeObj(a).OfficerPool = -1
        Next
        If nr < StringListCounter Then
            For b As Integer = nr To StringListCounter - 1
                StringListObj(b) = StringListObj(b + 1)
            Next
        End If
        StringListCounter -= 1
        If StringListCounter <> -1 Then ReDim Preserve StringListObj(StringListCounter)
    End Sub

    ''' <summary>
    ''' Appends a research field and gives each regime and SF type a matching new research slot, so
    ''' their per-field arrays stay as long as ResearchObj.
    ''' </summary>
    Public Sub AddResearch()

        ResearchCounter += 1
        ReDim Preserve ResearchObj(ResearchCounter)
        ResearchObj(ResearchCounter) = New ResearchClass(0)
        ResearchObj(ResearchCounter).LoadSprites()

        For a As Integer = 0 To RegimeCounter
            RegimeObj(a).AddResField()
        Next
        For a As Integer = 0 To SFTypeCounter
            SFTypeObj(a).AddResField()
        Next
    End Sub

    ''' <summary>
    ''' Same remove-then-shift pattern as regimes. Per-field slots in regimes and SF types are
    ''' dropped only after the counter is lowered.
    ''' </summary>
    Public Sub RemoveResearch(ByVal nr As Integer)
        ResearchObj(nr).Kill()

        ChangeResearchNr(nr, -1)

        If nr < ResearchCounter Then
            For a As Integer = nr To ResearchCounter - 1
                ResearchObj(a) = ResearchObj(a + 1)
                ChangeResearchNr(a + 1, a)
            Next
        End If

        ResearchCounter -= 1

        For a As Integer = 0 To RegimeCounter
            RegimeObj(a).RemoveResField(nr)
        Next
        For a As Integer = 0 To SFTypeCounter
            SFTypeObj(a).RemoveResField(nr)
        Next

        If ResearchCounter <> -1 Then ReDim Preserve ResearchObj(ResearchCounter)
    End Sub
    ''' <summary>
    ''' Research indexes are stored in up to five needed fields per item type, five per location
    ''' type, two prerequisites per research field and ten model-research slots per SF type.
    ''' </summary>
    Public Sub ChangeResearchNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim c As Integer

        For a As Integer = 0 To ItemTypeCounter
            For b As Integer = 0 To 4
                If ItemTypeObj(a).ResFieldNeeded(b) = Oldnr Then ItemTypeObj(a).ResFieldNeeded(b) = Newnr
            Next
        Next
        For a As Integer = 0 To LocTypeCounter
            For b As Integer = 0 To 4
                If LocTypeObj(a).Research(b) = Oldnr Then LocTypeObj(a).Research(b) = Newnr
            Next
        Next
        For a As Integer = 0 To ResearchCounter
            If ResearchObj(a).PreReq = Oldnr Then ResearchObj(a).PreReq = Newnr
            If ResearchObj(a).PreReq2 = Oldnr Then ResearchObj(a).PreReq2 = Newnr
        Next
        For c = 0 To SFTypeCounter
            For b As Integer = 0 To 9
                If SFTypeObj(c).ModelResearch(b) = Oldnr Then SFTypeObj(c).ModelResearch(b) = Newnr
            Next
        Next
    End Sub

    ''' <summary>
    ''' Appends a location type with default settings and loads its sprites.
    ''' </summary>
    Public Sub AddLocType()

        LocTypeCounter += 1
        ReDim Preserve LocTypeObj(LocTypeCounter)
        LocTypeObj(LocTypeCounter) = New LocationTypeClass(0)
        LocTypeObj(LocTypeCounter).LoadSprites()

    End Sub

    ''' <summary>
    ''' Kills the type, clears references to nr with ChangeLocTypeNr, then shifts later types down,
    ''' renumbering each one as it moves.
    ''' </summary>
    Public Sub RemoveLocType(ByVal nr As Integer)
        LocTypeObj(nr).Kill()

        ChangeLocTypeNr(nr, -1)

        If nr < LocTypeCounter Then
            For a As Integer = nr To LocTypeCounter - 1
                LocTypeObj(a) = LocTypeObj(a + 1)
                ChangeLocTypeNr(a + 1, a)
            Next
        End If

        LocTypeCounter -= 1

        If LocTypeCounter <> -1 Then ReDim Preserve LocTypeObj(LocTypeCounter)
    End Sub
End Class
