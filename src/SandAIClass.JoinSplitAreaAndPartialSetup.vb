' Each of the three Subs calls Init first, then reshapes the sand areas held in sandState, where
' each map cell of sandAreaMatrix carries the id of the area that owns it. JoinArea folds one area
' into another by relabelling its cells, moving its units and objectives, and deleting it.
' SplitArea and AutoSetupPartial both run the full AutoSetup on a copy and then take back only the
' resulting areas that contain chosen HQs, along with their cells. SplitArea copies sandState and
' restores the copy afterwards, while AutoSetupPartial deep-copies the whole object with Clone, so
' the trial setup never writes to the live sandState.
Partial Public Class SandAIClass

    Public Sub JoinArea(ByRef areaStay As SandAreaClass, ByRef area2 As SandAreaClass)
        Init()
        ' Both the working and the original matrix are relabelled, so the two stay in step and no
        ' cell keeps area2's id after it is removed.
        For x = 0 To sandState.sandAreaMatrix.Width
            For y = 0 To sandState.sandAreaMatrix.Height
                If sandState.sandAreaMatrix.Value(x, y) = area2.id Then sandState.sandAreaMatrix.Value(x, y) = areaStay.id
                If sandState.sandAreaMatrixOrig.Value(x, y) = area2.id Then sandState.sandAreaMatrixOrig.Value(x, y) = areaStay.id
            Next
        Next
        ' Counters hold the last index, so this visits every unit; each is passed on as its
        ' historical id and subpart pair.
        For i = area2.unitCounter To 0 Step -1
            areaStay.AddUnit(area2.unitListHisID(i), area2.unitListHisSubPart(i))
        Next
        For i = area2.objectiveCounter To 0 Step -1
            areaStay.AddObjective(area2.objective(i))
        Next
        ' Removal comes last, after every cell, unit and objective has been moved to areaStay.
        sandState.RemoveArea(area2.id)
    End Sub

    Public Sub SplitArea(ByRef area As SandAreaClass, hqNr As Integer)
        Init()
        Dim backupState As SandStateClass
        Dim tempList As New SimpleList

        ' Collects the HQs of the area being split: each stored historical id and subpart is
        ' resolved to a current unit number, and -1 (no live unit) is skipped.
        For i = 0 To area.unitCounter
            Dim regime As Integer = area.unitListHisID(i)
            Dim subPart As Integer = area.unitListHisSubPart(i)
            Dim historical As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(regime)
            Dim unr As Integer = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
            If unr > -1 Then
                If game.Data.UnitObj(unr).IsHQ Then
                    tempList.Add(unr, 1, 0, 0, 0, 0, 0, True, False)
                End If
            End If

        Next

        ' AutoSetup writes into sandState, so the live state is backed up, a level 5 setup is run,
        ' its result is kept as partialState, and the backup is put back.
        backupState = sandState.Clone
        AutoSetup(5, True, -1)
        Dim partialState As SandStateClass = sandState.Clone
        sandState = backupState
        ' The area's cells still hold area.id after removal and serve as the marker for which
        ' cells need a new owner.
        sandState.RemoveArea(area.id)

        For x = 0 To sandState.sandAreaMatrix.Width
            For y = 0 To sandState.sandAreaMatrix.Height
                If sandState.sandAreaMatrix.Value(x, y) = area.id Then
                    Dim tmpAreaID As Integer = partialState.sandAreaMatrix.Value(x, y)
                    If tmpAreaID > 0 Then
                        Dim tmpArea As SandAreaClass = partialState.FindArea(tmpAreaID)
                        If Not IsNothing(tmpArea) Then
                            ' Only trial areas at level 5 or below qualify, and unitCounter above
                            ' 0 means at least two unit entries.
                            If tmpArea.level <= 5 And tmpArea.unitCounter > 0 Then
                                For hqi = 0 To tempList.Counter
                                    If tmpArea.HasUnit(tempList.Id(hqi)) Then
                                        ' Guards against adding the same trial area twice.
                                        If IsNothing(sandState.FindArea(tmpArea.id)) Then
                                            sandState.AddArea(tmpArea)
                                        End If
                                        ' Claims every old-area cell the trial gave to tmpArea, in
                                        ' both matrices, and zeroes it in partialState so later
                                        ' cells read 0 and are skipped.
                                        For i = 0 To sandState.sandAreaMatrix.Width
                                            For j = 0 To sandState.sandAreaMatrix.Height
                                                If sandState.sandAreaMatrix.Value(i, j) = area.id Then
                                                    If partialState.sandAreaMatrix.Value(i, j) = tmpArea.id Then
                                                        sandState.sandAreaMatrix.Value(i, j) = tmpArea.id
                                                        sandState.sandAreaMatrixOrig.Value(i, j) = tmpArea.id
                                                        partialState.sandAreaMatrix.Value(i, j) = 0
                                                    End If
                                                End If
                                            Next
                                        Next
                                        ' One matching HQ is enough; the other HQs are not
                                        ' checked.
                                        Exit For
                                    End If
                                Next
                                ' Removing the trial area makes FindArea return Nothing for any
                                ' later cell still carrying its id.
                                partialState.RemoveArea(tmpArea.id)
                            End If
                        End If
                    End If
                End If
            Next
        Next


        For i = 0 To sandState.sandAreaMatrix.Width
            For j = 0 To sandState.sandAreaMatrix.Height
                If sandState.sandAreaMatrix.Value(i, j) = area.id Then
                End If
            Next
        Next

    End Sub


    Public Sub AutoSetupPartial(ByVal autoSetupLevel As Integer, Optional blockJoiningAreas As Boolean = False, Optional ByVal partialDelegateUnr As Integer = -1)
        Init()
        Dim w As Integer
        Dim h As Integer
        Dim unr As Integer
        Dim his As Integer
        Dim hq As Integer
        Dim tempList As SimpleList
        Dim subPart As Integer
        Dim doFullAutoSetup As Boolean
        Dim area As WindowsApplication1.SandAreaClass
        Dim currentArea As SandAreaClass
        Dim partialState As SandAIClass
        Dim firstTimeSub As Boolean = False
        ' The flag is saved and game.delegateHigherHQ is set to -1 during setup; CInt of a Boolean
        ' gives -1 or 0, so on restore any non-zero original, say 3, comes back as -1.
        Dim delegateHigherHQ As Boolean = (game.delegateHigherHQ <> 0)
        game.delegateHigherHQ = -1
        w = map.MapWidth
        h = map.MapHeight
        game.HandyFunctionsObj.MakeFuzzyOwner(True, False, game.Data.Turn, False)
        ' A missing state, or one whose area counter is below 0 (no areas), is treated as a first
        ' run and rebuilt empty.
        If IsNothing(sandState) Then
            firstTimeSub = True
        ElseIf sandState.sandAreaCounter < 0 Then
            firstTimeSub = True
        End If
        If firstTimeSub Then
            sandState = New SandStateClass
            sandState.Initialize(Me)
            sandState.sandAreaMatrix = New MapMatrix2(map.MapWidth, map.MapHeight)
            sandState.delegateHigherHQ = CInt(delegateHigherHQ)

            subFrontState = sandState.Clone
            sandState.sandAreaMatrixOrig = Nothing
            subFrontState.sandAreaMatrixOrig = Nothing
        End If
        ' The trial AutoSetup runs on a deep copy of the whole object, so it writes only into
        ' partialState.sandState.
        partialState = Clone()
        sandState.sandAreaMatrixOrig = Nothing
        subFrontState.sandAreaMatrixOrig = Nothing
        partialState.sandState.sandAreaMatrixOrig = Nothing
        partialState.AutoSetup(autoSetupLevel, False, -1)
        tempList = New SimpleList
        ' Candidate HQs are the current regime's units with PreDef -1 that are partialDelegateUnr
        ' itself or in its HQ chain, and have no sandAIGroup yet (below 1).
        For unr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unr).PreDef = -1 And game.Data.UnitObj(unr).Regime = game.Data.Turn Then
                If game.Data.UnitObj(unr).IsHQ Then
                    If game.HandyFunctionsObj.IsUnitInHQChain(unr, partialDelegateUnr) Or unr = partialDelegateUnr Then
                        If game.Data.UnitObj(unr).sandAIGroup < 1 Then
                            tempList.Add(unr, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            End If
        Next
        ' A trial area is taken whole only if it holds a candidate HQ and no area with its id is
        ' already live.
        For i = 0 To partialState.sandState.sandAreaCounter
            doFullAutoSetup = False
            area = partialState.sandState.sandArea(i)
            For j = 0 To tempList.Counter
                unr = tempList.Id(j)
                If area.HasUnit(unr) Then doFullAutoSetup = True
            Next
            currentArea = sandState.FindArea(area.id)
            If Not IsNothing(currentArea) Then doFullAutoSetup = False
            If doFullAutoSetup Then
                For subI = area.unitCounter To 0 Step -1
                    his = area.unitListHisID(subI)
                    subPart = area.unitListHisSubPart(subI)
                    hq = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
                    unr = game.HandyFunctionsObj.GetUnitByHistorical(hq, subPart)
                    If unr > -1 Then
                        ' A unit already in another group stays there and is dropped from this
                        ' area; for example, with area id 4, a unit in group 7 is removed, while
                        ' one in group 0 becomes group 4.
                        If game.Data.UnitObj(unr).sandAIGroup > 0 And game.Data.UnitObj(unr).sandAIGroup <> area.id Then
                            area.removeUnr(unr)
                        Else
                            game.Data.UnitObj(unr).sandAIGroup = area.id
                        End If
                    End If
                Next
                sandState.AddArea(area)
                For mapx = 0 To w
                    For mapY = 0 To h
                        If partialState.sandState.sandAreaMatrix.Value(mapx, mapY) = area.id Then sandState.sandAreaMatrix.Value(mapx, mapY) = area.id
                    Next
                Next
            ElseIf Not IsNothing(currentArea) Then
                For mapx = 0 To w
                    For mapY = 0 To h
                        ' For an area that already exists, only cells that are unowned in the live
                        ' matrix (0 or 1) and marked with its id by the trial are filled, and only
                        ' for ids above 1.
                        If sandState.sandAreaMatrix.Value(mapx, mapY) <= 1 And partialState.sandState.sandAreaMatrix.Value(mapx, mapY) = currentArea.id And currentArea.id > 1 Then
                            sandState.sandAreaMatrix.Value(mapx, mapY) = currentArea.id
                        End If
                    Next
                Next
            End If
        Next
        For x = 0 To w
            For y = 0 To h
                If sandState.sandAreaMatrix.Value(x, y) <= 1 Then
                End If
            Next
        Next
        ' subFrontState is refreshed to a copy of the merged result.
        subFrontState = sandState.Clone
        game.delegateHigherHQ = CInt(delegateHigherHQ)
    End Sub

    ''' <summary>
    ''' A deep copy made by serializing the whole object graph with BinaryFormatter into memory and
    ''' reading it back, so every referenced type must be serializable and the copy shares no
    ''' objects with the original.
    ''' </summary>
    Public Function Clone() As SandAIClass
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream
        Dim obj As WindowsApplication1.SandAIClass
        bf.Serialize(ms, Me)
        ms.Position = 0
        obj = CType(bf.Deserialize(ms), WindowsApplication1.SandAIClass)
        Return obj
    End Function

End Class
