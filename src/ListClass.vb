''' <summary>
''' The items of a list shown by ListSubPartClass or BigListSubPartClass: a name, a data value
''' handed back on a click, up to four value columns, a colour code, an icon and a flag. The arrays
''' are parallel; ListCount is the index of the last item, -1 when the list is empty. A caller may
''' lower ListCount to drop the items after it.
''' </summary>
Public Class ListClass
    Public ListCount As Integer
    Public ListName() As String
    Public ListData() As Integer
    Public ListValue() As String
    Public ListValue2() As String
    Public ListValue3() As String
    ''' <summary>
    ''' "1" marks the item as chosen in a list part made with tMarkValue4.
    ''' </summary>
    Public ListValue4() As String
    ''' <summary>
    ''' Below 0 the name is drawn in the normal colour; 0 or more marks the item (drawn green).
    ''' </summary>
    Public ListColor() As Integer
    ''' <summary>
    ''' Icon drawn before the name, Nothing when the item has none.
    ''' </summary>
    Public ListBmp() As Bitmap
    ''' <summary>
    ''' Above 0 the list part draws the name in its accent colour; -1 for a plain item.
    ''' </summary>
    Public ListFlag() As Integer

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
        ReDim ListFlag(0)
    End Sub

    ''' <summary>
    ''' Adds an item after ListCount. Values left out are empty strings.
    ''' </summary>
    Public Sub add(ByVal tname As String, ByVal tdata As Integer, Optional ByVal tvalue As String = "", Optional ByVal tvalue2 As String = "", Optional ByVal tvalue3 As String = "", Optional ByVal tvalue4 As String = "", Optional ByVal tcolor As Integer = -1, Optional ByVal tbmp As Bitmap = Nothing, Optional ByVal tflag As Integer = -1)
        ListCount = ListCount + 1
        ReDim Preserve ListName(ListCount)
        ReDim Preserve ListData(ListCount)
        ReDim Preserve ListValue(ListCount)
        ReDim Preserve ListValue2(ListCount)
        ReDim Preserve ListValue3(ListCount)
        ReDim Preserve ListValue4(ListCount)
        ReDim Preserve ListColor(ListCount)
        ReDim Preserve ListBmp(ListCount)
        ReDim Preserve ListFlag(ListCount)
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
        ListFlag(ListCount) = tflag
    End Sub

    ''' <summary>
    ''' Orders the items by name, ignoring case. Items with equal names keep their order.
    ''' </summary>
    Public Sub Sort()
        Dim i As Integer
        Dim j As Integer
        Dim tname As String
        Dim tdata As Integer
        Dim tvalue As String
        Dim tvalue2 As String
        Dim tvalue3 As String
        Dim tvalue4 As String
        Dim tcolor As Integer
        Dim tbmp As Bitmap
        Dim tflag As Integer

        ' Insertion sort: each item moves up past the items whose name sorts after it.
        For i = 1 To ListCount
            tname = ListName(i)
            tdata = ListData(i)
            tvalue = ListValue(i)
            tvalue2 = ListValue2(i)
            tvalue3 = ListValue3(i)
            tvalue4 = ListValue4(i)
            tcolor = ListColor(i)
            tbmp = ListBmp(i)
            tflag = ListFlag(i)
            j = i - 1
            Do While j >= 0
                If String.Compare(ListName(j), tname, StringComparison.OrdinalIgnoreCase) <= 0 Then Exit Do
                ListName(j + 1) = ListName(j)
                ListData(j + 1) = ListData(j)
                ListValue(j + 1) = ListValue(j)
                ListValue2(j + 1) = ListValue2(j)
                ListValue3(j + 1) = ListValue3(j)
                ListValue4(j + 1) = ListValue4(j)
                ListColor(j + 1) = ListColor(j)
                ListBmp(j + 1) = ListBmp(j)
                ListFlag(j + 1) = ListFlag(j)
                j = j - 1
            Loop
            ListName(j + 1) = tname
            ListData(j + 1) = tdata
            ListValue(j + 1) = tvalue
            ListValue2(j + 1) = tvalue2
            ListValue3(j + 1) = tvalue3
            ListValue4(j + 1) = tvalue4
            ListColor(j + 1) = tcolor
            ListBmp(j + 1) = tbmp
            ListFlag(j + 1) = tflag
        Next i
    End Sub
End Class
