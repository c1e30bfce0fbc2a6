' Keeps DataClass's lists of landscape types, libraries, library variables, road types, river
' types and areas consistent when entries are renumbered or removed. Each list is an array paired
' with a counter holding its last valid index, with -1 meaning empty. Add methods grow the array
' by one. Remove methods first call the matching Change...Nr with -1 to clear or delete everything
' that refers to the index being dropped. They then shift later entries down and call
' Change...Nr(i + 1, i) for each, and these Change...Nr methods walk the maps' hexes, string
' lists, library variables and other lists, rewriting stored indices or, for -1, removing
' dependents. Removals therefore cascade through RemoveLibVar, RemoveHistoricalUnit and similar
' methods, while the finders do linear searches and return -1 when nothing matches.
Partial Public Class DataClass
    Implements Runtime.Serialization.ISerializable


    ''' <summary>
    ''' Rewrites every stored reference to landscape type Oldnr so it reads Newnr. With Newnr = -1
    ''' the type is being dropped, so dependent library variables and override entries are deleted
    ''' and sprite numbers tied to the type are reset to 0. LandscapeTypeObj itself is not moved
    ''' here.
    ''' </summary>
    Public Sub ChangeLandscapeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim i As Integer
        Dim k As Integer
        Dim m As Integer, l As Integer
        For m = 0 To StringListCounter
            For k = 0 To StringListObj(m).Width
                For l = 0 To StringListObj(m).Length
                    ' Only columns typed LandscapeId are touched, and empty cells are skipped so
                    ' blanks stay blank. Every non-empty cell in such a column is parsed with Val
                    ' and written back, so it is rewritten even when it doesn't match; e.g. with
                    ' Oldnr 4 and Newnr -1, "4" becomes "-1" and "7" stays "7".
                    If StringListObj(m).ColValueType(k) = NewEnums.LibVarValueType.LandscapeId AndAlso StringListObj(m).Data(l, k).Length > 0 Then
                        i = Val(StringListObj(m).Data(l, k))
                        If i = Oldnr Then i = Newnr
                        StringListObj(m).Data(l, k) = i.ToString
                    End If
                Next
            Next
        Next

        ' Runs downward because RemoveLibVar shifts later variables down one slot, and counting up
        ' would skip the entry moved into k. This pass handles variables attached to the landscape
        ' type itself.
        For k = LibVarCounter To 0 Step -1
            If LibVarObj(k).type = NewEnums.LibVarType.Landscape And LibVarObj(k).instanceId.id = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(k)
                Else
                    LibVarObj(k).instanceId.id = Newnr
                End If
            End If
        Next
        ' This second pass covers variables whose value holds a landscape id; only variables with
        ' an instance (id > -1) are considered.
        For k = LibVarCounter To 0 Step -1
            If LibVarObj(k).instanceId.id > -1 And LibVarObj(k).valueType = NewEnums.LibVarValueType.LandscapeId And LibVarObj(k).value = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(k)
                Else
                    LibVarObj(k).value = Newnr
                End If
            End If
        Next
        Dim l1 As Integer
        ' All maps are scanned, both the base landscape layer and the special layer. With Newnr =
        ' -1 the hex loses its type and its sprite index falls back to 0, since the old sprite
        ' index belonged to the removed type.
        For i1 = 0 To MapCounter
            For k1 = 0 To MapObj(i1).MapWidth
                For l1 = 0 To MapObj(i1).MapHeight
                    If MapObj(i1).HexObj(k1, l1).LandscapeType = Oldnr Then
                        MapObj(i1).HexObj(k1, l1).LandscapeType = Newnr
                        If Newnr = -1 Then MapObj(i1).HexObj(k1, l1).SpriteNr = 0
                    End If
                    If MapObj(i1).HexObj(k1, l1).SpecialType = Oldnr Then
                        MapObj(i1).HexObj(k1, l1).SpecialType = Newnr
                        If Newnr = -1 Then MapObj(i1).HexObj(k1, l1).SpecialSprite = 0
                    End If
                Next
            Next
        Next
        ' Location types that overdraw with this landscape are redirected the same way, and their
        ' overdraw sprite is reset to 0 on removal.
        For i = 0 To LocTypeCounter
            If LocTypeObj(i).OverdrawLTNr = Oldnr Then
                LocTypeObj(i).OverdrawLTNr = Newnr
                If Newnr = -1 Then LocTypeObj(i).OverdrawSpriteNr = 0
            End If
        Next
        Dim bb As Integer
        For i = 0 To LandscapeTypeCounter
            ' Override lists are walked from the top because RemoveOverride shifts the remaining
            ' entries down; on removal the entry is dropped rather than set to -1.
            For bb = LandscapeTypeObj(i).OverridesCount To 0 Step -1
                If LandscapeTypeObj(i).OverridesType(bb) = Oldnr Then
                    If Newnr = -1 Then
                        LandscapeTypeObj(i).RemoveOverride(bb)
                    Else
                        LandscapeTypeObj(i).OverridesType(bb) = Newnr
                    End If
                End If
            Next
            For bb = LandscapeTypeObj(i).OverridesCount2 To 0 Step -1
                If LandscapeTypeObj(i).OverridesType2(bb) = Oldnr Then
                    If Newnr = -1 Then
                        LandscapeTypeObj(i).RemoveOverride2(bb)
                    Else
                        LandscapeTypeObj(i).OverridesType2(bb) = Newnr
                    End If
                End If
            Next
        Next
        For i = 0 To LandscapeTypeCounter
            ' ExtraExterior is simply set to Newnr, so on removal it becomes -1 instead of being
            ' deleted.
            If LandscapeTypeObj(i).ExtraExterior = Oldnr Then LandscapeTypeObj(i).ExtraExterior = Newnr
            If LandscapeTypeObj(i).OverridesCount > -1 Then
                For bb = LandscapeTypeObj(i).OverridesCount To 0 Step -1
                    If LandscapeTypeObj(i).OverridesType(bb) = Oldnr Then
                        If Newnr = -1 Then
                            LandscapeTypeObj(i).RemoveOverride(bb)
                        Else
                            LandscapeTypeObj(i).OverridesType(bb) = Newnr
                        End If
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Deletes basic sprite nr of landscape type ltnr: its file names are cleared, its bitmaps are
    ''' freed from BitmapStore, and then the gap is closed. Example: with sprites 0..3 and nr = 1,
    ''' hexes on sprite 1 drop to 0; sprite 2 moves to slot 1 and its hexes follow 2→1; sprite 3
    ''' moves to 2; the arrays shrink to 0..2.
    ''' </summary>
    Public Sub RemoveLandscapeBasicSprite(ByVal ltnr As Integer, ByVal nr As Integer)
        Dim i As Integer
        LandscapeTypeObj(ltnr).BasicSpriteFileName(nr) = ""
        LandscapeTypeObj(ltnr).BasicSpriteFileName2(nr) = ""
        LandscapeTypeObj(ltnr).BasicPicFileName(nr) = ""
        BitmapStore.RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicSpriteID(nr))
        BitmapStore.RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicSpriteID2(nr))
        BitmapStore.RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicPicID(nr))
        LandscapeTypeObj(ltnr).BasicSpriteID(nr) = -1
        LandscapeTypeObj(ltnr).BasicPicID(nr) = -1
        LandscapeTypeObj(ltnr).PlotLast(nr) = False
        ' Must run before the shift, because once sprite nr+1 is renumbered to nr, hexes that used
        ' the removed sprite could no longer be told apart from those that moved.
        ChangeLandscapeSpriteNr(ltnr, nr, -1)
        If nr < LandscapeTypeObj(ltnr).BasicSpriteCounter Then
            ' Ascending order matters: slot i has already been emptied, or vacated by the previous
            ' step, before index i + 1 is rewritten to i, so no two sprite numbers merge.
            For i = nr To LandscapeTypeObj(ltnr).BasicSpriteCounter - 1
                LandscapeTypeObj(ltnr).BasicSpriteFileName(i) = LandscapeTypeObj(ltnr).BasicSpriteFileName(i + 1)
                LandscapeTypeObj(ltnr).BasicSpriteFileName2(i) = LandscapeTypeObj(ltnr).BasicSpriteFileName2(i + 1)
                LandscapeTypeObj(ltnr).BasicSpriteID(i) = LandscapeTypeObj(ltnr).BasicSpriteID(i + 1)
                LandscapeTypeObj(ltnr).BasicSpriteID2(i) = LandscapeTypeObj(ltnr).BasicSpriteID2(i + 1)
                LandscapeTypeObj(ltnr).BasicPicFileName(i) = LandscapeTypeObj(ltnr).BasicPicFileName(i + 1)
                LandscapeTypeObj(ltnr).BasicPicID(i) = LandscapeTypeObj(ltnr).BasicPicID(i + 1)
                LandscapeTypeObj(ltnr).PlotLast(i) = LandscapeTypeObj(ltnr).PlotLast(i + 1)
                ChangeLandscapeSpriteNr(ltnr, i + 1, i)
            Next i
        End If
        ' ReDim Preserve keeps the surviving entries and drops the last slot, which is now a
        ' duplicate. All seven parallel arrays stay at length BasicSpriteCounter + 1.
        LandscapeTypeObj(ltnr).BasicSpriteCounter = LandscapeTypeObj(ltnr).BasicSpriteCounter - 1
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteFileName(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteFileName2(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteID(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteID2(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicPicFileName(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicPicID(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).PlotLast(LandscapeTypeObj(ltnr).BasicSpriteCounter)
    End Sub
    ''' <summary>
    ''' Redirects hexes and location types that show sprite OldNr of landscape type LTnr. The base
    ''' and special layers of every map are each matched by their own type field, so a sprite index
    ''' changes only where it belongs to LTnr. NewNr = -1 means the sprite is gone, and index 0
    ''' takes its place.
    ''' </summary>
    Public Sub ChangeLandscapeSpriteNr(ByVal LTnr As Integer, ByVal OldNr As Integer, ByVal NewNr As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        For k = 0 To MapCounter
            For i = 0 To MapObj(k).MapWidth
                For j = 0 To MapObj(k).MapHeight
                    If MapObj(k).HexObj(i, j).LandscapeType = LTnr AndAlso MapObj(k).HexObj(i, j).SpriteNr = OldNr Then
                        If NewNr = -1 Then
                            MapObj(k).HexObj(i, j).SpriteNr = 0
                        Else
                            MapObj(k).HexObj(i, j).SpriteNr = NewNr
                        End If
                    End If
                    If MapObj(k).HexObj(i, j).SpecialType = LTnr AndAlso MapObj(k).HexObj(i, j).SpecialSprite = OldNr Then
                        If NewNr = -1 Then
                            MapObj(k).HexObj(i, j).SpecialSprite = 0
                        Else
                            MapObj(k).HexObj(i, j).SpecialSprite = NewNr
                        End If
                    End If
                Next j
            Next i
        Next k
        For i = 0 To LocTypeCounter
            If LocTypeObj(i).OverdrawLTNr = LTnr And LocTypeObj(i).OverdrawSpriteNr = OldNr Then
                If NewNr = -1 Then
                    LocTypeObj(i).OverdrawSpriteNr = 0
                Else
                    LocTypeObj(i).OverdrawSpriteNr = NewNr
                End If
            End If
        Next i
    End Sub
    ''' <summary>
    ''' A linear, case-sensitive search: the first library whose name equals libName wins, and -1
    ''' means none.
    ''' </summary>
    Public Function FindLibrary(ByVal libName As String) As Integer
        Dim n As Integer = 0
        While n <= LibraryCounter
            If LibraryObj(n).name = libName Then
                Return n
            End If
            n += 1
        End While
        Return -1
    End Function
    ''' <summary>
    ''' Uses the same search but returns the matched library's version rather than its index, or -1
    ''' when no name matches.
    ''' </summary>
    Public Function FindLibraryVersion(ByVal libName As String) As Integer
        Dim n As Integer = 0
        While n <= LibraryCounter
            If LibraryObj(n).name = libName Then
                Return LibraryObj(n).version
            End If
            n += 1
        End While
        Return -1
    End Function
    ''' <summary>
    ''' A case-insensitive variant in which both sides are lowercased before comparing.
    ''' </summary>
    Public Function FindLibraryLowCase(ByVal libName As String) As Integer
        libName = libName.ToLower
        Dim n As Integer = 0
        While n <= LibraryCounter
            If LCase(LibraryObj(n).name) = libName Then
                Return n
            End If
            n += 1
        End While
        Return -1
    End Function

    ''' <summary>
    ''' Appends an empty LibraryClass, whose index is LibraryCounter afterwards.
    ''' </summary>
    Public Sub AddLibrary()
        LibraryCounter += 1
        ReDim Preserve LibraryObj(LibraryCounter)
        LibraryObj(LibraryCounter) = New LibraryClass
    End Sub
    ''' <summary>
    ''' Removing a library cascades. ChangeLibraryNr(nr, -1) deletes every object belonging to it,
    ''' then the later libraries shift down and their slot numbers are renumbered i+1 to i in
    ''' ascending order. Example: with libraries 0..3 and nr = 1, library 1's content goes, 2
    ''' becomes 1, 3 becomes 2, and the counter ends at 2.
    ''' </summary>
    Public Sub RemoveLibrary(ByVal nr As Integer)
        ChangeLibraryNr(nr, -1)
        If nr < LibraryCounter Then
            For i = nr To LibraryCounter - 1
                LibraryObj(i) = LibraryObj(i + 1)
                ChangeLibraryNr(i + 1, i)
            Next i
        End If
        LibraryCounter = LibraryCounter - 1
        ' When the last library is removed the array keeps its old size, so code must go by
        ' LibraryCounter, not the array length.
        If LibraryCounter <> -1 Then ReDim Preserve LibraryObj(LibraryCounter)
    End Sub
    ''' <summary>
    ''' Moves every libSlot reference from Oldnr to Newnr across historical units, hexes, SFTypeObj,
    ''' people, regimes, events, string lists, pictures, reinforcements, action cards, predefined
    ''' units and library variables. With -1 the objects tagged with that library are removed
    ''' instead. Each loop over these lists runs downward so that removals, which shift later
    ''' entries, skip nothing.
    ''' </summary>
    Public Sub ChangeLibraryNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim i As Integer
        Dim i1 As Integer
        Dim k1 As Integer, l1 As Integer
        For i = HistoricalUnitCounter To 0 Step -1
            ' Before units of the removed library are deleted, each unit whose officer comes from
            ' another, surviving library gets a fresh unit appended. SwapOfficer is called between
            ' the two, and the fresh unit takes the officer's library id, so that data stays with
            ' a library that remains. New units land above i, so the descending loop never
            ' revisits them.
            If HistoricalUnitObj(i).LibId.libSlot = Oldnr AndAlso Newnr = -1 AndAlso (HistoricalUnitObj(i).OffLibId.libSlot > -1 And Not (HistoricalUnitObj(i).OffLibId.libSlot = Oldnr)) Then
                AddHistoricalUnit()
                TGame.ProcessingObj.SwapOfficer(HistoricalUnitObj(i).TempRegime, i, HistoricalUnitCounter, -1)
                HistoricalUnitObj(HistoricalUnitCounter).LibId = HistoricalUnitObj(i).OffLibId.Clone()
            End If
        Next i
        For i = HistoricalUnitCounter To 0 Step -1
            ' Applies the same rescue to units whose model master belongs to the removed library.
            If HistoricalUnitObj(i).ModelMaster > -1 AndAlso HistoricalUnitObj(HistoricalUnitObj(i).ModelMaster).LibId.libSlot = Oldnr AndAlso Newnr = -1 AndAlso (HistoricalUnitObj(i).OffLibId.libSlot > -1 And Not (HistoricalUnitObj(i).OffLibId.libSlot = Oldnr)) Then
                AddHistoricalUnit()
                TGame.ProcessingObj.SwapOfficer(HistoricalUnitObj(i).TempRegime, i, HistoricalUnitCounter, -1)
                HistoricalUnitObj(HistoricalUnitCounter).LibId = HistoricalUnitObj(i).OffLibId.Clone()
            End If
        Next i
        ' The units still tagged with Oldnr are now removed or renumbered.
        For i = HistoricalUnitCounter To 0 Step -1
            If HistoricalUnitObj(i).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveHistoricalUnit(i)
                Else
                    HistoricalUnitObj(i).LibId.libSlot = Newnr
                End If
            End If
        Next i

        For i = HistoricalUnitCounter To 0 Step -1
            ' For units whose officer comes from the removed library, SwapOfficer is called with a
            ' temporary unit that is then removed at once, so whatever SwapOfficer placed in it is
            ' discarded while unit i itself is kept.
            If HistoricalUnitObj(i).OffLibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    TGame.Data.AddHistoricalUnit()
                    TGame.ProcessingObj.SwapOfficer(HistoricalUnitObj(i).TempRegime, i, TGame.Data.HistoricalUnitCounter, -1)
                    TGame.Data.RemoveHistoricalUnit(TGame.Data.HistoricalUnitCounter)
                Else
                    HistoricalUnitObj(i).OffLibId.libSlot = Newnr
                End If
            End If
        Next i
        ' Only map 0's hexes are scanned here, and each hex's library variable list is walked from
        ' the top because RemoveHexLibVar shifts it.
        For i1 = 0 To MapObj(0).MapWidth
            For k1 = 0 To MapObj(0).MapHeight
                For l1 = MapObj(0).HexObj(i1, k1).HexLibVarCounter To 0 Step -1
                    If MapObj(0).HexObj(i1, k1).HexLibVarSlotNr(l1) = Oldnr Then
                        If Newnr = -1 Then
                            MapObj(0).HexObj(i1, k1).RemoveHexLibVar(l1)
                        Else
                            MapObj(0).HexObj(i1, k1).HexLibVarSlotNr(l1) = Newnr
                        End If
                    End If
                Next
            Next
        Next
        For i = SFTypeCounter To 0 Step -1
            If SFTypeObj(i).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveSFType(i)
                Else
                    SFTypeObj(i).LibId.libSlot = Newnr
                End If
            End If
        Next i
        For i = PeopleCounter To 0 Step -1
            If PeopleObj(i).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemovePeople(i)
                Else
                    PeopleObj(i).LibId.libSlot = Newnr
                End If
            End If
        Next i
        For i = RegimeCounter To 0 Step -1
            If RegimeObj(i).libId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveRegime(i)
                Else
                    RegimeObj(i).libId.libSlot = Newnr
                End If
            End If
        Next i

        For i = EventCounter To 0 Step -1
            If EventObj(i).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveEvent(i)
                Else
                    EventObj(i).LibId.libSlot = Newnr
                End If
            End If
        Next i

        For i = StringListCounter To 0 Step -1
            If StringListObj(i).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveStringList(i)
                Else
                    StringListObj(i).LibId.libSlot = Newnr
                End If
            End If
        Next i

        For i = EventPicCounter To 0 Step -1
            If eventPicLibId(i).libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveEventPic(i)
                Else
                    eventPicLibId(i).libSlot = Newnr
                End If
            End If
        Next i
        For i = SmallPicCounter To 0 Step -1
            If SmallLibId(i).libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveSmallPic(i)
                Else
                    SmallLibId(i).libSlot = Newnr
                End If
            End If
        Next i

        For i = ReinfCounter To 0 Step -1
            If ReinfLibId(i).libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveReinf(i)
                Else
                    ReinfLibId(i).libSlot = Newnr
                End If
            End If
        Next i

        For i = ActionCardCounter To 0 Step -1
            If ActionCardObj(i).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveActionCard(i, False)
                Else
                    ActionCardObj(i).LibId.libSlot = Newnr
                End If
            End If
        Next i

        ' Only predefined units (PreDef > -1) are checked for a library link; other units are left
        ' alone.
        For i = UnitCounter To 0 Step -1
            If UnitObj(i).PreDef > -1 AndAlso UnitObj(i).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveUnit(i, Nothing, False)
                Else
                    UnitObj(i).LibId.libSlot = Newnr
                End If
            End If
        Next i
        For i = LibVarCounter To 0 Step -1
            If LibVarObj(i).libId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(i)
                Else
                    LibVarObj(i).libId.libSlot = Newnr
                End If
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Looks up a variable by tlv's name within the named library, ignoring case.
    ''' LibVarObj(n).libId.libSlot is used as an index into LibraryObj, so every variable must hold
    ''' a valid slot.
    ''' </summary>
    Public Function FindLibVar(ByRef tlv As LibVarClass, ByVal libName As String) As Integer
        libName = LCase(libName)
        Dim n As Integer = 0
        While n <= LibVarCounter
            If LCase(LibraryObj(LibVarObj(n).libId.libSlot).name) = libName Then
                If LCase(LibVarObj(n).name) = LCase(tlv.name) Then
                    Return n
                End If
            End If
            n += 1
        End While
        Return -1
    End Function
    ''' <summary>
    ''' Works like the overload above, except that an empty libName matches any library. Because
    ''' libvarname is ByRef and reassigned, the caller's string comes back lowercased.
    ''' </summary>
    Public Function FindLibVar(ByRef libvarname As String, ByVal libName As String) As Integer
        libvarname = libvarname.ToLower
        libName = libName.ToLower
        Dim n As Integer = 0
        While n <= LibVarCounter
            If LCase(LibraryObj(LibVarObj(n).libId.libSlot).name) = libName Or libName = "" Then
                If LCase(LibVarObj(n).name) = libvarname Then Return n
            End If
            n += 1
        End While
        Return -1
    End Function
    ''' <summary>
    ''' Appends a new variable tied to library libSlot.
    ''' </summary>
    Public Sub AddLibVar(ByVal libSlot As Integer)
        LibVarCounter += 1
        ReDim Preserve LibVarObj(LibVarCounter)
        LibVarObj(LibVarCounter) = New LibVarClass(libSlot)
    End Sub
    ''' <summary>
    ''' Uses the same compaction as RemoveLibrary: hex references to nr are removed first, then
    ''' later variables shift down and hex slot numbers follow i+1 to i.
    ''' </summary>
    Public Sub RemoveLibVar(ByVal nr As Integer)
        ChangeLibVarNr(nr, -1)
        If nr < LibVarCounter Then
            For i = nr To LibVarCounter - 1
                LibVarObj(i) = LibVarObj(i + 1)
                ChangeLibVarNr(i + 1, i)
            Next i
        End If
        LibVarCounter = LibVarCounter - 1
        If LibVarCounter <> -1 Then ReDim Preserve LibVarObj(LibVarCounter)
    End Sub
    ''' <summary>
    ''' Only hexes on map 0 hold the library variable references handled here, and the lists are
    ''' walked downward so that removals skip nothing.
    ''' </summary>
    Public Sub ChangeLibVarNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        For i = 0 To MapObj(0).MapWidth
            For j = 0 To MapObj(0).MapHeight
                For k = MapObj(0).HexObj(i, j).HexLibVarCounter To 0 Step -1
                    If MapObj(0).HexObj(i, j).HexLibVarSlotNr(k) = Oldnr Then
                        If Newnr = -1 Then
                            MapObj(0).HexObj(i, j).RemoveHexLibVar(k)
                        Else
                            MapObj(0).HexObj(i, j).HexLibVarSlotNr(k) = Newnr
                        End If
                    End If
                Next k
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' A new road type starts from RoadTypeClass(0) and loads its sprites immediately.
    ''' </summary>
    Public Sub AddRoadType()
        RoadTypeCounter += 1
        ReDim Preserve RoadTypeObj(RoadTypeCounter)
        RoadTypeObj(RoadTypeCounter) = New RoadTypeClass(0)
        RoadTypeObj(RoadTypeCounter).LoadSprites()
    End Sub
    ''' <summary>
    ''' Kill runs first on the type being dropped. References are then cleared with ChangeRoadNr(nr,
    ''' -1), and later types shift down with their references renumbered.
    ''' </summary>
    Public Sub RemoveRoadType(ByVal nr As Integer)
        RoadTypeObj(nr).Kill()
        ChangeRoadNr(nr, -1)
        If nr < RoadTypeCounter Then
            For i = nr To RoadTypeCounter - 1
                RoadTypeObj(i) = RoadTypeObj(i + 1)
                ChangeRoadNr(i + 1, i)
            Next i
        End If
        RoadTypeCounter = RoadTypeCounter - 1
        If RoadTypeCounter <> -1 Then ReDim Preserve RoadTypeObj(RoadTypeCounter)
    End Sub
    ''' <summary>
    ''' Handles the same three sources as ChangeLandscapeNr: RoadId string list columns, library
    ''' variables tied to or valued with a road id, and hexes. Unlike landscapes, hex road entries
    ''' are simply set to -1 on removal, with no sprite reset.
    ''' </summary>
    Public Sub ChangeRoadNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer, ir As Integer
        For k = 0 To StringListCounter
            For i = 0 To StringListObj(k).Width
                For j = 0 To StringListObj(k).Length
                    If StringListObj(k).ColValueType(i) = NewEnums.LibVarValueType.RoadId AndAlso StringListObj(k).Data(j, i).Length > 0 Then
                        ir = Val(StringListObj(k).Data(j, i))
                        If ir = Oldnr Then ir = Newnr
                        StringListObj(k).Data(j, i) = ir.ToString
                    End If
                Next
            Next
        Next

        For k = LibVarCounter To 0 Step -1
            If LibVarObj(k).type = NewEnums.LibVarType.Road And LibVarObj(k).instanceId.id = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(k)
                Else
                    LibVarObj(k).instanceId.id = Newnr
                End If
            End If
        Next
        For k = LibVarCounter To 0 Step -1
            If LibVarObj(k).instanceId.id > -1 And LibVarObj(k).valueType = NewEnums.LibVarValueType.RoadId And LibVarObj(k).value = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(k)
                Else
                    LibVarObj(k).value = Newnr
                End If
            End If
        Next
        For k = 0 To MapCounter
            For i = 0 To MapObj(k).MapWidth
                For j = 0 To MapObj(k).MapHeight
                    ' Each hex holds six road slots, checked one by one; e.g. with Oldnr 2 and
                    ' Newnr -1, every slot holding 2 ends up holding -1.
                    For ir = 0 To 5
                        If MapObj(k).HexObj(i, j).RoadType(ir) = Oldnr Then MapObj(k).HexObj(i, j).RoadType(ir) = Newnr
                    Next ir
                Next j
            Next i
        Next k
    End Sub

    ''' <summary>
    ''' Works like AddRoadType, for rivers.
    ''' </summary>
    Public Sub AddRiverType()
        RiverTypeCounter += 1
        ReDim Preserve RiverTypeObj(RiverTypeCounter)
        RiverTypeObj(RiverTypeCounter) = New RiverTypeClass(0)
        RiverTypeObj(RiverTypeCounter).LoadSprites()
    End Sub
    ''' <summary>
    ''' Follows RemoveRoadType: Kill, clear references, then shift and renumber.
    ''' </summary>
    Public Sub RemoveRiverType(ByVal nr As Integer)
        RiverTypeObj(nr).Kill()
        ChangeRiverNr(nr, -1)
        If nr < RiverTypeCounter Then
            For i = nr To RiverTypeCounter - 1
                RiverTypeObj(i) = RiverTypeObj(i + 1)
                ChangeRiverNr(i + 1, i)
            Next i
        End If
        RiverTypeCounter = RiverTypeCounter - 1
        If RiverTypeCounter <> -1 Then ReDim Preserve RiverTypeObj(RiverTypeCounter)
    End Sub
    ''' <summary>
    ''' Works like ChangeRoadNr, using RiverId columns, River-type variables and the six RiverType
    ''' slots per hex.
    ''' </summary>
    Public Sub ChangeRiverNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer, ir As Integer
        For k = 0 To StringListCounter
            For i = 0 To StringListObj(k).Width
                For j = 0 To StringListObj(k).Length
                    If StringListObj(k).ColValueType(i) = NewEnums.LibVarValueType.RiverId AndAlso StringListObj(k).Data(j, i).Length > 0 Then
                        ir = Val(StringListObj(k).Data(j, i))
                        If ir = Oldnr Then ir = Newnr
                        StringListObj(k).Data(j, i) = ir.ToString
                    End If
                Next
            Next
        Next

        For k = LibVarCounter To 0 Step -1
            If LibVarObj(k).type = NewEnums.LibVarType.River And LibVarObj(k).instanceId.id = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(k)
                Else
                    LibVarObj(k).instanceId.id = Newnr
                End If
            End If
        Next
        For k = LibVarCounter To 0 Step -1
            If LibVarObj(k).instanceId.id > -1 And LibVarObj(k).valueType = NewEnums.LibVarValueType.RiverId And LibVarObj(k).value = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(k)
                Else
                    LibVarObj(k).value = Newnr
                End If
            End If
        Next
        For k = 0 To MapCounter
            For i = 0 To MapObj(k).MapWidth
                For j = 0 To MapObj(k).MapHeight
                    For ir = 0 To 5
                        If MapObj(k).HexObj(i, j).RiverType(ir) = Oldnr Then MapObj(k).HexObj(i, j).RiverType(ir) = Newnr
                    Next ir
                Next j
            Next i
        Next k
    End Sub

    ''' <summary>
    ''' Each area also gets an ID from AreaIDCounter, which this code only increments. IDs are
    ''' therefore not handed out twice here, and they stop matching array indices once an area is
    ''' removed.
    ''' </summary>
    Public Sub AddArea()
        AreaCounter += 1
        ReDim Preserve AreaObj(AreaCounter)
        AreaObj(AreaCounter) = New AreaClass

        AreaIDCounter += 1
        AreaObj(AreaCounter).ID = AreaIDCounter
    End Sub
    ''' <summary>
    ''' Only the array is compacted: later areas shift down one index and keep their ID, and no
    ''' other data is renumbered here.
    ''' </summary>
    Public Sub RemoveArea(ByVal nr As Integer)
        If nr < AreaCounter Then
            For i = nr To AreaCounter - 1
                AreaObj(i) = AreaObj(i + 1)
            Next i
        End If
        AreaCounter = AreaCounter - 1
        If AreaCounter <> -1 Then ReDim Preserve AreaObj(AreaCounter)
    End Sub
End Class
