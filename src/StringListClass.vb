Imports System.Runtime.Serialization

''' <summary>
''' A table of text cells: Data(row, column) for rows 0 to Length and columns 0 to Width, so an
''' empty table has Length -1 and a table without columns Width -1. Column c has a header
''' ColumnName(c), a display width ColWidth(c) and a value type ColValueType(c); the scenario
''' renumbering code (DataClass.Change*Nr) rewrites the cells of id-typed columns. TempDesc and
''' TempBmp run parallel to Data and carry a table's tooltip text and cell picture for the screen
''' that shows it; they, and specialData, are working data and are not saved.
''' </summary>
''' <remarks>
''' Lookups (FindRow*, FindValue*, GetData*, SetData*, GetDataCount, GetData2Count) compare a cell
''' with the text form of the key, exactly and case-sensitively: the key 7 matches "7" but not
''' "07" or "7.0". A key column beyond Width matches nothing. A lookup that finds no row gives -1
''' (FindRow*), False (FindValue*), 0 (counts) or "" (GetData*). The first matching row wins.
''' Rows are kept in an array with spare room at the end, so adding rows one at a time stays cheap;
''' only rows 0 to Length are in the table.
''' </remarks>
<Serializable()> Public Class StringListClass
    Implements ISerializable

    Public ID As Integer
    Public Name As String
    Public Description As String
    Public LibId As LibIdClass
    Public Width As Integer
    Private RowCounter As Integer
    Public Data(,) As String
    Public ColumnName() As String
    Public ColWidth() As Integer
    Public ColValueType() As NewEnums.LibVarValueType
    Public TempDesc(,) As String
    Public TempBmp(,) As Integer
    Public specialData As SimpleList

    ''' <summary>
    ''' The last row index, -1 for an empty table. Rows change only through the methods below.
    ''' </summary>
    Public ReadOnly Property Length As Integer
        Get
            Return RowCounter
        End Get
    End Property

    ''' <summary>
    ''' Only rows 0 to Length are written. Keys must match the deserialising constructor.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Dim saveData(Length, Width) As String
        Dim saveType(Width) As Integer
        Dim r, c As Integer
        For r = 0 To Length
            For c = 0 To Width
                saveData(r, c) = Data(r, c)
            Next
        Next
        For c = 0 To Width
            saveType(c) = CInt(ColValueType(c))
        Next
        info.AddValue("ID", ID)
        info.AddValue("Name", Name)
        info.AddValue("Description", Description)
        info.AddValue("LibId", LibId)
        info.AddValue("Length", Length)
        info.AddValue("Width", Width)
        info.AddValue("Data", saveData)
        info.AddValue("ColumnName", ColumnName)
        info.AddValue("ColWidth", ColWidth)
        info.AddValue("ColValueType", saveType)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Dim saveType() As Integer
        Dim r, c As Integer
        ID = info.GetInt32("ID")
        Name = info.GetString("Name")
        Description = info.GetString("Description")
        LibId = New LibIdClass
        LibId = DirectCast(info.GetValue("LibId", LibId.GetType), LibIdClass)
        RowCounter = info.GetInt32("Length")
        Width = info.GetInt32("Width")
        Data = CType(info.GetValue("Data", GetType(String(,))), String(,))
        ColumnName = CType(info.GetValue("ColumnName", GetType(String())), String())
        ColWidth = CType(info.GetValue("ColWidth", GetType(Integer())), Integer())
        saveType = CType(info.GetValue("ColValueType", GetType(Integer())), Integer())
        ReDim ColValueType(Width)
        For c = 0 To Width
            ColValueType(c) = CType(saveType(c), NewEnums.LibVarValueType)
        Next
        ReDim TempDesc(Length, Width)
        ReDim TempBmp(Length, Width)
        For r = 0 To Length
            For c = 0 To Width
                TempDesc(r, c) = ""
            Next
        Next
    End Sub

    ''' <summary>
    ''' An empty table (no rows, no columns) with id tid.
    ''' </summary>
    Public Sub New(ByVal tid As Integer)
        ID = tid
        Name = "New Stringlist"
        Description = ""
        LibId = New LibIdClass
        RowCounter = -1
        Width = -1
        ReDim Data(-1, -1)
        ReDim TempDesc(-1, -1)
        ReDim TempBmp(-1, -1)
        ReDim ColumnName(-1)
        ReDim ColWidth(-1)
        ReDim ColValueType(-1)
    End Sub

    ''' <summary>
    ''' Deep copy: the copy shares no arrays with this table.
    ''' </summary>
    Public Function Clone() As StringListClass
        Dim copy As StringListClass
        copy = DirectCast(Me.MemberwiseClone(), StringListClass)
        copy.LibId = LibId.Clone()
        copy.Data = CType(Data.Clone(), String(,))
        copy.TempDesc = CType(TempDesc.Clone(), String(,))
        copy.TempBmp = CType(TempBmp.Clone(), Integer(,))
        copy.ColumnName = CType(ColumnName.Clone(), String())
        copy.ColWidth = CType(ColWidth.Clone(), Integer())
        copy.ColValueType = CType(ColValueType.Clone(), NewEnums.LibVarValueType())
        If Not IsNothing(specialData) Then copy.specialData = specialData.Clone()
        Return copy
    End Function

    ''' <summary>
    ''' Removes every row and column.
    ''' </summary>
    Public Sub Clear()
        RowCounter = -1
        Width = -1
        ReDim Data(-1, -1)
        ReDim TempDesc(-1, -1)
        ReDim TempBmp(-1, -1)
        ReDim ColumnName(-1)
        ReDim ColWidth(-1)
        ReDim ColValueType(-1)
        specialData = Nothing
    End Sub

    ''' <summary>
    ''' Removes every row; the columns stay.
    ''' </summary>
    Public Sub ClearAllRows()
        RowCounter = -1
        ReDim Data(-1, Width)
        ReDim TempDesc(-1, Width)
        ReDim TempBmp(-1, Width)
    End Sub

    ''' <summary>
    ''' Inserts an empty row after row nr, so AddRow(Length) appends one and AddRow(-1) puts one in
    ''' front. An nr beyond Length appends. After appending, Length is the index of the new row.
    ''' </summary>
    Public Sub AddRow(ByVal nr As Integer)
        Dim newData(,) As String
        Dim newDesc(,) As String
        Dim newBmp(,) As Integer
        Dim capacity As Integer
        Dim pos, r, c As Integer
        If Length + 1 > Data.GetUpperBound(0) Then
            capacity = (Length + 1) * 2
            If capacity < 16 Then capacity = 16
            ReDim newData(capacity - 1, Width)
            ReDim newDesc(capacity - 1, Width)
            ReDim newBmp(capacity - 1, Width)
            For r = 0 To Length
                For c = 0 To Width
                    newData(r, c) = Data(r, c)
                    newDesc(r, c) = TempDesc(r, c)
                    newBmp(r, c) = TempBmp(r, c)
                Next
            Next
            Data = newData
            TempDesc = newDesc
            TempBmp = newBmp
        End If
        pos = nr + 1
        If pos > Length + 1 Then pos = Length + 1
        If pos < 0 Then pos = 0
        RowCounter += 1
        For r = Length To pos + 1 Step -1
            For c = 0 To Width
                Data(r, c) = Data(r - 1, c)
                TempDesc(r, c) = TempDesc(r - 1, c)
                TempBmp(r, c) = TempBmp(r - 1, c)
            Next
        Next
        For c = 0 To Width
            Data(pos, c) = ""
            TempDesc(pos, c) = ""
            TempBmp(pos, c) = 0
        Next
    End Sub

    ''' <summary>
    ''' Inserts an empty column named colName after column nr, so AddCol(Width, ...) appends one;
    ''' an nr at or beyond Width also appends, which is how a table is built from scratch with
    ''' AddCol(0, ...), AddCol(1, ...) and so on. The new column is a Number column of width 100.
    ''' </summary>
    Public Sub AddCol(ByVal nr As Integer, ByVal colName As String)
        Dim pos, r, c As Integer
        pos = nr + 1
        If pos > Width + 1 Then pos = Width + 1
        If pos < 0 Then pos = 0
        Width += 1
        ReDim Preserve Data(Data.GetUpperBound(0), Width)
        ReDim Preserve TempDesc(TempDesc.GetUpperBound(0), Width)
        ReDim Preserve TempBmp(TempBmp.GetUpperBound(0), Width)
        ReDim Preserve ColumnName(Width)
        ReDim Preserve ColWidth(Width)
        ReDim Preserve ColValueType(Width)
        For c = Width To pos + 1 Step -1
            For r = 0 To Length
                Data(r, c) = Data(r, c - 1)
                TempDesc(r, c) = TempDesc(r, c - 1)
                TempBmp(r, c) = TempBmp(r, c - 1)
            Next
            ColumnName(c) = ColumnName(c - 1)
            ColWidth(c) = ColWidth(c - 1)
            ColValueType(c) = ColValueType(c - 1)
        Next
        For r = 0 To Length
            Data(r, pos) = ""
            TempDesc(r, pos) = ""
            TempBmp(r, pos) = 0
        Next
        ColumnName(pos) = colName
        ColWidth(pos) = 100
        ColValueType(pos) = NewEnums.LibVarValueType.Number
    End Sub

    ''' <summary>
    ''' Removes row nr; the rows below move up one.
    ''' </summary>
    Public Sub RemoveRow(ByVal nr As Integer)
        Dim r, c As Integer
        If nr < 0 Or nr > Length Then Exit Sub
        For r = nr To Length - 1
            For c = 0 To Width
                Data(r, c) = Data(r + 1, c)
                TempDesc(r, c) = TempDesc(r + 1, c)
                TempBmp(r, c) = TempBmp(r + 1, c)
            Next
        Next
        For c = 0 To Width
            Data(Length, c) = Nothing
            TempDesc(Length, c) = Nothing
            TempBmp(Length, c) = 0
        Next
        RowCounter -= 1
    End Sub

    ''' <summary>
    ''' Removes in one pass every row r with removeFlags(r) True, keeping the order of the others.
    ''' Rows beyond the end of removeFlags stay.
    ''' </summary>
    Public Sub RemoveMultipleRow(ByVal removeFlags() As Boolean)
        Dim r, c, kept As Integer
        kept = -1
        For r = 0 To Length
            If r <= removeFlags.GetUpperBound(0) AndAlso removeFlags(r) Then
                ' dropped
            Else
                kept += 1
                If kept < r Then
                    For c = 0 To Width
                        Data(kept, c) = Data(r, c)
                        TempDesc(kept, c) = TempDesc(r, c)
                        TempBmp(kept, c) = TempBmp(r, c)
                    Next
                End If
            End If
        Next
        For r = kept + 1 To Length
            For c = 0 To Width
                Data(r, c) = Nothing
                TempDesc(r, c) = Nothing
                TempBmp(r, c) = 0
            Next
        Next
        RowCounter = kept
    End Sub

    ''' <summary>
    ''' Removes column nr; the columns to its right move left one.
    ''' </summary>
    Public Sub RemoveCol(ByVal nr As Integer)
        Dim r, c As Integer
        If nr < 0 Or nr > Width Then Exit Sub
        For c = nr To Width - 1
            For r = 0 To Length
                Data(r, c) = Data(r, c + 1)
                TempDesc(r, c) = TempDesc(r, c + 1)
                TempBmp(r, c) = TempBmp(r, c + 1)
            Next
            ColumnName(c) = ColumnName(c + 1)
            ColWidth(c) = ColWidth(c + 1)
            ColValueType(c) = ColValueType(c + 1)
        Next
        Width -= 1
        ReDim Preserve Data(Data.GetUpperBound(0), Width)
        ReDim Preserve TempDesc(TempDesc.GetUpperBound(0), Width)
        ReDim Preserve TempBmp(TempBmp.GetUpperBound(0), Width)
        ReDim Preserve ColumnName(Width)
        ReDim Preserve ColWidth(Width)
        ReDim Preserve ColValueType(Width)
    End Sub

    ''' <summary>
    ''' Appends a row holding values in columns 0, 1, 2 ...; values beyond Width are dropped and
    ''' columns without a value stay "". Afterwards Length is the index of the new row.
    ''' </summary>
    Public Sub AddRowWithData(ByVal ParamArray values() As String)
        Dim c As Integer
        AddRow(Length)
        For c = 0 To values.GetUpperBound(0)
            If c > Width Then Exit For
            If IsNothing(values(c)) Then Data(Length, c) = "" Else Data(Length, c) = values(c)
        Next
    End Sub

    ''' <summary>
    ''' AddRowWithData for the five-column log tables: appends a row with v0 to v4 in columns 0 to 4
    ''' (as far as the table is wide).
    ''' </summary>
    Public Sub AddRowWithDataFast(ByVal v0 As String, ByVal v1 As String, ByVal v2 As String, ByVal v3 As String, ByVal v4 As String)
        AddRow(Length)
        If Width >= 0 Then Data(Length, 0) = v0
        If Width >= 1 Then Data(Length, 1) = v1
        If Width >= 2 Then Data(Length, 2) = v2
        If Width >= 3 Then Data(Length, 3) = v3
        If Width >= 4 Then Data(Length, 4) = v4
    End Sub

    ''' <summary>
    ''' Overwrites row row with values in columns 0, 1, 2 ...; values beyond Width are dropped and
    ''' the other columns keep their text.
    ''' </summary>
    Public Sub SetRowData(ByVal row As Integer, ByVal ParamArray values() As String)
        Dim c As Integer
        If row < 0 Or row > Length Then Exit Sub
        For c = 0 To values.GetUpperBound(0)
            If c > Width Then Exit For
            Data(row, c) = values(c)
        Next
    End Sub

    ''' <summary>
    ''' Sets cell (row, col), first adding rows and columns until the cell exists.
    ''' </summary>
    Public Sub SetItem(ByVal row As Integer, ByVal col As Integer, ByVal value As String)
        If row < 0 Or col < 0 Then Exit Sub
        While Length < row
            AddRow(Length)
        End While
        While Width < col
            AddCol(Width, "New Col")
        End While
        Data(row, col) = value
    End Sub

    ''' <summary>
    ''' The first row whose column col holds value, or -1.
    ''' </summary>
    Public Function FindRow(ByVal col As Integer, ByVal value As Object) As Integer
        Dim r As Integer
        Dim key As String = CStr(value)
        If col < 0 Or col > Width Then Return -1
        For r = 0 To Length
            If Data(r, col) = key Then Return r
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The first row whose column col1 holds value1 and column col2 value2, or -1.
    ''' </summary>
    Public Function FindRow2(ByVal col1 As Integer, ByVal value1 As Object, ByVal col2 As Integer, ByVal value2 As Object) As Integer
        Dim r As Integer
        Dim key1 As String = CStr(value1)
        Dim key2 As String = CStr(value2)
        If col1 < 0 Or col1 > Width Or col2 < 0 Or col2 > Width Then Return -1
        For r = 0 To Length
            If Data(r, col1) = key1 AndAlso Data(r, col2) = key2 Then Return r
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The first row matching three (column, value) pairs, or -1.
    ''' </summary>
    Public Function FindRow3(ByVal col1 As Integer, ByVal value1 As Object, ByVal col2 As Integer, ByVal value2 As Object, ByVal col3 As Integer, ByVal value3 As Object) As Integer
        Dim r As Integer
        Dim key1 As String = CStr(value1)
        Dim key2 As String = CStr(value2)
        Dim key3 As String = CStr(value3)
        If col1 < 0 Or col1 > Width Or col2 < 0 Or col2 > Width Or col3 < 0 Or col3 > Width Then Return -1
        For r = 0 To Length
            If Data(r, col1) = key1 AndAlso Data(r, col2) = key2 AndAlso Data(r, col3) = key3 Then Return r
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Whether some row holds the number value in column col.
    ''' </summary>
    Public Function FindValue(ByVal col As Integer, ByVal value As Integer) As Boolean
        Return FindRow(col, value) > -1
    End Function

    ''' <summary>
    ''' Whether some row holds the number value1 in column col1 and value2 in column col2.
    ''' </summary>
    Public Function FindValue(ByVal col1 As Integer, ByVal value1 As Integer, ByVal col2 As Integer, ByVal value2 As Integer) As Boolean
        Return FindRow2(col1, value1, col2, value2) > -1
    End Function

    ''' <summary>
    ''' Whether some row holds the text value1 in column col1 and value2 in column col2.
    ''' </summary>
    Public Function FindValue2(ByVal col1 As Integer, ByVal value1 As String, ByVal col2 As Integer, ByVal value2 As String) As Boolean
        Return FindRow2(col1, value1, col2, value2) > -1
    End Function

    ''' <summary>
    ''' Column returnCol of the first row whose column col holds value; "" when no row matches.
    ''' </summary>
    Public Function GetData(ByVal col As Integer, ByVal value As Object, ByVal returnCol As Integer) As String
        Dim r As Integer = FindRow(col, value)
        If r = -1 Or returnCol < 0 Or returnCol > Width Then Return ""
        If IsNothing(Data(r, returnCol)) Then Return ""
        Return Data(r, returnCol)
    End Function

    ''' <summary>
    ''' Column returnCol of the first row matching two (column, value) pairs; "" when none does.
    ''' </summary>
    Public Function GetData2(ByVal col1 As Integer, ByVal value1 As Object, ByVal col2 As Integer, ByVal value2 As Object, ByVal returnCol As Integer) As String
        Dim r As Integer = FindRow2(col1, value1, col2, value2)
        If r = -1 Or returnCol < 0 Or returnCol > Width Then Return ""
        If IsNothing(Data(r, returnCol)) Then Return ""
        Return Data(r, returnCol)
    End Function

    ''' <summary>
    ''' Column returnCol of the first row matching three (column, value) pairs; "0" when none does, since
    ''' callers assign it to Integers.
    ''' </summary>
    Public Function GetData3(ByVal col1 As Integer, ByVal value1 As Object, ByVal col2 As Integer, ByVal value2 As Object, ByVal col3 As Integer, ByVal value3 As Object, ByVal returnCol As Integer) As String
        Dim r As Integer = FindRow3(col1, value1, col2, value2, col3, value3)
        If r = -1 Or returnCol < 0 Or returnCol > Width Then Return "0"
        If IsNothing(Data(r, returnCol)) Then Return ""
        Return Data(r, returnCol)
    End Function

    ''' <summary>
    ''' Column returnCol of the first row matching four (column, value) pairs; "" when none does.
    ''' </summary>
    Public Function GetData4(ByVal col1 As Integer, ByVal value1 As Object, ByVal col2 As Integer, ByVal value2 As Object, ByVal col3 As Integer, ByVal value3 As Object, ByVal col4 As Integer, ByVal value4 As Object, ByVal returnCol As Integer) As String
        Dim r As Integer
        Dim key1 As String = CStr(value1)
        Dim key2 As String = CStr(value2)
        Dim key3 As String = CStr(value3)
        Dim key4 As String = CStr(value4)
        If col1 < 0 Or col1 > Width Or col2 < 0 Or col2 > Width Or col3 < 0 Or col3 > Width Or col4 < 0 Or col4 > Width Then Return ""
        If returnCol < 0 Or returnCol > Width Then Return ""
        For r = 0 To Length
            If Data(r, col1) = key1 AndAlso Data(r, col2) = key2 AndAlso Data(r, col3) = key3 AndAlso Data(r, col4) = key4 Then
                If IsNothing(Data(r, returnCol)) Then Return ""
                Return Data(r, returnCol)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Column returnCol of the first row matching five (column, value) pairs; "" when none does.
    ''' </summary>
    Public Function GetData5(ByVal col1 As Integer, ByVal value1 As Object, ByVal col2 As Integer, ByVal value2 As Object, ByVal col3 As Integer, ByVal value3 As Object, ByVal col4 As Integer, ByVal value4 As Object, ByVal col5 As Integer, ByVal value5 As Object, ByVal returnCol As Integer) As String
        Dim r As Integer
        Dim key1 As String = CStr(value1)
        Dim key2 As String = CStr(value2)
        Dim key3 As String = CStr(value3)
        Dim key4 As String = CStr(value4)
        Dim key5 As String = CStr(value5)
        If col1 < 0 Or col1 > Width Or col2 < 0 Or col2 > Width Or col3 < 0 Or col3 > Width Or col4 < 0 Or col4 > Width Or col5 < 0 Or col5 > Width Then Return ""
        If returnCol < 0 Or returnCol > Width Then Return ""
        For r = 0 To Length
            If Data(r, col1) = key1 AndAlso Data(r, col2) = key2 AndAlso Data(r, col3) = key3 AndAlso Data(r, col4) = key4 AndAlso Data(r, col5) = key5 Then
                If IsNothing(Data(r, returnCol)) Then Return ""
                Return Data(r, returnCol)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The number of rows whose column col holds value.
    ''' </summary>
    Public Function GetDataCount(ByVal col As Integer, ByVal value As Object) As Integer
        Dim r, count As Integer
        Dim key As String = CStr(value)
        If col < 0 Or col > Width Then Return 0
        For r = 0 To Length
            If Data(r, col) = key Then count += 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' The number of rows matching two (column, value) pairs.
    ''' </summary>
    Public Function GetData2Count(ByVal col1 As Integer, ByVal value1 As Object, ByVal col2 As Integer, ByVal value2 As Object) As Integer
        Dim r, count As Integer
        Dim key1 As String = CStr(value1)
        Dim key2 As String = CStr(value2)
        If col1 < 0 Or col1 > Width Or col2 < 0 Or col2 > Width Then Return 0
        For r = 0 To Length
            If Data(r, col1) = key1 AndAlso Data(r, col2) = key2 Then count += 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' The highest number (Val) in column col, or -1 for a table without rows. With onlyNumbers,
    ''' cells that hold no number (such as empty ones) are left out; when no cell is left the result
    ''' is -1 as well.
    ''' </summary>
    Public Function GetHighestValue(ByVal col As Integer, Optional ByVal onlyNumbers As Boolean = False) As Integer
        Dim r, v As Integer
        Dim found As Boolean
        Dim highest As Integer = -1
        If col < 0 Or col > Width Then Return -1
        For r = 0 To Length
            If onlyNumbers = False OrElse IsNumeric(Data(r, col)) Then
                v = CInt(Val(Data(r, col)))
                If found = False Or v > highest Then highest = v
                found = True
            End If
        Next
        Return highest
    End Function

    ''' <summary>
    ''' Writes setValue into column setCol of the first row whose column col holds value. With
    ''' addIfMissing a row holding both is appended when none matches; otherwise nothing changes.
    ''' Columns are added when setCol lies beyond Width.
    ''' </summary>
    Public Sub SetData(ByVal col As Integer, ByVal value As Object, ByVal setCol As Integer, ByVal setValue As Object, Optional ByVal addIfMissing As Boolean = False)
        Dim r As Integer
        If col < 0 Or setCol < 0 Then Exit Sub
        While Width < setCol Or Width < col
            AddCol(Width, "New Col")
        End While
        r = FindRow(col, value)
        If r = -1 Then
            If addIfMissing = False Then Exit Sub
            AddRow(Length)
            r = Length
            Data(r, col) = CStr(value)
        End If
        Data(r, setCol) = CStr(setValue)
    End Sub

    ''' <summary>
    ''' SetData with a row matched on two (column, value) pairs.
    ''' </summary>
    Public Sub SetData2(ByVal col1 As Integer, ByVal value1 As Object, ByVal col2 As Integer, ByVal value2 As Object, ByVal setCol As Integer, ByVal setValue As Object, Optional ByVal addIfMissing As Boolean = False)
        Dim r As Integer
        If col1 < 0 Or col2 < 0 Or setCol < 0 Then Exit Sub
        While Width < setCol Or Width < col1 Or Width < col2
            AddCol(Width, "New Col")
        End While
        r = FindRow2(col1, value1, col2, value2)
        If r = -1 Then
            If addIfMissing = False Then Exit Sub
            AddRow(Length)
            r = Length
            Data(r, col1) = CStr(value1)
            Data(r, col2) = CStr(value2)
        End If
        Data(r, setCol) = CStr(setValue)
    End Sub

    ''' <summary>
    ''' SetData with a row matched on three (column, value) pairs.
    ''' </summary>
    Public Sub SetData3(ByVal col1 As Integer, ByVal value1 As Object, ByVal col2 As Integer, ByVal value2 As Object, ByVal col3 As Integer, ByVal value3 As Object, ByVal setCol As Integer, ByVal setValue As Object, Optional ByVal addIfMissing As Boolean = False)
        Dim r As Integer
        If col1 < 0 Or col2 < 0 Or col3 < 0 Or setCol < 0 Then Exit Sub
        While Width < setCol Or Width < col1 Or Width < col2 Or Width < col3
            AddCol(Width, "New Col")
        End While
        r = FindRow3(col1, value1, col2, value2, col3, value3)
        If r = -1 Then
            If addIfMissing = False Then Exit Sub
            AddRow(Length)
            r = Length
            Data(r, col1) = CStr(value1)
            Data(r, col2) = CStr(value2)
            Data(r, col3) = CStr(value3)
        End If
        Data(r, setCol) = CStr(setValue)
    End Sub

    ''' <summary>
    ''' SetData with a row matched on four (column, value) pairs.
    ''' </summary>
    Public Sub SetData4(ByVal col1 As Integer, ByVal value1 As Object, ByVal col2 As Integer, ByVal value2 As Object, ByVal col3 As Integer, ByVal value3 As Object, ByVal col4 As Integer, ByVal value4 As Object, ByVal setCol As Integer, ByVal setValue As Object, Optional ByVal addIfMissing As Boolean = False)
        Dim r As Integer
        Dim key1 As String = CStr(value1)
        Dim key2 As String = CStr(value2)
        Dim key3 As String = CStr(value3)
        Dim key4 As String = CStr(value4)
        If col1 < 0 Or col2 < 0 Or col3 < 0 Or col4 < 0 Or setCol < 0 Then Exit Sub
        While Width < setCol Or Width < col1 Or Width < col2 Or Width < col3 Or Width < col4
            AddCol(Width, "New Col")
        End While
        For r = 0 To Length
            If Data(r, col1) = key1 AndAlso Data(r, col2) = key2 AndAlso Data(r, col3) = key3 AndAlso Data(r, col4) = key4 Then
                Data(r, setCol) = CStr(setValue)
                Exit Sub
            End If
        Next
        If addIfMissing = False Then Exit Sub
        AddRow(Length)
        r = Length
        Data(r, col1) = key1
        Data(r, col2) = key2
        Data(r, col3) = key3
        Data(r, col4) = key4
        Data(r, setCol) = CStr(setValue)
    End Sub
End Class
