''' <summary>
''' Holds fourteen integer values and saves and restores them through ISerializable. The restoring
''' constructor decides which keys to expect from DrawMod.TGame.Data.Version, so that value must
''' already describe the data being read; keys absent from older data get fixed defaults. Clone
''' gives an independent copy, as every field is a value type.
''' </summary>
<Serializable()> Public Class SFClass
    Implements Runtime.Serialization.ISerializable

    Public Type As Integer
    Public Qty As Integer
    Public Ap As Integer
    Public Rdn As Integer
    Public Xp As Integer
    Public People As Integer
    Public CurrentEntrench As Integer
    Public Mor As Integer
    Public EP As Integer
    Public OffMod As Integer
    Public DefMod As Integer
    Public MoveType As Integer
    Public initialEntrench As Integer
    Public Vigor As Integer

    Function Clone() As SFClass
        Dim NewItem As SFClass

        ' MemberwiseClone copies each Integer field, so changing the copy never affects the
        ' original.
        NewItem = DirectCast(Me.MemberwiseClone(), SFClass)

        Return NewItem
    End Function


    Public Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Type", Type)
        info.AddValue("Qty", Qty)
        info.AddValue("Ap", Ap)
        info.AddValue("Rdn", Rdn)
        info.AddValue("Xp", Xp)
        info.AddValue("People", People)
        info.AddValue("CurrentEntrench", CurrentEntrench)
        info.AddValue("Mor", Mor)
        info.AddValue("EP", EP)
        info.AddValue("OffMod", OffMod)
        info.AddValue("DefMod", DefMod)
        info.AddValue("MoveType", MoveType)
        info.AddValue("initialEntrench", initialEntrench)
        info.AddValue("Vigor", Vigor)
    End Sub

    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        Type = info.GetInt32("Type")
        Qty = info.GetInt32("Qty")
        Ap = info.GetInt32("Ap")
        Rdn = info.GetInt32("Rdn")
        Xp = info.GetInt32("Xp")
        People = info.GetInt32("People")
        CurrentEntrench = info.GetInt32("CurrentEntrench")
        Mor = info.GetInt32("Mor")
        EP = info.GetInt32("EP")
        ' Below version 110, OffMod and DefMod are zeroed without being read. Below 130, MoveType
        ' is -1, and from 130 a missing MoveType also gives -1. From 158 all three keys are
        ' required, and a missing one throws. E.g. version 120 reads OffMod and DefMod but sets
        ' MoveType to -1.
        If DrawMod.TGame.Data.Version < 158 Then
            If DrawMod.TGame.Data.Version >= 110 Then
                OffMod = info.GetInt32("OffMod")
                DefMod = info.GetInt32("DefMod")
            Else
                OffMod = 0
                DefMod = 0
            End If
            If DrawMod.TGame.Data.Version < 130 Then
                MoveType = -1
            Else
                Try
                    MoveType = info.GetInt32("MoveType")
                Catch
                    MoveType = -1
                End Try
            End If
        Else
            OffMod = info.GetInt32("OffMod")
            DefMod = info.GetInt32("DefMod")
            MoveType = info.GetInt32("MoveType")
        End If
        Try
            initialEntrench = info.GetInt32("initialEntrench")
        Catch ex As Exception
            ' Data without this key takes the current entrenchment as its starting value, so the
            ' two start equal.
            initialEntrench = CurrentEntrench
        End Try
        Try
            Vigor = info.GetInt32("Vigor")
        Catch ex As Exception
            Vigor = 100
        End Try
    End Sub


    ''' <summary>
    ''' The argument is not read; every instance starts with Type and MoveType at -1 and Vigor at
    ''' 100, the other fields zero.
    ''' </summary>
    Sub New(ByVal hardcoded As Integer)
        Type = -1
        MoveType = -1
        initialEntrench = 0
        Vigor = 100
    End Sub

    Sub Kill()
    End Sub

    Public Sub LoadSprites()

    End Sub
End Class
