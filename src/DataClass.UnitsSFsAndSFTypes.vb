' Maintains the scenario's position-indexed arrays of units, SFs, SF types and landscape types,
' each paired with a counter that holds its highest used index (-1 when empty). Adding appends one
' slot and grows the array. Removing kills the object, clears every link to its index, shifts the
' later slots down one and renumbers every stored link to them. Unit removal first deletes the
' unit's SFs, and SF type removal deletes every SF of that type, so these routines call into each
' other. The same file also offers library-based lookups, a serialization-based deep clone and a
' lock that spins on the shared game object.
Option Strict Off
Option Explicit On
Imports System.Math
Imports System.Web
Imports SharpDX
Imports System.Environment
Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Resets slots 0 through StringCounter to empty text, so TempString must already have at least
    ''' that many slots.
    ''' </summary>
    Sub SetDefaultTempStrings()
        For i = 0 To StringCounter
            TempString(i) = ""
        Next
    End Sub


    Function Clone() As DataClass
        ' Makes a deep copy by writing the whole object graph to a memory stream with
        ' BinaryFormatter and reading it back; any reachable object that is not serializable makes
        ' Serialize throw.
        Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream
        bf.Serialize(ms, Me)
        ' Rewinds the stream so Deserialize starts at the first byte written.
        ms.Position = 0
        Return CType(bf.Deserialize(ms), DataClass)
    End Function

    ''' <summary>
    ''' Returns the lowest unit index whose library has the name libName and whose library id equals
    ''' uni.PreDef, or -1 when none does.
    ''' </summary>
    Function FindUnit(ByRef uni As UnitClass, ByVal libName As String) As Integer

        For a = 0 To UnitCounter
            With UnitObj(a)
                ' A libSlot of -1 means no library, and such a unit is skipped before LibraryObj
                ' is indexed.
                If .LibId.libSlot > -1 Then
                    If LibraryObj(.LibId.libSlot).name = libName Then
                        If .LibId.id = uni.PreDef Then Return a
                    End If
                End If
            End With
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Linear scan that returns the lowest index whose PreDef equals id, or -1; a later unit with
    ''' the same PreDef is never reached.
    ''' </summary>
    Function FindPredef(ByVal id As Integer) As Integer
        For a = 0 To UnitCounter
            If UnitObj(a).PreDef = id Then Return a
        Next
        Return -1
    End Function


    ''' <summary>
    ''' Appends a new unit and returns its index, e.g. UnitCounter 4 gives index 5.
    ''' </summary>
    Function AddUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer

        UnitCounter = UnitCounter + 1
        ' AIUnitCounter is only raised here, so AIid keeps rising after removals and does not
        ' track the array index.
        AIUnitCounter = AIUnitCounter + 1
        ReDim Preserve UnitObj(UnitCounter)
        UnitObj(UnitCounter) = New UnitClass(0)
        UnitObj(UnitCounter).AIid = AIUnitCounter


        ' An x of -1 makes an off-map unit, which keeps the constructor's position and is added to
        ' no hex list.
        If x > -1 Then
            UnitObj(UnitCounter).X = x
            UnitObj(UnitCounter).Y = y
            UnitObj(UnitCounter).Map = map
        End If

        UnitObj(UnitCounter).LoadSprites()

        'reincooperate
        If x > -1 Then
            MapObj(map).HexObj(x, y).AddUnitToList(UnitCounter)
        End If

        Return UnitCounter

    End Function

    ''' <summary>
    ''' Deletes unit nr in a fixed order: recon update, historical pool, its SFs, kill, link
    ''' clearing, then the index shift.
    ''' </summary>
    Sub RemoveUnit(ByVal nr As Integer, Optional ByRef tgame As GameClass = Nothing, Optional ByVal deleteRegimeMod As Boolean = False)

        ' Recon and zone of control are recomputed while the unit still sits in its hex, using its
        ' own coordinates and regime; without a game object this step is skipped.
        If UnitObj(nr).X > -1 And Not IsNothing(tgame) Then
            tgame.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(UnitObj(nr).X, UnitObj(nr).Y, UnitObj(nr).Map, -1, -1, -1, UnitObj(nr).Regime, nr, True, False, True, 0)
        End If

        Dim UnitX As Integer = UnitObj(nr).X
        Dim UnitY As Integer = UnitObj(nr).Y
        Dim UnitMap As Integer = UnitObj(nr).Map

        'modificiere historicalunit pool
        If UnitObj(nr).Historical > -1 Then
            ' A historical unit that is not yet pooled and has a commander name goes back to the
            ' pool. A negative PP is added to ResPts, so PP -30 lowers them by 30. The UberRegime
            ' is charged when one is set, otherwise the unit's own regime.
            If Not HistoricalUnitObj(UnitObj(nr).Historical).Pool Then
                If Len(HistoricalUnitObj(UnitObj(nr).Historical).CommanderName) > 0 Then
                    'mach pp zams
                    If HistoricalUnitObj(UnitObj(nr).Historical).PP < 0 Then
                        If RegimeObj(UnitObj(nr).Regime).UberRegime > -1 Then
                            RegimeObj(RegimeObj(UnitObj(nr).Regime).UberRegime).ResPts += HistoricalUnitObj(UnitObj(nr).Historical).PP
                        Else
                            RegimeObj(UnitObj(nr).Regime).ResPts += HistoricalUnitObj(UnitObj(nr).Historical).PP
                        End If
                    End If
                    HistoricalUnitObj(UnitObj(nr).Historical).Pool = True
                    HistoricalUnitObj(UnitObj(nr).Historical).TempRegime = UnitObj(nr).Regime
                    ' TempRegime likewise prefers the UberRegime over the unit's own regime.
                    If RegimeObj(UnitObj(nr).Regime).UberRegime > -1 Then HistoricalUnitObj(UnitObj(nr).Historical).TempRegime = RegimeObj(UnitObj(nr).Regime).UberRegime
                End If
            End If
        End If

        If UnitObj(nr).SFCount > -1 Then
            Dim a As Integer
            ' Goes from the last entry down and reads SFList(a) again on each pass, because each
            ' RemoveSF renumbers the SF indices held in every unit's SFList.
            For a = UnitObj(nr).SFCount To 0 Step -1
                Dim nr2 As Integer = UnitObj(nr).SFList(a)
                RemoveSF(nr2)
            Next
        End If

        UnitObj(nr).Kill()

        ' Sets every link to nr, in hex lists and elsewhere, to -1 before any index moves.
        ChangeUnitNr(nr, -1, tgame, False, deleteRegimeMod)

        'remove Unit and change id
        Dim i As Integer
        ' The hex lists are renumbered here in a single map pass instead of once per shifted unit,
        ' e.g. removing 2 of 0..4 turns hex entries 3 and 4 into 2 and 3.
        If nr < UnitCounter Then
            For b = 0 To MapCounter
                For i = 0 To MapObj(b).MapWidth
                    For i3 = 0 To MapObj(b).MapHeight
                        If MapObj(b).HexObj(i, i3).UnitCounter > -1 Then
                            For i2 = 0 To MapObj(b).HexObj(i, i3).UnitCounter
                                If MapObj(b).HexObj(i, i3).UnitList(i2) > nr Then MapObj(b).HexObj(i, i3).UnitList(i2) -= 1
                            Next i2
                        End If
                    Next i3
                Next i
            Next b

            For i = nr To UnitCounter - 1
                UnitObj(i) = UnitObj(i + 1)
                ' Goes upward so that each new number is free when it is assigned: links to 3
                ' become 2, and only then links to 4 become 3. skipmap is True because the hex
                ' lists were already renumbered above.
                ChangeUnitNr(i + 1, i, tgame, True, deleteRegimeMod)
            Next i
        End If

        UnitCounter = UnitCounter - 1
        If UnitCounter < -1 Then UnitCounter = -1
        ' At -1 the array is not trimmed and keeps its old slot; UnitCounter alone marks it empty.
        If UnitCounter <> -1 Then ReDim Preserve UnitObj(UnitCounter)

    End Sub

    ''' <summary>
    ''' Rewrites every stored unit index equal to Oldnr to Newnr. A Newnr of -1 means deletion: list
    ''' entries are removed, not overwritten.
    ''' </summary>
    Sub ChangeUnitNr(ByVal Oldnr As Integer, ByVal Newnr As Integer, ByRef tgame As GameClass, ByVal skipmap As Boolean, Optional ByVal DeleteRegimeMode As Boolean = False)
        Dim i As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer

        ' The editor's selected, order and old unit follow the change, and so does the card target
        ' when se1_CardsCategory is 3 or 5.
        If Not IsNothing(tgame) Then
            If tgame.EditObj.UnitSelected > -1 Then
                If Oldnr = tgame.EditObj.UnitSelected Then tgame.EditObj.UnitSelected = Newnr
            End If
            If tgame.EditObj.OrderUnit > -1 Then
                If Oldnr = tgame.EditObj.OrderUnit Then tgame.EditObj.OrderUnit = Newnr
            End If
            If tgame.EditObj.OldUnit > -1 Then
                If Oldnr = tgame.EditObj.OldUnit Then tgame.EditObj.OldUnit = Newnr
            End If

            If tgame.EditObj.se1_CardsCategory = 3 Or tgame.EditObj.se1_CardsCategory = 5 Then
                If tgame.EditObj.se1_CardsTarget > -1 Then
                    If Oldnr = tgame.EditObj.se1_CardsTarget Then tgame.EditObj.se1_CardsTarget = Newnr
                End If
            End If
        End If


        'delete predef unit of historical
        If UnitObj(Oldnr).PreDef > -1 And Newnr = -1 Then
            ' On deletion only, each of a historical unit's ten SubParts slots that holds this
            ' unit's PreDef is set to -1.
            For i = 0 To HistoricalUnitCounter
                For i2 = 0 To 9
                    If HistoricalUnitObj(i).SubParts(i2) = UnitObj(Oldnr).PreDef Then
                        HistoricalUnitObj(i).SubParts(i2) = -1
                    End If
                Next
            Next
        End If
        If Not skipmap Then
            For b = 0 To MapCounter
                For i = 0 To MapObj(b).MapWidth
                    For i3 = 0 To MapObj(b).MapHeight
                        If MapObj(b).HexObj(i, i3).UnitCounter > -1 Then
                            For i2 = 0 To MapObj(b).HexObj(i, i3).UnitCounter
                                If MapObj(b).HexObj(i, i3).UnitList(i2) = Oldnr Then
                                    If Newnr = -1 Then
                                        MapObj(b).HexObj(i, i3).RemoveUnitFromList(Oldnr)
                                    Else
                                        MapObj(b).HexObj(i, i3).UnitList(i2) = Newnr
                                    End If
                                    ' After the first match in a hex, the jump moves straight on
                                    ' to the next hex.
                                    GoTo ContUnitChange
                                End If
                            Next i2
                        End If
ContUnitChange:
                    Next i3
                Next i
            Next b
        End If

        ' Every unit field that can name another unit is rewritten: HQ, TempCapHQ, OnBoard,
        ' attachedTo, the passenger and transport lists, and the HQ of its AI plan.
        For i = 0 To UnitCounter
            If UnitObj(i).HQ = Oldnr Then UnitObj(i).HQ = Newnr
            If UnitObj(i).TempCapHQ = Oldnr Then UnitObj(i).TempCapHQ = Newnr
            If UnitObj(i).OnBoard = Oldnr Then UnitObj(i).OnBoard = Newnr
            If UnitObj(i).PassengerCounter > -1 Then
                For i2 = 0 To UnitObj(i).PassengerCounter
                    If UnitObj(i).PassengerList(i2) = Oldnr Then
                        If Newnr = -1 Then
                            UnitObj(i).RemovePassenger(Oldnr)
                        Else
                            UnitObj(i).PassengerList(i2) = Newnr
                        End If
                    End If
                Next
            End If
            If UnitObj(i).attachedTo = Oldnr Then UnitObj(i).attachedTo = Newnr
            If UnitObj(i).TransportCounter > -1 Then
                For i2 = 0 To UnitObj(i).TransportCounter
                    If UnitObj(i).TransportList(i2) = Oldnr Then
                        If Newnr = -1 Then
                            UnitObj(i).RemoveTransport(Oldnr)
                        Else
                            UnitObj(i).TransportList(i2) = Newnr
                        End If
                    End If
                Next
            End If
            If Not IsNothing(UnitObj(i).AIPlanRef) Then
                If UnitObj(i).AIPlanRef.HQ = Oldnr Then UnitObj(i).AIPlanRef.HQ = Newnr
            End If
        Next

        'aiobj
        If Not DeleteRegimeMode Then
            ' In DeleteRegimeMode the old AI plans and the NewAI move and enemy matrices are left
            ' as they are. Otherwise those matrices are updated in slots 1 to 90, and only when
            ' UseAI is 1.
            If Not IsNothing(tgame) Then
                If Not IsNothing(tgame.AIObj) Then
                    For i = 0 To tgame.AIObj.TPlanCount
                        If Not IsNothing(tgame.AIObj.TPlanObj(i)) Then
                            If tgame.AIObj.TPlanObj(i).HQ = Oldnr Then tgame.AIObj.TPlanObj(i).HQ = Newnr
                        End If
                    Next
                End If

                'NewAI
                If tgame.Data.UseAI = 1 Then
                    For i = 1 To 90
                        If tgame.NewAIObj.MoveMatrixUnit(i) = Oldnr Then tgame.NewAIObj.MoveMatrixUnit(i) = Newnr
                        If tgame.NewAIObj.EnemyMatrixUnit(i) = Oldnr Then tgame.NewAIObj.EnemyMatrixUnit(i) = Newnr
                    Next
                End If
            End If
        End If

        'Hq's for locations
        For i = 0 To LocCounter
            ' Location HQ links follow too, so deleting an HQ unit leaves its locations with HQ
            ' -1.
            If LocObj(i).HQ = Oldnr Then LocObj(i).HQ = Newnr
        Next

    End Sub


    ''' <summary>
    ''' Appends a new SF, adds its index to unit unr's list and returns the index; unr must be a
    ''' valid unit.
    ''' </summary>
    Function AddSF(ByVal unr As Integer) As Integer
        SFCounter = SFCounter + 1
        ReDim Preserve SFObj(SFCounter)
        SFObj(SFCounter) = New SFClass(0)
        SFObj(SFCounter).LoadSprites()

        UnitObj(unr).AddSF(SFCounter)

        Return SFCounter

    End Function


    ''' <summary>
    ''' Deletes SF nr: it is first dropped from its unit's list, then the later SFs shift down one
    ''' slot.
    ''' </summary>
    Sub RemoveSF(ByVal nr As Integer)
        Dim i As Integer

        SFObj(nr).Kill()
        ChangeSFNr(nr, -1)

        If nr < SFCounter Then
            For i = nr To SFCounter - 1
                SFObj(i) = SFObj(i + 1)
            Next i
            ' One pass lowers every stored SF index above nr, e.g. removing 3 of 0..5 turns list
            ' entries 4 and 5 into 3 and 4.
            MassChangeSFNr(nr + 1)
        End If

        SFCounter = SFCounter - 1
        ' At -1 the array keeps its old size and only SFCounter marks it empty.
        If SFCounter <> -1 Then ReDim Preserve SFObj(SFCounter)

    End Sub

    Sub MassChangeSFNr(ByVal FromNr As Integer)
        Dim i As Integer
        Dim i2 As Integer
        If UnitCounter > -1 Then
            For i = 0 To UnitCounter
                If UnitObj(i).SFCount > -1 Then
                    For i2 = 0 To UnitObj(i).SFCount
                        ' Every index at or above FromNr drops by one, so FromNr must be the first
                        ' index that moved.
                        If UnitObj(i).SFList(i2) >= FromNr Then
                            UnitObj(i).SFList(i2) = UnitObj(i).SFList(i2) - 1
                        End If
                    Next
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Stops at the first SFList entry equal to Oldnr in any unit, so an SF index is expected in
    ''' one unit's list only.
    ''' </summary>
    Sub ChangeSFNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim i As Integer
        Dim i2 As Integer
        If UnitCounter > -1 Then
            For i = 0 To UnitCounter
                If UnitObj(i).SFCount > -1 Then
                    For i2 = 0 To UnitObj(i).SFCount
                        If UnitObj(i).SFList(i2) = Oldnr Then
                            If Newnr = -1 Then
                                UnitObj(i).RemoveSF(Oldnr)
                                Exit Sub
                            Else
                                UnitObj(i).SFList(i2) = Newnr
                                Exit Sub
                            End If
                        End If
                    Next
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Returns the lowest matching SF type index within library libName, or -1.
    ''' </summary>
    Function FindSFType(ByRef sft As SFTypeClass, ByVal libName As String, Optional ByVal thisIsHistoricalImport As Boolean = False) As Integer

        'now get the pure sftypeid, since this function might deliver unexpected results with parentid, since the parentId of a newly added or manipulated sf-type is always the original libid
        'okay, in the historical import section I however must use the libId.id since the sequence-based parentId is still missing from lib to scen
        For i = 0 To SFTypeCounter
            If SFTypeObj(i).LibId.libSlot > -1 Then
                If LibraryObj(SFTypeObj(i).LibId.libSlot).name = libName Then

                    If thisIsHistoricalImport Then
                        If SFTypeObj(i).LibId.id = sft.LibId.id Then Return i
                    Else
                        If SFTypeObj(i).LibId.id = sft.Id Or SFTypeObj(i).LibId.id = sft.LibId.id Then Return i
                    End If
                End If
            End If
        Next

        Return -1
    End Function
    ''' <summary>
    ''' Returns the lowest SF type index whose library is named libName and whose library id equals
    ''' libId, or -1.
    ''' </summary>
    Function FindSFType(ByVal libName As String, ByVal libId As Integer) As Integer
        Dim i As Integer
        For i = 0 To SFTypeCounter
            If SFTypeObj(i).LibId.libSlot > -1 Then
                If LibraryObj(SFTypeObj(i).LibId.libSlot).name = libName Then
                    If SFTypeObj(i).LibId.id = libId Then Return i
                End If
            End If
        Next

        Return -1
    End Function

    Function FindSFTypeAlien(ByVal libName As String, ByVal libId As Integer, ByVal buildGround As Integer) As Integer

        'New: if more than 1 type exists with same libId the most fitting is chosen
        Dim tid As Integer = -1
        Dim i As Integer
        Dim tsl As New SimpleList

        For i = 0 To SFTypeCounter
            If SFTypeObj(i).LibId.libSlot > -1 Then
                If LibraryObj(SFTypeObj(i).LibId.libSlot).name = libName Then
                    ' Types with SFTypeVar(9) of 1 or more are never candidates.
                    If SFTypeObj(i).LibId.id = libId AndAlso SFTypeObj(i).SFTypeVar(9) < 1 Then
                        tid = i

                        ' A type whose SFTypeVar(7) equals buildGround enters with weight 10000
                        ' and any other with weight 10, a 1000 to 1 weighting. With a buildGround
                        ' below 1, every candidate gets 10000.
                        If SFTypeObj(i).SFTypeVar(7) = buildGround Or buildGround < 1 Then
                            tsl.AddWeight(i, 10000, 0, 0, 0, 0, 0, True, False, False)
                        Else
                            tsl.AddWeight(i, 10, 0, 0, 0, 0, 0, True, False, False)
                        End If

                    End If
                End If
            End If
        Next

        If tsl.Counter > -1 Then
            ' The result comes from GetRandomIdbasedOnWeight over the weighted candidates, so
            ' repeated calls with the same input can return different types.
            Dim i2 As Integer = tsl.GetRandomIdbasedOnWeight
            Return i2
        End If
        If tid > -1 Then Return tid

        Return -1
    End Function


    ''' <summary>
    ''' Appends a new SF type sized to the current landscape and research counts. Unless temporary
    ''' is set, the per-regime statistics grow as well, and the new type gets a fresh Id.
    ''' </summary>
    Sub AddSFType(Optional ByVal temporary As Boolean = False)
        Dim SPresentTemp(,) As Object
        Dim SLossTemp(,) As Object
        Dim SKillTemp(,) As Object
        Dim SASKilledTemp() As Object
        Dim i As Integer
        Dim i2 As Integer
        Dim i3 As Integer


        SFTypeCounter = SFTypeCounter + 1
        ReDim Preserve SFTypeObj(SFTypeCounter)
        SFTypeObj(SFTypeCounter) = New SFTypeClass(0, LandscapeTypeCounter, ResearchCounter)
        SFTypeObj(SFTypeCounter).LoadSprites()

        ' Before the first round, or for a temporary type, the regime statistics arrays are not
        ' grown.
        If Round > 0 And temporary = False Then
            ' ReDim Preserve can only change the last dimension, so adding a type row means
            ' copying into temporaries, redimensioning and copying back.
            ReDim SKillTemp(SFTypeCounter, Round + 1)
            ReDim SLossTemp(SFTypeCounter, Round + 1)
            ReDim SPresentTemp(SFTypeCounter, Round + 1)
            ReDim SASKilledTemp(SFTypeCounter)
            For i = 0 To RegimeCounter
                ' The copy is bounded by the regime's old array size, and the temporaries are
                ' refilled for each regime.
                For i2 = 0 To RegimeObj(i).SKills.GetUpperBound(0)
                    For i3 = 0 To Round + 1
                        SKillTemp(i2, i3) = RegimeObj(i).SKills(i2, i3)
                        SLossTemp(i2, i3) = RegimeObj(i).SLoss(i2, i3)
                        SPresentTemp(i2, i3) = RegimeObj(i).SPresent(i2, i3)
                    Next
                    SASKilledTemp(i2) = RegimeObj(i).SASKilled(i2)
                Next i2
                ReDim RegimeObj(i).SKills(SFTypeCounter, Round + 1)
                ReDim RegimeObj(i).SLoss(SFTypeCounter, Round + 1)
                ReDim RegimeObj(i).SPresent(SFTypeCounter, Round + 1)
                ReDim RegimeObj(i).SASKilled(SFTypeCounter)
                ' The new type's row (index SFTypeCounter) is left at Nothing in each array.
                For i2 = 0 To SFTypeCounter - 1
                    For i3 = 0 To Round + 1
                        RegimeObj(i).SKills(i2, i3) = SKillTemp(i2, i3)
                        RegimeObj(i).SLoss(i2, i3) = SLossTemp(i2, i3)
                        RegimeObj(i).SPresent(i2, i3) = SPresentTemp(i2, i3)
                    Next
                    RegimeObj(i).SASKilled(i2) = SASKilledTemp(i2)
                Next i2
            Next i
        End If

        ' Raises SFTypeIdCounter to the highest Id in use, then one more; for example, Ids 3, 7
        ' and 5 with a counter of 4 give the new type Id 8. Removals therefore never lead to an Id
        ' being reused.
        For i = 0 To SFTypeCounter
            If SFTypeObj(i).Id >= SFTypeIdCounter Then SFTypeIdCounter = SFTypeObj(i).Id
        Next
        SFTypeIdCounter += 1
        SFTypeObj(SFTypeCounter).Id = SFTypeIdCounter
    End Sub

    ''' <summary>
    ''' Deletes SF type nr together with every SF of that type, then shifts the later types down and
    ''' renumbers them.
    ''' </summary>
    Sub RemoveSFType(ByVal nr As Integer)
        Dim i3 As Integer
        SFTypeObj(nr).Kill()
        ChangeSFTypeNr(nr, -1)
        If nr < SFTypeCounter Then
            For i3 = nr To SFTypeCounter - 1
                SFTypeObj(i3) = SFTypeObj(i3 + 1)
                ' Slot i3+1 still holds the same object just copied into i3 until the next pass,
                ' so ChangeSFTypeNr can still read the moved type's LibId through Oldnr.
                ChangeSFTypeNr(i3 + 1, i3)
            Next i3
        End If
        SFTypeCounter = SFTypeCounter - 1
        If SFTypeCounter <> -1 Then
            ReDim Preserve SFTypeObj(SFTypeCounter)
        End If
    End Sub

    ''' <summary>
    ''' Rewrites every reference to SF type index Oldnr. A Newnr of -1 deletes the dependent SFs and
    ''' library variables and sets the other links to -1.
    ''' </summary>
    Sub ChangeSFTypeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim i As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim typeId As Integer
        ' In each string list column typed SFTypeId, every non-empty cell is parsed with Val and
        ' written back as integer text, whether it matched or not; Data is indexed as row, column.
        For i3 = 0 To StringListCounter
            For i = 0 To StringListObj(i3).Width
                For i2 = 0 To StringListObj(i3).Length
                    If StringListObj(i3).ColValueType(i) = NewEnums.LibVarValueType.SFTypeId Then
                        If StringListObj(i3).Data(i2, i).Length > 0 Then
                            typeId = Val(StringListObj(i3).Data(i2, i))
                            If typeId = Oldnr Then typeId = Newnr
                            StringListObj(i3).Data(i2, i) = typeId.ToString
                        End If
                    End If
                Next i2
            Next i
        Next i3

        'remove libvar if id is oldnr and id is from current lib
        For i2 = LibVarCounter To 0 Step -1
            ' Library variables attached to this type are found by the type's library slot and id,
            ' not by its array index.
            If LibVarObj(i2).type = NewEnums.LibVarType.SFtype And LibVarObj(i2).instanceId.id = SFTypeObj(Oldnr).LibId.id And LibVarObj(i2).instanceId.libSlot = SFTypeObj(Oldnr).LibId.libSlot Then
                If Newnr = -1 Then
                    RemoveLibVar(i2)
                Else
                    LibVarObj(i2).instanceId.id = Newnr
                End If
            End If
        Next i2

        'remove libvar if value is oldnr and valuetype is sftypeId
        For i2 = LibVarCounter To 0 Step -1
            ' Library variables whose value is an SF type index follow the change, or are removed
            ' on deletion.
            If LibVarObj(i2).instanceId.id > -1 And LibVarObj(i2).valueType = NewEnums.LibVarValueType.SFTypeId Then
                If LibVarObj(i2).value = Oldnr Then
                    If Newnr = -1 Then
                        RemoveLibVar(i2)
                    Else
                        LibVarObj(i2).value = Newnr
                    End If
                End If
            End If
        Next i2


        ' Goes downward because RemoveSF shifts the later SFs down and renumbers them.
        For i = SFCounter To 0 Step -1
            If SFObj(i).Type = Oldnr Then
                If Newnr = -1 Then
                    RemoveSF(i)
                Else
                    SFObj(i).Type = Newnr
                End If
            End If
        Next
        ' Research pictures, item types, copy sources, upgrade targets and art types keep pointing
        ' at the same type; on deletion they become -1.
        For i = ResearchCounter To 0 Step -1
            If ResearchObj(i).SFTypePic = Oldnr Then
                ResearchObj(i).SFTypePic = Newnr
            End If
        Next i
        For i = ItemTypeCounter To 0 Step -1
            If ItemTypeObj(i).IsSFType = Oldnr Then
                ItemTypeObj(i).IsSFType = Newnr
            End If
        Next i
        For i = SFTypeCounter To 0 Step -1
            If SFTypeObj(i).CopyDataFrom = Oldnr Then
                SFTypeObj(i).CopyDataFrom = Newnr
            End If
        Next
        For i = SFTypeCounter To 0 Step -1
            If SFTypeObj(i).UpgradeToo = Oldnr Then
                SFTypeObj(i).UpgradeToo = Newnr
            End If
            If SFTypeObj(i).ArtSFType = Oldnr Then
                SFTypeObj(i).ArtSFType = Newnr
            End If
        Next

    End Sub


    Sub ThreadBlock()
        ' Spins without sleeping until no other thread holds the block, then takes it. The thread
        ' that holds it may take it again; each ThreadBlock is ended by one ThreadRelease.
        Do While Not Threading.Monitor.TryEnter(DrawMod.TGame)
        Loop
    End Sub
    ''' <summary>
    ''' Ends one ThreadBlock; Monitor.Exit throws if the calling thread does not hold the lock on
    ''' DrawMod.TGame.
    ''' </summary>
    Sub ThreadRelease()
        Threading.Monitor.Exit(DrawMod.TGame)
    End Sub


    ''' <summary>
    ''' Appends a landscape type and grows the per-landscape arrays of every SF type to match.
    ''' </summary>
    Sub AddLandscapeType()
        Dim i As Integer
        LandscapeTypeCounter = LandscapeTypeCounter + 1

        ReDim Preserve LandscapeTypeObj(LandscapeTypeCounter)
        LandscapeTypeObj(LandscapeTypeCounter) = New LandscapeTypeClass(0)
        LandscapeTypeObj(LandscapeTypeCounter).LoadSprites()

        For i = 0 To SFTypeCounter
            ReDim Preserve SFTypeObj(i).CombatModAtt(LandscapeTypeCounter)
            ReDim Preserve SFTypeObj(i).CombatModDef(LandscapeTypeCounter)
            ReDim Preserve SFTypeObj(i).ExtraRecon(LandscapeTypeCounter)
            ' The new landscape starts with 1 for both combat mods and 0 extra recon.
            SFTypeObj(i).CombatModAtt(LandscapeTypeCounter) = 1
            SFTypeObj(i).CombatModDef(LandscapeTypeCounter) = 1
            SFTypeObj(i).ExtraRecon(LandscapeTypeCounter) = 0
        Next i
    End Sub

    ''' <summary>
    ''' Deletes landscape type nr, shifts the later types and each SF type's per-landscape values
    ''' down, and trims the arrays.
    ''' </summary>
    Sub RemoveLandscapeType(ByVal nr As Integer)
        LandscapeTypeObj(nr).Kill()
        ' ChangeLandscapeNr is called with -1 before any shift, then once for each moved type, in
        ' ascending order.
        ChangeLandscapeNr(nr, -1)

        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer

        If nr < LandscapeTypeCounter Then
            For i4 = nr To LandscapeTypeCounter - 1
                LandscapeTypeObj(i4) = LandscapeTypeObj(i4 + 1)
                ChangeLandscapeNr(i4 + 1, i4)
            Next i4
        End If
        ' Moves every SF type's per-landscape values to match the shift, e.g. removing 2 of 0..4
        ' moves entries 3 and 4 to 2 and 3 before trimming to 0..3.
        For i2 = 0 To SFTypeCounter
            If nr < LandscapeTypeCounter Then
                For i5 = nr To LandscapeTypeCounter - 1
                    SFTypeObj(i2).CombatModAtt(i5) = SFTypeObj(i2).CombatModAtt(i5 + 1)
                    SFTypeObj(i2).CombatModDef(i5) = SFTypeObj(i2).CombatModDef(i5 + 1)
                    SFTypeObj(i2).ExtraRecon(i5) = SFTypeObj(i2).ExtraRecon(i5 + 1)
                Next i5
            End If
        Next i2
        LandscapeTypeCounter = LandscapeTypeCounter - 1


        For i2 = 0 To SFTypeCounter
            ' When no landscape type is left, the SF type arrays are not trimmed.
            If LandscapeTypeCounter > -1 Then
                ReDim Preserve SFTypeObj(i2).CombatModAtt(LandscapeTypeCounter)
                ReDim Preserve SFTypeObj(i2).CombatModDef(LandscapeTypeCounter)
                ReDim Preserve SFTypeObj(i2).ExtraRecon(LandscapeTypeCounter)
            End If
        Next i2

        If LandscapeTypeCounter <> -1 Then
            ReDim Preserve LandscapeTypeObj(LandscapeTypeCounter)
        End If
        For i3 = 0 To MapCounter
            For i2 = 0 To MapObj(i3).MapWidth
                For i4 = 0 To MapObj(i3).MapHeight
                    ' A hex left with landscape -1 is given landscape 0, so this assumes at least
                    ' one landscape type remains.
                    If MapObj(i3).HexObj(i2, i4).LandscapeType = -1 Then
                        MapObj(i3).HexObj(i2, i4).LandscapeType = 0
                    End If
                Next i4
            Next i2
        Next i3
    End Sub


End Class
