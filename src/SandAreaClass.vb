' Holds one AI sand area: its id, colour, stance, level, names, priority and sub-front links, plus
' a list of units and a list of objective coordinates. Each unit is named by a historical ID plus
' a subpart. Each list has a counter holding its last used index, -1 when empty. The Add methods
' grow the arrays by one slot; the remove methods shift entries down without shrinking. Custom
' serialization flattens the lists into arrays and fills defaults for absent later keys on load,
' and Clone copies the same fields that serialization stores.
Imports System.Runtime.Serialization

<Serializable()>
Public Class SandAreaClass
    Implements ISerializable

    ''' <summary>
    ''' The objective routines compare this against area matrix values. Id 1 is filled only by
    ''' autoAddObjectviesToVirtualArea1.
    ''' </summary>
    Public id As Integer
    Public red As Integer
    Public green As Integer
    Public blue As Integer
    ''' <summary>
    ''' Above 3, autoAddObjectviesToArea scores owner-1 hexes against its zerom1 matrix instead of
    ''' owner-2 hexes.
    ''' </summary>
    Public stance As Integer
    ''' <summary>
    ''' Loads as 5 when the stored data has no level key.
    ''' </summary>
    Public level As Integer
    Public name As String
    Public shortname As String
    Public priority As Integer
    Public subFrontForId As Integer
    Public subFrontNr As Integer
    ''' <summary>
    ''' Removals only lower this counter, so the unit arrays can be longer than unitCounter + 1.
    ''' Loops must stop at the counter, not the array length.
    ''' </summary>
    Public unitCounter As Integer = -1
    ''' <summary>
    ''' Parallel arrays: slot i pairs a historical unit ID with its subpart, and the pair identifies
    ''' one unit.
    ''' </summary>
    Public unitListHisID(0) As Integer
    Public unitListHisSubPart(0) As Integer
    ''' <summary>
    ''' Follows the same counter rule as the unit lists. An objective with data1 below 1 counts as
    ''' open for the AI routines.
    ''' </summary>
    Public objective(0) As Coordinate
    Public objectiveCounter As Integer = -1
    ''' <summary>
    ''' Neither GetObjectData nor Clone carries the four temp fields, so loaded and copied areas
    ''' start with these defaults.
    ''' </summary>
    Public tempSubfrontOrigID As Integer = -1
    Public tempSubfrontCenterX As Integer = -1
    Public tempSubfrontCenterY As Integer = -1
    Public tempIsPocket As Boolean = False

    ''' <summary>
    ''' Objectives are flattened into four integer arrays t1 to t4, holding x, y, data1 and data2.
    ''' They are written only when at least one objective exists, and the constructor reads them
    ''' under the same condition, so the key names here and there must match. Other Coordinate
    ''' fields are not stored.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("id", id)
        info.AddValue("red", red)
        info.AddValue("green", green)
        info.AddValue("blue", blue)
        info.AddValue("stance", stance)
        info.AddValue("name", name)
        info.AddValue("shortname", shortname)
        info.AddValue("level", level)
        info.AddValue("priority", priority)


        info.AddValue("unitCounter", unitCounter)
        ' The whole arrays are written, including any slots past unitCounter left behind by
        ' removals.
        info.AddValue("unitListHisID", unitListHisID)
        info.AddValue("unitListHisSubPart", unitListHisSubPart)
        info.AddValue("objectiveCounter", objectiveCounter)
        If objectiveCounter > -1 Then
            Dim i As Integer
            Dim t1(objectiveCounter), t2(objectiveCounter), t3(objectiveCounter), t4(objectiveCounter) As Integer
            For i = 0 To objectiveCounter
                t1(i) = objective(i).x
                t2(i) = objective(i).y
                t3(i) = objective(i).data1
                t4(i) = objective(i).data2
            Next
            info.AddValue("t1", t1)
            info.AddValue("t2", t2)
            info.AddValue("t3", t3)
            info.AddValue("t4", t4)
        End If

        info.AddValue("subFrontForId", subFrontForId)
        info.AddValue("subFrontNr", subFrontNr)

    End Sub
    ''' <summary>
    ''' The unit arrays are duplicated with Array.Clone, so the copy's lists change independently.
    ''' Objectives are rebuilt from x, y, data1 and data2 only. With no objectives, the copy keeps
    ''' its own one-slot array.
    ''' </summary>
    Public Function Clone() As SandAreaClass
        Dim i As Integer
        Dim tcopy As New SandAreaClass
        Dim objecttemp As Coordinate

        tcopy.id = id
        tcopy.red = red
        tcopy.green = green
        tcopy.blue = blue
        tcopy.stance = stance
        tcopy.name = name
        tcopy.shortname = shortname
        tcopy.level = level
        tcopy.priority = priority
        tcopy.unitCounter = unitCounter
        If unitListHisID IsNot Nothing Then
            tcopy.unitListHisID = CType(unitListHisID.Clone(), Integer())
        Else
            tcopy.unitListHisID = Nothing
        End If
        If unitListHisSubPart IsNot Nothing Then
            tcopy.unitListHisSubPart = CType(unitListHisSubPart.Clone(), Integer())
        Else
            tcopy.unitListHisSubPart = Nothing
        End If
        tcopy.objectiveCounter = objectiveCounter
        If objectiveCounter > -1 Then
            ReDim tcopy.objective(objectiveCounter)
            For i = 0 To objectiveCounter
                objecttemp = New Coordinate
                objecttemp.x = objective(i).x
                objecttemp.y = objective(i).y
                objecttemp.data1 = objective(i).data1
                objecttemp.data2 = objective(i).data2
                tcopy.objective(i) = objecttemp
            Next
        End If
        tcopy.subFrontForId = subFrontForId
        tcopy.subFrontNr = subFrontNr
        Return tcopy
    End Function

    ''' <summary>
    ''' Keys read inside Try blocks fall back to defaults when absent: shortname becomes the id as
    ''' text, level becomes 5 and priority becomes 0.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Dim t2 As Integer
        Dim F As Exception
        Dim E As Exception
        Dim T As Exception


        id = info.GetInt32("id")
        red = info.GetInt32("red")
        green = info.GetInt32("green")
        blue = info.GetInt32("blue")
        stance = info.GetInt32("stance")
        name = info.GetString("name")
        Try
            shortname = info.GetString("shortname")
        Catch F
            shortname = id.ToString
        End Try
        Try
            level = info.GetInt32("level")
        Catch E
            level = 5
        End Try
        Try
            priority = info.GetInt32("priority")
        Catch T
            priority = 0
        End Try

        unitCounter = info.GetInt32("unitCounter")
        If unitCounter > -1 Then
            ' The ReDim only supplies an Integer() for GetType. GetValue then replaces the array
            ' with the stored one, whose length may exceed unitCounter + 1.
            ReDim unitListHisID(unitCounter)
            ReDim unitListHisSubPart(unitCounter)
        Else
            ReDim unitListHisID(0)
            ReDim unitListHisSubPart(0)
        End If
        unitListHisID = info.GetValue("unitListHisID", unitListHisID.GetType())
        unitListHisSubPart = info.GetValue("unitListHisSubPart", unitListHisSubPart.GetType())

        objectiveCounter = info.GetInt32("objectiveCounter")
        If objectiveCounter > -1 Then

            ReDim objective(objectiveCounter)
        Else

            ReDim objective(0)

        End If

        Dim thx(), thy(), t3(), t4() As Integer
        Dim objecttemp As Coordinate
        If objectiveCounter > -1 Then
            ReDim thx(objectiveCounter), thy(objectiveCounter), t3(objectiveCounter), t4(objectiveCounter)
            thx = info.GetValue("t1", thx.GetType())
            thy = info.GetValue("t2", thy.GetType())
            t3 = info.GetValue("t3", t3.GetType())
            t4 = info.GetValue("t4", t4.GetType())
            For t2 = 0 To objectiveCounter
                objecttemp.x = thx(t2)
                objecttemp.y = thy(t2)
                objecttemp.data1 = t3(t2)
                objecttemp.data2 = t4(t2)
                objective(t2) = objecttemp
            Next
        End If
        ' Both sub-front fields share one Try, so if either key is absent, both take the fallback
        ' values -1 and 0.
        Try
            subFrontForId = info.GetInt32("subFrontForId")
            subFrontNr = info.GetInt32("subFrontNr")
        Catch G As Exception
            subFrontForId = -1
            subFrontNr = 0
        End Try

    End Sub
    Public Sub New()
        unitCounter = -1
        name = "New Area"
    End Sub
    ''' <summary>
    ''' Grows the objective array by one slot per call and sets map 0 and onmap True. data1 and
    ''' data2 are not set here.
    ''' </summary>
    Public Sub AddObjective(ByVal x As Integer, ByVal y As Integer)
        objectiveCounter = objectiveCounter + 1
        ReDim Preserve objective(objectiveCounter)
        objective(objectiveCounter).x = x
        objective(objectiveCounter).y = y
        objective(objectiveCounter).map = 0
        objective(objectiveCounter).onmap = True
    End Sub
    ''' <summary>
    ''' Stores the given coordinate as it is, including its data1, so the caller decides whether it
    ''' counts as open.
    ''' </summary>
    Public Sub AddObjective(ByVal tcoord As Coordinate)
        objectiveCounter = objectiveCounter + 1
        ReDim Preserve objective(objectiveCounter)
        objective(objectiveCounter) = tcoord

    End Sub
    ''' <summary>
    ''' Converts a unit index to its historical ID and subpart, then searches only up to
    ''' unitCounter. The unit must have a valid Historical index.
    ''' </summary>
    Public Function HasUnit(ByVal unr As Integer) As Boolean

        Dim t2, t1, i As Integer

        t1 = DrawMod.TGame.Data.HistoricalUnitObj(DrawMod.TGame.Data.UnitObj(unr).Historical).ID
        t2 = DrawMod.TGame.Data.UnitObj(unr).HistoricalSubPart
        For i = 0 To unitCounter
            If unitListHisID(i) = t1 AndAlso unitListHisSubPart(i) = t2 Then
                Return True

            End If
        Next
        Return False


    End Function
    ''' <summary>
    ''' When several objectives share x and y, target ends on the last match, so only that one is
    ''' removed. Later entries shift down one slot and the array keeps its length.
    ''' </summary>
    Public Sub removeObjective(ByVal x As Integer, ByVal y As Integer)
        If objectiveCounter > -1 Then


            Dim i As Integer
            Dim target As Integer = -1
            For i = 0 To objectiveCounter
                If objective(i).x = x And objective(i).y = y Then
                    target = i
                End If
            Next
            If target > -1 Then
                If target < objectiveCounter Then
                    For i = target To objectiveCounter - 1
                        objective(i) = objective(i + 1)
                    Next
                End If
                objectiveCounter = objectiveCounter - 1
            End If
        End If

    End Sub
    ''' <summary>
    ''' There is no duplicate check, so the same pair can be added twice. Each removeUnr call then
    ''' drops only the last copy.
    ''' </summary>
    Public Sub AddUnit(ByVal hisUnitID As Integer, ByVal hisSubPart As Integer)
        unitCounter = unitCounter + 1
        ReDim Preserve unitListHisID(unitCounter)
        unitListHisID(unitCounter) = hisUnitID
        ReDim Preserve unitListHisSubPart(unitCounter)
        unitListHisSubPart(unitCounter) = hisSubPart

    End Sub
    Public Sub AddUnit(ByVal unr As Integer)

        Dim hist, hisnumber As Integer
        hist = DrawMod.TGame.Data.UnitObj(unr).Historical
        hisnumber = DrawMod.TGame.Data.HistoricalUnitObj(hist).ID
        Dim hisSubPart As Integer
        hisSubPart = DrawMod.TGame.Data.UnitObj(unr).HistoricalSubPart
        unitCounter = unitCounter + 1
        ReDim Preserve unitListHisID(unitCounter)
        unitListHisID(unitCounter) = hisnumber
        ReDim Preserve unitListHisSubPart(unitCounter)
        unitListHisSubPart(unitCounter) = hisSubPart
    End Sub

    ''' <summary>
    ''' The unit's historical ID and subpart are resolved first, so unr must be a valid unit index
    ''' even when the list is empty.
    ''' </summary>
    Public Sub removeUnr(ByVal unr As Integer)
        Dim hist As Integer = DrawMod.TGame.Data.UnitObj(unr).Historical
        Dim hisnumber As Integer = DrawMod.TGame.Data.HistoricalUnitObj(hist).ID
        Dim target As Integer
        Dim hisSubPart As Integer = DrawMod.TGame.Data.UnitObj(unr).HistoricalSubPart
        Dim u2 As Integer

        If unitCounter > -1 Then
            target = -1
            For u2 = 0 To unitCounter
                If unitListHisID(u2) = hisnumber And unitListHisSubPart(u2) = hisSubPart Then
                    target = u2
                End If
            Next
            If target > -1 Then
                If target < unitCounter Then
                    For u2 = target To unitCounter - 1
                        unitListHisID(u2) = unitListHisID(u2 + 1)
                        unitListHisSubPart(u2) = unitListHisSubPart(u2 + 1)
                    Next
                End If
                unitCounter = unitCounter - 1
            End If
        End If

    End Sub
    ''' <summary>
    ''' Removes only the last slot matching both ID and subpart, shifts later slots down, and does
    ''' nothing when there is no match.
    ''' </summary>
    Public Sub removeUnr(ByVal hisUnitID As Integer, ByVal hisSubPart As Integer)
        Dim i, target As Integer
        If unitCounter > -1 Then
            target = -1
            For i = 0 To unitCounter
                If unitListHisID(i) = hisUnitID And unitListHisSubPart(i) = hisSubPart Then
                    target = i
                End If
            Next
            If target > -1 Then
                If target < unitCounter Then
                    For i = target To unitCounter - 1
                        unitListHisID(i) = unitListHisID(i + 1)
                        unitListHisSubPart(i) = unitListHisSubPart(i + 1)
                    Next

                End If
                unitCounter = unitCounter - 1
            End If
        End If


    End Sub
End Class
