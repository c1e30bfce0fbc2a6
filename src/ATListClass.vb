''' <summary>
''' The items of an AT style list (ATListSubPartClass, and the wrapped lines of TextAreaClass2):
''' a name, a data value handed back on a click, up to four value columns, a colour code, an icon
''' and an icon backdrop colour. The arrays are parallel; ListCount is the index of the last item,
''' -1 when the list is empty.
''' </summary>
Public Class ATListClass
    Public ListCount As Integer
    Public ListName() As String
    Public ListData() As Integer
    Public ListValue() As String
    Public ListValue2() As String
    Public ListValue3() As String
    Public ListValue4() As String
    ''' <summary>
    ''' Below 0 the name is drawn in the normal colours; 0 or more marks the item (drawn green).
    ''' </summary>
    Public ListColor() As Integer
    ''' <summary>
    ''' Icon drawn before the name, Nothing when the item has none.
    ''' </summary>
    Public ListBmp() As Bitmap
    ''' <summary>
    ''' Colour behind the icon; ListR -1 means none.
    ''' </summary>
    Public ListR() As Integer
    Public ListG() As Integer
    Public ListB() As Integer

    Public Sub New()
        ListCount = -1
        ReDim ListName(0)
        ReDim ListData(0)
        ReDim ListValue(0)
        ReDim ListValue2(0)
        ReDim ListValue3(0)
        ReDim ListValue4(0)
        ReDim ListColor(0)
        ReDim ListBmp(0)
        ReDim ListR(0)
        ReDim ListG(0)
        ReDim ListB(0)
    End Sub

    ''' <summary>
    ''' Adds an item at the end. Values left out are empty strings.
    ''' </summary>
    Public Sub add(ByVal tname As String, ByVal tdata As Integer, Optional ByVal tvalue As String = "", Optional ByVal tvalue2 As String = "", Optional ByVal tvalue3 As String = "", Optional ByVal tvalue4 As String = "", Optional ByVal tcolor As Integer = -1, Optional ByVal tbmp As Bitmap = Nothing, Optional ByVal tr As Integer = -1, Optional ByVal tg As Integer = -1, Optional ByVal tb As Integer = -1)
        ListCount = ListCount + 1
        ReDim Preserve ListName(ListCount)
        ReDim Preserve ListData(ListCount)
        ReDim Preserve ListValue(ListCount)
        ReDim Preserve ListValue2(ListCount)
        ReDim Preserve ListValue3(ListCount)
        ReDim Preserve ListValue4(ListCount)
        ReDim Preserve ListColor(ListCount)
        ReDim Preserve ListBmp(ListCount)
        ReDim Preserve ListR(ListCount)
        ReDim Preserve ListG(ListCount)
        ReDim Preserve ListB(ListCount)
        If IsNothing(tname) Then tname = ""
        If IsNothing(tvalue) Then tvalue = ""
        If IsNothing(tvalue2) Then tvalue2 = ""
        If IsNothing(tvalue3) Then tvalue3 = ""
        If IsNothing(tvalue4) Then tvalue4 = ""
        ListName(ListCount) = tname
        ListData(ListCount) = tdata
        ListValue(ListCount) = tvalue
        ListValue2(ListCount) = tvalue2
        ListValue3(ListCount) = tvalue3
        ListValue4(ListCount) = tvalue4
        ListColor(ListCount) = tcolor
        ListBmp(ListCount) = tbmp
        ListR(ListCount) = tr
        ListG(ListCount) = tg
        ListB(ListCount) = tb
    End Sub
End Class
