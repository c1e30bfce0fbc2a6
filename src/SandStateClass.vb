' Keeps the AI's list of sand areas, a matrix of area tables with a saved copy, and two higher-HQ
' counters, and serializes them by hand. sandAreaCounter is the index of the last used slot in
' sandArea, or -1 when there are none. AddArea, RemoveArea, GetHighestAreaId and FindArea all loop
' from 0 to it, so it must match the array's upper bound. Clone copies the whole state by
' serializing through GetObjectData and reading back through the protected constructor.
Imports System.Runtime.Serialization
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
<Serializable()> Public Class SandStateClass
    Implements ISerializable


    Public sandAreaMatrix As MapMatrix2 ' A matrix containing arrays of sand tables
    Public sandAreaCounter As Integer ' How many sand areas there are right now
    Public sandArea(0) As SandAreaClass ' Array that lists sand areas
    Public delegateHigherHQ As Integer = 0 ' In 100s of minutes until we can see if the higher HQ might want to give us more units
    Public lastHigherHQassignments As Integer = 0 ' We use this variable to make sure that we only do the desision once


    Public sandAreaMatrixOrig As MapMatrix2 'used to store the original area matrix before the limited realism selection mode

    ' Overrides GetObjectData in ISerializable (Makes it possible to use a custom Serializator)
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("sandAreaMatrix", sandAreaMatrix)
        ' When no original has been stored yet, a clone of the current matrix is written into this
        ' object's own field before saving, so serializing changes the live object.
        If IsNothing(sandAreaMatrixOrig) Then
            sandAreaMatrixOrig = sandAreaMatrix.Clone
        End If
        info.AddValue("sandAreaMatrixOrig", sandAreaMatrixOrig)
        info.AddValue("sandAreaCounter", sandAreaCounter)
        info.AddValue("sandArea", sandArea)
        info.AddValue("delegateHigherHQ", delegateHigherHQ)
        info.AddValue("lastHigherHQassignments", lastHigherHQassignments)
    End Sub


    Public Function Clone() As SandStateClass
        Dim MS As System.IO.MemoryStream
        Dim DS As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

        DS = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        MS = New System.IO.MemoryStream

        DS.Serialize(MS, Me)
        ' The stream is rewound so Deserialize reads from the first byte that Serialize wrote.
        MS.Position = 0

        Return DS.Deserialize(MS)
    End Function

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' The 1x1 matrix only supplies the type passed to GetValue and is replaced at once.
        sandAreaMatrix = New MapMatrix2(1, 1)
        sandAreaMatrix = info.GetValue("sandAreaMatrix", sandAreaMatrix.GetType)

        sandAreaMatrixOrig = New MapMatrix2(1, 1)
        ' Data saved without this entry makes GetValue throw, and the original then becomes a
        ' clone of the loaded matrix.
        Try
            sandAreaMatrixOrig = info.GetValue("sandAreaMatrixOrig", sandAreaMatrixOrig.GetType)
        Catch
            sandAreaMatrixOrig = sandAreaMatrix.Clone
        End Try

        sandAreaCounter = info.GetInt32("sandAreaCounter")
        ' With a counter of -1 the stored array is never read, and a single empty slot is kept
        ' instead.
        If sandAreaCounter > -1 Then
            ReDim sandArea(sandAreaCounter)
            sandArea = info.GetValue("sandArea", sandArea.GetType)
        Else
            ReDim sandArea(0)
        End If

        ' Absent entries fall back to 0, so older saved data still loads.
        Try
            delegateHigherHQ = info.GetInt32("delegateHigherHQ")
        Catch ex As Exception
            delegateHigherHQ = 0
        End Try

        Try
            lastHigherHQassignments = info.GetInt32("lastHigherHQassignments")
        Catch ex As Exception
            lastHigherHQassignments = 0
        End Try
    End Sub


    Public Sub New()
        sandAreaCounter = -1
    End Sub

    Public Sub Initialize(ByRef sandAi As SandAIClass)
        ' Reinitializes all nodes
        InitializeNodes(sandAi)
    End Sub

    Public Sub AddArea(ByRef area As SandAreaClass)
        ' An id of 1 means the area has no id yet and it takes the highest id plus one, so with
        ' ids 2 and 5 it gets 6.
        If area.id = 1 Then area.id = GetHighestAreaId() + 1
        sandAreaCounter += 1
        ReDim Preserve sandArea(sandAreaCounter)
        sandArea(sandAreaCounter) = area
    End Sub

    Public Sub RemoveArea(id As Integer)
        Dim i As Integer

        ' Later areas shift down one slot: with counter 2, removing index 0 moves items 1 and 2 to
        ' 0 and 1, and the array shrinks to two slots.
        For i = 0 To sandAreaCounter
            If sandArea(i).id = id Then
                For j = i To sandAreaCounter - 1
                    sandArea(j) = sandArea(j + 1)
                Next
                sandAreaCounter -= 1
                ReDim Preserve sandArea(sandAreaCounter)
                Exit Sub
            End If
        Next
    End Sub

    Public Function GetHighestAreaId() As Integer
        Dim i As Integer
        ' Because the search starts at 2, an empty list yields 2 and AddArea then assigns 3.
        GetHighestAreaId = 2
        For i = 0 To sandAreaCounter
            If sandArea(i).id > GetHighestAreaId Then GetHighestAreaId = sandArea(i).id
        Next
    End Function

    Public Function FindArea(id As Integer) As SandAreaClass
        ' Returns the first area whose id matches, or Nothing when no area has that id.
        For i = 0 To sandAreaCounter
            If sandArea(i).id = id Then
                Return sandArea(i)
            End If
        Next
        Return Nothing
    End Function

    Public Sub InitializeNodes(ByRef sandAi As SandAIClass)
        InitializeNodesTactical(sandAi)
    End Sub

    Public Sub InitializeNodesTactical(ByRef sandAi As SandAIClass)
        Dim tempData As DataClass = sandAi.data
    End Sub


End Class
