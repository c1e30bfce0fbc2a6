Imports System.Runtime.Serialization

''' <summary>
''' River type definition. A hex holds a river type per side (HexClass.RiverType, sides 0 to 5).
''' MovePenalty is the extra AP cost of crossing per movement type, AttackPenalty the fraction of
''' attack power lost when attacking across it per unit group, and BridgeCostModifier scales the
''' bridge's EPCost. The river is drawn either from a sprite sheet (UseSheet) or from six layer
''' sprites, one per hex side. TempDefenseBonus is working data of the AI and is not saved.
''' </summary>
<Serializable()> Public Class RiverTypeClass
    Implements ISerializable

    Public Name As String
    Public MovePenalty(99) As Integer
    Public AttackPenalty(99) As Single
    Public BridgeCostModifier As Single
    Public drawInteriorOnly As Boolean
    Public LayerSpriteFileName(5) As String
    Public LayerSpriteID(5) As Integer
    Public SheetFileName As String
    Public SheetSpriteID As Integer
    Public UseSheet As Boolean
    Public TempDefenseBonus As Integer

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("MovePenalty", MovePenalty)
        info.AddValue("AttackPenalty", AttackPenalty)
        info.AddValue("BridgeCostModifier", BridgeCostModifier)
        info.AddValue("drawInteriorOnly", drawInteriorOnly)
        info.AddValue("LayerSpriteFileName", LayerSpriteFileName)
        info.AddValue("SheetFileName", SheetFileName)
        info.AddValue("UseSheet", UseSheet)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        MovePenalty = CType(info.GetValue("MovePenalty", MovePenalty.GetType), Integer())
        ReDim Preserve MovePenalty(99)
        AttackPenalty = CType(info.GetValue("AttackPenalty", AttackPenalty.GetType), Single())
        ReDim Preserve AttackPenalty(99)
        BridgeCostModifier = info.GetSingle("BridgeCostModifier")
        drawInteriorOnly = info.GetBoolean("drawInteriorOnly")
        LayerSpriteFileName = CType(info.GetValue("LayerSpriteFileName", LayerSpriteFileName.GetType), String())
        ReDim Preserve LayerSpriteFileName(5)
        SheetFileName = info.GetString("SheetFileName")
        UseSheet = info.GetBoolean("UseSheet")
    End Sub

    ''' <summary>
    ''' Any hardcoded value other than 0 leaves the name and file names Nothing.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim n As Integer
        BridgeCostModifier = 1
        UseSheet = False
        drawInteriorOnly = False
        If hardcoded = 0 Then
            Name = "Default River"
            For n = 0 To 5
                LayerSpriteFileName(n) = "systemgraphics/trans.bmp"
            Next
            SheetFileName = "systemgraphics/trans.bmp"
        End If
    End Sub

    ''' <summary>
    ''' Height of this river on side (0 to 5) of hex (x, y) on map 0, for the height map shading:
    ''' the lower of the two banks' HeightLevel, the hex itself and its neighbour across that side
    ''' (the hex alone at the map edge). A river drawn only inside its hexes runs along no side and
    ''' has height 0, as has a river between banks at level 0.
    ''' </summary>
    Public Function GetRiverHeight(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal side As Integer) As Integer
        Dim height As Integer
        Dim neighbour As Coordinate
        If drawInteriorOnly Then Return 0
        height = game.Data.MapObj(0).HexObj(x, y).HeightLevel
        neighbour = game.HandyFunctionsObj.HexNeighbour(x, y, 0, side + 1)
        If neighbour.onmap Then
            If game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).HeightLevel < height Then
                height = game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).HeightLevel
            End If
        End If
        If height < 0 Then height = 0
        Return height
    End Function

    Public Sub ReplaceBasicSprite(ByVal nr As Integer, ByVal filename As String)
        LayerSpriteFileName(nr) = filename
        LayerSpriteID(nr) = BitmapStore.ReloadFile(LayerSpriteID(nr), filename, False, True, False, False)
    End Sub

    Public Sub ReplaceSpriteSheet(ByVal filename As String)
        SheetFileName = filename
        SheetSpriteID = BitmapStore.ReloadFile(SheetSpriteID, SheetFileName, False, True, False, False)
    End Sub

    ''' <summary>
    ''' Removes the bitmaps LoadSprites added; the six layer sprites are only loaded without a sheet.
    ''' </summary>
    Public Sub Kill()
        Dim n As Integer
        If UseSheet = False Then
            For n = 0 To 5
                BitmapStore.RemoveBitmapNr(LayerSpriteID(n))
            Next
        End If
        BitmapStore.RemoveBitmapNr(SheetSpriteID)
    End Sub

    ''' <summary>
    ''' Call after construction or loading: only the file names are saved.
    ''' </summary>
    Public Sub LoadSprites()
        Dim n As Integer
        If UseSheet = False Then
            For n = 0 To 5
                LayerSpriteID(n) = BitmapStore.AddFile(LayerSpriteFileName(n), False, True, False)
            Next
        End If
        SheetSpriteID = BitmapStore.AddFile(SheetFileName, False, True, False)
    End Sub
End Class
