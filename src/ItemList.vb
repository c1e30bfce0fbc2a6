''' <summary>
''' The items a unit or location holds: list.Id is the item type and list.Weight the quantity.
''' </summary>
<Serializable()> _
Public Class ItemList
    Public list As SimpleList

    Public Sub New()
        list = New SimpleList
    End Sub

    ''' <summary>
    ''' The list is copied, so changing the clone leaves this one unchanged.
    ''' </summary>
    Public Function Clone() As ItemList
        Dim tclone As New ItemList
        tclone.list = list.Clone
        Return tclone
    End Function
End Class
