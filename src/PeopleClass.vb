' PeopleClass holds one people group's data: its name, 100-slot arrays of morale, production and
' battle modifiers, colour values, and the file names of its sideways and national sprites. Saving
' uses custom ISerializable: GetObjectData writes named values, and the protected constructor
' reads them back, falling back to defaults when a key is missing from older data. Clone makes its
' copy through that same write-and-read pair. Sprite IDs are never serialized, so after loading or
' cloning, LoadSprites must register the files in BitmapStore. The Replace methods swap one file,
' and Kill releases every registered sprite.
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

<Serializable()> _
Public Class PeopleClass
    Implements ISerializable

    Public Name As String
    Public PeopleGroup As Integer
    ''' <summary>
    ''' Declared with upper bound 99, so each array has 100 slots, indices 0 to 99. The
    ''' deserializing constructor keeps that length with ReDim Preserve.
    ''' </summary>
    Public BaseMorale(99) As Integer
    Public ProdMod(99) As Single
    Public ProdMod2(99) As Single
    Public ProdMod3(99) As Single
    Public ProdMod4(99) As Single
    Public BattleForMod(99) As Single
    Public BattleVSMod(99) As Single
    Public PolPts As Integer
    Public RegCol As Integer
    Public Red As Integer
    Public Blue As Integer
    Public Green As Integer
    Public artCode As Integer
    Public Description As String
    Public BreakAt As Integer
    Public ExtraGraphicUse As Integer

    Public SidewaysFileName As String
    ''' <summary>
    ''' None of the sprite IDs is written by GetObjectData. After deserializing or cloning they are
    ''' 0 until LoadSprites runs. Kill treats only values above 0 as registered.
    ''' </summary>
    Public SidewaysSpriteID As Integer
    Public SidewaysFileName2 As String
    Public SidewaysSpriteID2 As Integer
    Public SidewaysFileName3 As String
    Public SidewaysSpriteID3 As Integer
    Public SidewaysFileName4 As String
    Public SidewaysSpriteID4 As Integer
    Public NationalFileName As String
    Public NationalSpriteID As Integer

    Public SFIll As Integer
    Public SFExtra As Integer

    Public LibId As LibIdClass

    Public id As Integer
    Public tv0 As Integer
    Public tv1 As Integer
    Public tv2 As Integer

    Public reconSkill As Integer

    ''' <summary>
    ''' Each key here must match the name the protected constructor reads. Note that the id field is
    ''' stored under "Id". Sprite IDs are left out on purpose, because they only mean something
    ''' within the running BitmapStore.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("BaseMorale", BaseMorale)
        info.AddValue("ProdMod", ProdMod)
        info.AddValue("ProdMod2", ProdMod2)
        info.AddValue("ProdMod3", ProdMod3)
        info.AddValue("ProdMod4", ProdMod4)
        info.AddValue("PolPts", PolPts)
        info.AddValue("BattleForMod", BattleForMod)
        info.AddValue("BattleVSMod", BattleVSMod)
        info.AddValue("RegCol", RegCol)
        info.AddValue("Red", Red)
        info.AddValue("Blue", Blue)
        info.AddValue("Green", Green)
        info.AddValue("BreakAt", BreakAt)
        info.AddValue("ExtraGraphicUse", ExtraGraphicUse)
        info.AddValue("SidewaysFileName", SidewaysFileName)
        info.AddValue("NationalFileName", NationalFileName)
        info.AddValue("Description", Description)

        info.AddValue("SFIll", SFIll)
        info.AddValue("SFExtra", SFExtra)

        info.AddValue("LibId", LibId)

        info.AddValue("Id", id)

        info.AddValue("SidewaysFileName2", SidewaysFileName2)
        info.AddValue("SidewaysFileName3", SidewaysFileName3)
        info.AddValue("SidewaysFileName4", SidewaysFileName4)

        info.AddValue("tv0", tv0)
        info.AddValue("tv1", tv1)
        info.AddValue("tv2", tv2)

        info.AddValue("artCode", artCode)

        info.AddValue("reconSkill", reconSkill)

    End Sub

    ''' <summary>
    ''' Deep copy made by serializing into memory and reading straight back. The copy comes from the
    ''' protected constructor, so its sprite IDs are 0 and LoadSprites is needed before it can be
    ''' drawn.
    ''' </summary>
    Public Function Clone() As PeopleClass

        Dim BF As New BinaryFormatter
        Dim st As New MemoryStream
        BF.Serialize(st, Me) 'write myself to the stream
        ' Rewind to the start, otherwise Deserialize would begin reading at the end of what was
        ' just written.
        st.Position = 0
        Clone = DirectCast(BF.Deserialize(st), PeopleClass)

    End Function

    ''' <summary>
    ''' Name, PeopleGroup, BaseMorale, ProdMod, PolPts, BattleForMod, BattleVSMod, RegCol and
    ''' BreakAt are read without a Try, so if any is missing the whole load fails. Every later key
    ''' falls back to a default when absent.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        'constructor for deserialising
        Name = info.GetString("Name")
        PeopleGroup = info.GetInt32("PeopleGroup")
        BaseMorale = DirectCast(info.GetValue("BaseMorale", BaseMorale.GetType), Integer())
        ' ReDim Preserve forces length 100. A saved array of 20 entries keeps those values, and
        ' indices 20 to 99 become 0. A longer array is cut to 100.
        ReDim Preserve BaseMorale(99)
        ProdMod = DirectCast(info.GetValue("ProdMod", ProdMod.GetType), Single())
        ReDim Preserve ProdMod(99)
        ' One Try covers all three arrays, so a missing ProdMod3 also sends ProdMod2 into the
        ' Catch. The Catch writes 1 into indices 0 to 99 of each, the value the hardcoded
        ' constructor uses.
        Try
            ProdMod2 = DirectCast(info.GetValue("ProdMod2", ProdMod2.GetType), Single())
            ProdMod3 = DirectCast(info.GetValue("ProdMod3", ProdMod3.GetType), Single())
            ProdMod4 = DirectCast(info.GetValue("ProdMod4", ProdMod4.GetType), Single())
        Catch
            For n As Integer = 0 To 99
                ProdMod2(n) = 1
                ProdMod3(n) = 1
                ProdMod4(n) = 1
            Next
        End Try
        PolPts = info.GetInt32("PolPts")
        BattleForMod = DirectCast(info.GetValue("BattleForMod", BattleForMod.GetType), Single())
        ReDim Preserve BattleForMod(99)
        BattleVSMod = DirectCast(info.GetValue("BattleVSMod", BattleVSMod.GetType), Single())
        ReDim Preserve BattleVSMod(99)
        RegCol = info.GetInt32("RegCol")
        Try
            Red = info.GetInt32("Red")
            Green = info.GetInt32("Green")
            Blue = info.GetInt32("Blue")
        Catch ex As Exception
            Red = -1
            Green = -1
            Blue = -1
        End Try

        BreakAt = info.GetInt32("BreakAt")
        Try
            ExtraGraphicUse = info.GetInt32("ExtraGraphicUse")
        Catch
            ExtraGraphicUse = -1
        End Try

        Try
            SidewaysFileName = info.GetString("SidewaysFileName")
        Catch
            ' Same placeholder path the hardcoded constructor gives every sprite file, so old data
            ' still loads a valid file in LoadSprites.
            SidewaysFileName = "systemgraphics/trans.bmp"
        End Try
        Try
            NationalFileName = info.GetString("NationalFileName")
        Catch ex As Exception
            NationalFileName = "systemgraphics/trans.bmp"
        End Try
        Try
            Description = info.GetString("Description")
        Catch
            Description = ""
        End Try

        Try
            SFIll = info.GetInt32("SFIll")
            SFExtra = info.GetInt32("SFExtra")
        Catch
            SFIll = -1
            SFExtra = -1
        End Try

        Try
            ' An instance is needed first because LibId.GetType on Nothing would throw. The Catch
            ' then still leaves a fresh LibIdClass.
            LibId = New LibIdClass
            LibId = DirectCast(info.GetValue("LibId", LibId.GetType), LibIdClass)
        Catch ex As Exception
            LibId = New LibIdClass
        End Try

        Try
            id = info.GetInt32("Id")
        Catch ex As Exception
            id = -1
        End Try

        ' These six keys share one Try. If any one is missing, all six reset to defaults, even
        ' values that were already read successfully.
        Try
            SidewaysFileName2 = info.GetString("SidewaysFileName2")
            SidewaysFileName3 = info.GetString("SidewaysFileName3")
            SidewaysFileName4 = info.GetString("SidewaysFileName4")

            tv0 = info.GetInt32("tv0")
            tv1 = info.GetInt32("tv1")
            tv2 = info.GetInt32("tv2")
        Catch ex As Exception
            SidewaysFileName2 = "systemgraphics/trans.bmp"
            SidewaysFileName3 = "systemgraphics/trans.bmp"
            SidewaysFileName4 = "systemgraphics/trans.bmp"
            tv0 = 0
            tv1 = 0
            tv2 = 0
        End Try

        Try
            artCode = info.GetInt32("artCode")
        Catch ex As Exception
            artCode = 0
        End Try

        Try
            reconSkill = info.GetInt32("reconSkill")
        Catch ex As Exception
            reconSkill = 0
        End Try

    End Sub

    ''' <summary>
    ''' Only hardcoded = 0 sets anything. Any other value leaves strings as Nothing, numbers as 0
    ''' and LibId as Nothing. The loop fills indices 0 to 19 only, so indices 20 to 99 stay 0 in
    ''' every array.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        'creates the "Universals" group
        If hardcoded = 0 Then
            Name = "Universals"
            SFIll = -1
            SFExtra = -1
            SidewaysFileName = "systemgraphics/trans.bmp"
            SidewaysFileName2 = "systemgraphics/trans.bmp"
            SidewaysFileName3 = "systemgraphics/trans.bmp"
            SidewaysFileName4 = "systemgraphics/trans.bmp"
            NationalFileName = "systemgraphics/trans.bmp"
            PeopleGroup = 0
            For n As Integer = 0 To 19
                BaseMorale(n) = 50
                ProdMod(n) = 1
                BattleForMod(n) = 1
                BattleVSMod(n) = 1
                ProdMod2(n) = 1
                ProdMod3(n) = 1
                ProdMod4(n) = 1
            Next
            RegCol = -1
            Red = -1
            Green = -1
            Blue = -1
            BreakAt = 0
            ExtraGraphicUse = -1
            LibId = New LibIdClass
            tv0 = 0
            tv1 = 0
            tv2 = 0
            artCode = 0
            reconSkill = 0
        End If
    End Sub

    ''' <summary>
    ''' Releases each sprite whose ID is above 0 and marks it -1. A second call therefore does
    ''' nothing, and IDs left at 0 by deserialization are skipped.
    ''' </summary>
    Public Sub Kill()
        If SidewaysSpriteID > 0 Then
            BitmapStore.RemoveBitmapNr(SidewaysSpriteID)
            SidewaysSpriteID = -1
        End If
        If SidewaysSpriteID2 > 0 Then
            BitmapStore.RemoveBitmapNr(SidewaysSpriteID2)
            SidewaysSpriteID2 = -1
        End If
        If SidewaysSpriteID3 > 0 Then
            BitmapStore.RemoveBitmapNr(SidewaysSpriteID3)
            SidewaysSpriteID3 = -1
        End If
        If SidewaysSpriteID4 > 0 Then
            BitmapStore.RemoveBitmapNr(SidewaysSpriteID4)
            SidewaysSpriteID4 = -1
        End If
        If NationalSpriteID > 0 Then
            BitmapStore.RemoveBitmapNr(NationalSpriteID)
            NationalSpriteID = -1
        End If
    End Sub

    Public Sub ReplaceSidewaysSprite(ByVal filename As String)
        SidewaysFileName = filename
        ' ReloadFile receives the current ID together with the new file name. Its result replaces
        ' the stored ID, so the field always holds what BitmapStore returned.
        SidewaysSpriteID = BitmapStore.ReloadFile(SidewaysSpriteID, SidewaysFileName, False, False, False, False)
    End Sub

    Public Sub ReplaceSidewaysSprite2(ByVal filename As String)
        SidewaysFileName2 = filename
        SidewaysSpriteID2 = BitmapStore.ReloadFile(SidewaysSpriteID2, SidewaysFileName2, False, False, False, False)
    End Sub
    Public Sub ReplaceSidewaysSprite3(ByVal filename As String)
        SidewaysFileName3 = filename
        SidewaysSpriteID3 = BitmapStore.ReloadFile(SidewaysSpriteID3, SidewaysFileName3, False, False, False, False)
    End Sub
    Public Sub ReplaceSidewaysSprite4(ByVal filename As String)
        SidewaysFileName4 = filename
        SidewaysSpriteID4 = BitmapStore.ReloadFile(SidewaysSpriteID4, SidewaysFileName4, False, False, False, False)
    End Sub
    Public Sub ReplaceNationalSprite(ByVal filename As String)
        NationalFileName = filename
        ' Passes True as the second flag where the sideways sprites pass False, matching the flag
        ' LoadSprites uses for this file.
        NationalSpriteID = BitmapStore.ReloadFile(NationalSpriteID, NationalFileName, False, True, False, False)
    End Sub

    Public Sub LoadSprites()
        ' Each ID is overwritten with a new AddFile result and nothing is removed first. Earlier
        ' IDs are only released if Kill ran before this.
        SidewaysSpriteID = BitmapStore.AddFile(SidewaysFileName, False, False, False)
        NationalSpriteID = BitmapStore.AddFile(NationalFileName, False, True, False)
        SidewaysSpriteID2 = BitmapStore.AddFile(SidewaysFileName2, False, False, False)
        SidewaysSpriteID3 = BitmapStore.AddFile(SidewaysFileName3, False, False, False)
        SidewaysSpriteID4 = BitmapStore.AddFile(SidewaysFileName4, False, False, False)
    End Sub
End Class
