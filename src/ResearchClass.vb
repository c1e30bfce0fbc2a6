' Holds one research field's data and saves it through custom ISerializable serialization. Saving
' stores each public field under a key of the same name. Loading reads them back, resizes the
' point-cost array to 100 entries, and sets the cost type and upgrade cost to -1 when those keys
' are absent.
Imports System.Runtime.Serialization

<Serializable()> Public Class ResearchClass
    Implements ISerializable
    Public Name As String
    Public Text As String
    Public PointCost(99) As Integer
    Public SFTypePic As Integer
    Public PreReq As Integer
    Public PreReq2 As Integer
    Public Blocks As Integer
    Public TechLevel As Integer
    Public CostType As Integer
    Public UpgradeCost As Integer

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Text", Text)
        info.AddValue("PointCost", PointCost)
        info.AddValue("SFTypePic", SFTypePic)
        info.AddValue("PreReq", PreReq)
        info.AddValue("PreReq2", PreReq2)
        info.AddValue("Blocks", Blocks)
        info.AddValue("TechLevel", TechLevel)
        info.AddValue("CostType", CostType)
        info.AddValue("UpgradeCost", UpgradeCost)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Text = info.GetString("Text")
        PointCost = info.GetValue("PointCost", PointCost.GetType)
        ' Keeps the stored values and sizes the array to indices 0 to 99, so a saved 20-entry
        ' array comes back with 80 trailing zeros.
        ReDim Preserve PointCost(99)
        SFTypePic = info.GetInt32("SFTypePic")
        PreReq = info.GetInt32("PreReq")
        PreReq2 = info.GetInt32("PreReq2")
        Blocks = info.GetInt32("Blocks")
        TechLevel = info.GetInt32("TechLevel")
        ' A stream without this key makes GetInt32 throw, and the catch then falls back to -1.
        Try
            CostType = info.GetInt32("CostType")
        Catch
            CostType = -1
        End Try
        Try
            UpgradeCost = info.GetInt32("UpgradeCost")
        Catch
            UpgradeCost = -1
        End Try
    End Sub

    ''' <summary>
    ''' Only 0 fills defaults: the first 20 point costs become 10 and the other numbers -1. Any
    ''' other value leaves the text fields Nothing and the numbers zero.
    ''' </summary>
    Sub New(ByVal hardcoded As Integer)
        If hardcoded = 0 Then
            Name = "A default Research Field"
            Text = "Description..."
            For i = 0 To 19
                PointCost(i) = 10
            Next
            SFTypePic = -1
            UpgradeCost = -1
            PreReq = -1
            PreReq2 = -1
            CostType = -1
            Blocks = -1
            TechLevel = -1
        End If
    End Sub
    Sub Kill()

    End Sub

    Sub LoadSprites()

    End Sub
End Class
