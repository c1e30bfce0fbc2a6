' Answers lookup queries against the shared game object. The queries cover key/value rows in
' string lists, the UDS and temporary UDS key/value arrays on EditObj, library-variable values
' tied to game objects, object indices located by library identity, and DLC availability.
' String-list queries first turn a list id into a slot with GetStringListByID, and a slot of -1
' means the list is absent. Library queries scan LibVarObj, ActionCardObj, PeopleObj and the other
' arrays from 0 to their counters and return the first match, so array order decides between
' duplicates. Misses are reported as sentinels ("KEY_NOT_FOUND", "0", "" or -1), and SetUDSKey is
' the only member here that assigns game data.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Scans the rows of the list, compares column 0 case-insensitively with keyname, and returns
    ''' column 1 of the first match. For example, keyname "Foo" matches a row whose key is "FOO".
    ''' </summary>
    Public Function CheckKey(id As Integer, keyname As String, col As Integer, y2 As Integer) As String
        Dim idnr As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        Dim s As Integer
        ' An unknown list leaves through Exit Function, so the caller gets Nothing (the String
        ' default) rather than "KEY_NOT_FOUND".
        If idnr = -1 Then Exit Function
        ' The key is lowercased once here, and each cell is lowercased inside the loop, so the
        ' match ignores case on both sides.
        keyname = LCase(keyname)
        For s = 0 To game.Data.StringListObj(idnr).Length
            If LCase(game.Data.StringListObj(idnr).Data(s, 0)) = keyname Then
                Return game.Data.StringListObj(idnr).Data(s, 1)
            End If
        Next
        Return "KEY_NOT_FOUND"
    End Function
    ''' <summary>
    ''' Uses the same case-insensitive column 0 search as CheckKey, but returns 1 or 0. An unknown
    ''' list also gives 0, so a missing list looks the same as a missing key.
    ''' </summary>
    Public Function CheckKeyExists(id As Integer, keyname As String, col As Integer, y2 As Integer) As Integer
        Dim str As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        If str = -1 Then Return 0
        Dim s As Integer
        keyname = LCase(keyname)
        For s = 0 To game.Data.StringListObj(str).Length
            If LCase(game.Data.StringListObj(str).Data(s, 0)) = keyname Then
                Return 1
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Matches on two columns, a number in column 0 and a case-insensitive key in column 1, and
    ''' returns column 2 of the first row that matches both.
    ''' </summary>
    Public Function CheckDoubleKey(id As Integer, col0val As Integer, keyname As String, y2 As Integer) As String
        Dim idnr As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        Dim s As Integer
        If idnr = -1 Then Exit Function
        keyname = LCase(keyname)
        For s = 0 To game.Data.StringListObj(idnr).Length
            ' Column 0 is parsed with Val, which reads leading digits and yields 0 for text with
            ' none. So "3abc" matches col0val 3, and an empty or non-numeric cell matches col0val
            ' 0.
            If CInt(Val(game.Data.StringListObj(idnr).Data(s, 0))) = col0val AndAlso LCase(game.Data.StringListObj(idnr).Data(s, 1)) = keyname Then
                Return game.Data.StringListObj(idnr).Data(s, 2)
            End If
        Next
        Return "KEY_NOT_FOUND"
    End Function
    ''' <summary>
    ''' Returns 1 or 0 using the same two-column match as CheckDoubleKey, and an unknown list counts
    ''' as absent.
    ''' </summary>
    Public Function CheckDoubleKeyExists(id As Integer, col0val As Integer, keyname As String, y2 As Integer) As Integer
        Dim str As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        If str = -1 Then Return 0
        Dim s As Integer
        keyname = LCase(keyname)
        For s = 0 To game.Data.StringListObj(str).Length
            If CInt(Val(game.Data.StringListObj(str).Data(s, 0))) = col0val AndAlso LCase(game.Data.StringListObj(str).Data(s, 1)) = keyname Then
                Return 1
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Searches the UDS key array from index 0 up to UDSinputCounter without regard to case and
    ''' returns the paired value. When the counter is -1 the loop does not run and the result is
    ''' "KEY_NOT_FOUND".
    ''' </summary>
    Public Function CheckUDSKey(keyname As String, Optional something2 As String = "", Optional col As Integer = 0, Optional y2 As Integer = 0) As String
        Dim i As Integer
        If game.EditObj.UDSinputCounter > -1 Then
            i = i
        End If
        For i = 0 To game.EditObj.UDSinputCounter
            If LCase(game.EditObj.UDSinputKey(i)) = LCase(keyname) Then
                Return game.EditObj.UDSinputValue(i)
            End If
        Next
        Return "KEY_NOT_FOUND"
    End Function
    ''' <summary>
    ''' Works on the temporary UDS arrays, and unlike CheckUDSKey it reports a miss as "0" rather
    ''' than "KEY_NOT_FOUND".
    ''' </summary>
    Public Function CheckTempUDSKey(keyname As String, something2 As String, col As Integer, y2 As Integer) As String
        Dim i As Integer
        If game.EditObj.TempUDSinputCounter > -1 Then
            i = i
        End If
        For i = 0 To game.EditObj.TempUDSinputCounter
            If LCase(game.EditObj.TempUDSinputKey(i)) = LCase(keyname) Then
                Return game.EditObj.TempUDSinputValue(i)
            End If
        Next
        ' This fallback comparison is case-sensitive, unlike the loop above. A missing
        ' "POLDIFFICULTYLEVEL" gives "-1", but a missing "PolDifficultyLevel" gives "0".
        If keyname = "POLDIFFICULTYLEVEL" Then Return "-1"
        Return "0"
    End Function
    ''' <summary>
    ''' Returns the strings "1" or "0", not integers, so callers that compare the result must
    ''' compare it as text.
    ''' </summary>
    Public Function CheckTempUDSKeyExists(keyname As String, something2 As String, col As Integer, y2 As Integer) As String
        Dim i As Integer
        If game.EditObj.TempUDSinputCounter > -1 Then
            i = i
        End If
        For i = 0 To game.EditObj.TempUDSinputCounter
            If LCase(game.EditObj.TempUDSinputKey(i)) = LCase(keyname) Then
                Return "1"
            End If
        Next
        Return "0"
    End Function
    ''' <summary>
    ''' Overwrites the value of the first key that matches without regard to case, storing the
    ''' number as text (5 becomes "5"). Only if no key matches is a new pair added.
    ''' </summary>
    Public Sub SetUDSKey(keyname As String, value As Integer)
        Dim i As Integer
        For i = 0 To game.EditObj.UDSinputCounter
            If LCase(game.EditObj.UDSinputKey(i)) = LCase(keyname) Then
                game.EditObj.UDSinputValue(i) = value.ToString()
                Exit Sub
            End If
        Next
        ' Reached only when no existing key matched, so repeated calls with the same key update
        ' one entry instead of adding more.
        game.EditObj.UDSAddInput(keyname, value)
    End Sub
    ''' <summary>
    ''' Returns -1 for an unknown list or one whose Length is below 0. Otherwise it hands the list
    ''' slot and weight column to GetRandomFromStringList and passes its result straight back.
    ''' </summary>
    Public Function CheckRandomStringlist(id As Integer, colweight As Integer, dat3 As Integer, dat4 As Integer) As Integer
        Dim idnr As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        If idnr = -1 Then Return -1
        If game.Data.StringListObj(idnr).Length < 0 Then
            Return -1
        End If
        Dim value As Integer = game.ProcessingObj.GetRandomFromStringList(idnr, colweight)
        Return value
    End Function
    ''' <summary>
    ''' Applies the same guards as CheckRandomStringlist, then passes a weight column and a blocked
    ''' column to GetRandomFromStringList2.
    ''' </summary>
    Public Function CheckRandomStringlist2(id As Integer, colweight As Integer, colblocked As Integer, dat4 As Integer) As Integer
        Dim idnr As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        If idnr = -1 Then Return -1
        If game.Data.StringListObj(idnr).Length < 0 Then
            Return -1
        End If
        Dim value As Integer = game.ProcessingObj.GetRandomFromStringList2(idnr, colweight, colblocked)
        Return value
    End Function
    ''' <summary>
    ''' Returns the row index of the first cell in column col that equals finds exactly. The
    ''' comparison is case-sensitive and cells that are Nothing are skipped. Every miss or failed
    ''' guard gives -1.
    ''' </summary>
    Public Function CheckFindInStringlist(id As Integer, col As Integer, finds As String, dat4 As Integer) As Integer
        Dim idnr As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        If id = 14 Then id = id
        If idnr = -1 Then Return -1
        If game.Data.StringListObj(idnr).Length < 0 Then
            Return -1
        End If
        ' Only a col greater than Width is rejected, so col equal to Width still goes on to the
        ' loop.
        If game.Data.StringListObj(idnr).Width < col Then
            Return -1
        End If
        Dim x As Integer
        For x = 0 To game.Data.StringListObj(idnr).Length
            If Not IsNothing(game.Data.StringListObj(idnr).Data(x, col)) Then
                ' The String "=" comparison here is case-sensitive, unlike the LCase-based key
                ' lookups above.
                If game.Data.StringListObj(idnr).Data(x, col) = finds Then
                    Return x
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Works like CheckFindInStringlist, but a row also needs a positive number in column
    ''' col2biggerThan0. Both cells must be non-Nothing before they are compared.
    ''' </summary>
    Public Function CheckFindInStringlist2(id As Integer, col As Integer, finds As String, col2biggerThan0 As Integer) As Integer
        Dim idnr As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        If id = 14 Then id = id
        If idnr = -1 Then Return -1
        If game.Data.StringListObj(idnr).Length < 0 Then
            Return -1
        End If
        If game.Data.StringListObj(idnr).Width < col Then
            Return -1
        End If
        Dim x As Integer
        For x = 0 To game.Data.StringListObj(idnr).Length
            If Not IsNothing(game.Data.StringListObj(idnr).Data(x, col)) AndAlso Not IsNothing(game.Data.StringListObj(idnr).Data(x, col2biggerThan0)) Then
                ' The gate column is read through Val. "2" passes, while "0", "-1" and "abc"
                ' (which Val reads as 0) make the row be skipped even if col equals finds.
                If CInt(Val(game.Data.StringListObj(idnr).Data(x, col2biggerThan0))) > 0 AndAlso game.Data.StringListObj(idnr).Data(x, col) = finds Then
                    Return x
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Uses String.Replace, which is ordinal and replaces every occurrence. An empty s2 throws
    ''' ArgumentException, and a Nothing s3 deletes the matches.
    ''' </summary>
    Public Function CheckStringReplace(s1 As String, s2 As String, s3 As String, y2 As Integer) As String
        Return s1.Replace(s2, s3)
    End Function
    ''' <summary>
    ''' Returns entry dat2 of RegimeSlot for regime dat1, with no range checks on either index.
    ''' </summary>
    Public Function CheckRegimeVar(dat1 As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Return (game.Data.RegimeObj(dat1).RegimeSlot(dat2))
    End Function
    ''' <summary>
    ''' Finds a historical-unit, model or officer variable by library and variable name whose
    ''' instance is either the unit's officer (OffLibId) or the unit itself (LibId). It returns the
    ''' first hit in LibVarObj order, or "" if there is none.
    ''' </summary>
    Public Function CheckLibVarCommander(slot As Integer, libName As String, varName As String, y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            ' In VB "And" binds tighter than "AndAlso", so the LibraryObj lookup only runs once
            ' libSlot > -1 has held, which keeps the index valid.
            If game.Data.LibVarObj(i).libId.libSlot > -1 And (game.Data.LibVarObj(i).type = NewEnums.LibVarType.HistoricalUnit Or game.Data.LibVarObj(i).type = NewEnums.LibVarType.HistoricalUnitModel Or game.Data.LibVarObj(i).type = NewEnums.LibVarType.Officer) AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) AndAlso game.Data.LibVarObj(i).instanceId.id > -1 AndAlso Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                ' Both checks run for each candidate variable in turn. The variable that comes
                ' first in LibVarObj wins, whether it belongs to the officer or to the unit.
                If game.Data.LibVarObj(i).instanceId.id = game.Data.HistoricalUnitObj(slot).OffLibId.id AndAlso game.Data.LibVarObj(i).instanceId.libSlot = game.Data.HistoricalUnitObj(slot).OffLibId.libSlot Then
                    Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                ElseIf game.Data.LibVarObj(i).instanceId.id = game.Data.HistoricalUnitObj(slot).LibId.id AndAlso game.Data.LibVarObj(i).instanceId.libSlot = game.Data.HistoricalUnitObj(slot).LibId.libSlot Then
                    Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                End If
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Finds the first Hex-type variable with the given library and variable name. It then reads
    ''' that variable's per-hex value at (x, y) on map 0 and returns it as text.
    ''' </summary>
    Public Function CheckLibVarHex(x As Integer, y As Integer, libName As String, varName As String) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.Hex AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) AndAlso Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                ' The LibVarObj index i itself is the key into the hex's per-variable values.
                Dim value As String = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(i).ToString
                Return value
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' The variable's instance must match both the id and the library slot of the SFType's LibId.
    ''' Instance ids of -1 are excluded, so unlinked variables never match.
    ''' </summary>
    Public Function CheckLibVarSFType(slot As Integer, libName As String, varName As String, y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.SFtype AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) AndAlso Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) AndAlso game.Data.LibVarObj(i).instanceId.id > -1 AndAlso game.Data.LibVarObj(i).instanceId.id = game.Data.SFTypeObj(slot).LibId.id AndAlso game.Data.LibVarObj(i).instanceId.libSlot = game.Data.SFTypeObj(slot).LibId.libSlot Then
                Return game.Data.LibVarObj(i).GetValue(game.Data, True)
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' LocationType, Road, River and Landscape lookups compare instanceId.id directly with the slot
    ''' index and do not compare instanceId.libSlot.
    ''' </summary>
    Public Function CheckLibVarLocType(slot As Integer, libName As String, varName As String, y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.LocationType AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) AndAlso Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) AndAlso game.Data.LibVarObj(i).instanceId.id = slot Then
                Return game.Data.LibVarObj(i).GetValue(game.Data, True)
            End If
        Next
        Return ""
    End Function
    Public Function CheckLibVarRoad(slot As Integer, libName As String, varName As String, y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.Road AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) AndAlso Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) AndAlso game.Data.LibVarObj(i).instanceId.id = slot Then
                Return game.Data.LibVarObj(i).GetValue(game.Data, True)
            End If
        Next
        Return ""
    End Function
    Public Function CheckLibVarRiver(slot As Integer, libName As String, varName As String, y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.River AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) AndAlso Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) AndAlso game.Data.LibVarObj(i).instanceId.id = slot Then
                Return game.Data.LibVarObj(i).GetValue(game.Data, True)
            End If
        Next
        Return ""
    End Function
    Public Function CheckLibVarPeople(slot As Integer, libName As String, varName As String, y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            ' A variable matches the person's library id, or, when the person has LibId.id = -1,
            ' the slot number itself. In both cases the library slots must agree. For example, a
            ' person in slot 3 with LibId (-1, slot 2) matches a variable whose instance is (3,
            ' 2).
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.People AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) AndAlso Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) AndAlso game.Data.LibVarObj(i).instanceId.id > -1 AndAlso (game.Data.LibVarObj(i).instanceId.id = game.Data.PeopleObj(slot).LibId.id Or (game.Data.LibVarObj(i).instanceId.id = slot And game.Data.PeopleObj(slot).LibId.id = -1)) AndAlso game.Data.LibVarObj(i).instanceId.libSlot = game.Data.PeopleObj(slot).LibId.libSlot Then
                Return game.Data.LibVarObj(i).GetValue(game.Data, True)
            End If
        Next
        Return ""
    End Function
    Public Function CheckLibVarRegime(slot As Integer, libName As String, varName As String, y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            ' Applies the same fallback as the People lookup. A regime without a library id is
            ' matched by its slot number, provided the library slot still agrees.
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.Regime AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) AndAlso Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) AndAlso game.Data.LibVarObj(i).instanceId.id > -1 AndAlso (game.Data.LibVarObj(i).instanceId.id = game.Data.RegimeObj(slot).libId.id Or (game.Data.RegimeObj(slot).libId.id = -1 And game.Data.LibVarObj(i).instanceId.id = slot)) AndAlso game.Data.LibVarObj(i).instanceId.libSlot = game.Data.RegimeObj(slot).libId.libSlot Then
                Return game.Data.LibVarObj(i).GetValue(game.Data, True)
            End If
        Next
        Return ""
    End Function
    Public Function CheckLibVarLandscape(slot As Integer, libName As String, varName As String, y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.Landscape AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) AndAlso Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) AndAlso game.Data.LibVarObj(i).instanceId.id = slot Then
                Return game.Data.LibVarObj(i).GetValue(game.Data, True)
            End If
        Next
        Return ""
    End Function
    Public Function CheckLibVarHistorical(slot As Integer, libName As String, varName As String, y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            ' Applies the same id-or-slot fallback as People and Regime to historical units and
            ' accepts all three unit-related types. Unlike CheckLibVarCommander, it never looks at
            ' the officer's OffLibId.
            If game.Data.LibVarObj(i).libId.libSlot > -1 AndAlso game.Data.LibVarObj(i).instanceId.libSlot = game.Data.HistoricalUnitObj(slot).LibId.libSlot AndAlso (game.Data.LibVarObj(i).instanceId.id = game.Data.HistoricalUnitObj(slot).LibId.id Or (game.Data.HistoricalUnitObj(slot).LibId.id = -1 And game.Data.LibVarObj(i).instanceId.id = slot)) AndAlso (game.Data.LibVarObj(i).type = NewEnums.LibVarType.HistoricalUnit Or game.Data.LibVarObj(i).type = NewEnums.LibVarType.HistoricalUnitModel Or game.Data.LibVarObj(i).type = NewEnums.LibVarType.Officer) AndAlso game.Data.LibVarObj(i).instanceId.id > -1 AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) AndAlso Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                Return game.Data.LibVarObj(i).GetValue(game.Data, True)
            End If
        Next
        Return ""
    End Function
    Public Function CheckLibVarGlobal(libName As String, varName As String, dat3 As Integer, y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            ' General-type variables are matched on library and variable name alone, because no
            ' object instance is involved.
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.General AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) AndAlso Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                Return game.Data.LibVarObj(i).GetValue(game.Data, True)
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Returns the index of the first event picture in the named library whose library id equals
    ''' id. A picture without a library id (-1) instead matches when its own index equals id.
    ''' </summary>
    Public Function CheckGetEventPic(libName As String, id As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.EventPicCounter
            If game.Data.eventPicLibId(i).libSlot > -1 AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.eventPicLibId(i).libSlot).name)) = Trim(LCase(libName)) AndAlso (game.Data.eventPicLibId(i).id = id Or (game.Data.eventPicLibId(i).id = -1 And i = id)) Then
                Return i
            End If
        Next
        Return -1
    End Function
    Public Function CheckGetCardByLib(libName As String, id As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.ActionCardCounter
            ' A card without a library id falls back to matching its array index against id, the
            ' same rule as for event pictures.
            If game.Data.ActionCardObj(i).LibId.libSlot > -1 AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.ActionCardObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) AndAlso (game.Data.ActionCardObj(i).LibId.id = id Or (game.Data.ActionCardObj(i).LibId.id = -1 And i = id)) Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Returns the name of the library that owns the card, or "" when the card has no library slot.
    ''' </summary>
    Public Function CheckGetCardLib(cardnr As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As String
        If game.Data.ActionCardObj(cardnr).LibId.libSlot > -1 Then
            Return game.Data.LibraryObj(game.Data.ActionCardObj(cardnr).LibId.libSlot).name
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Returns 1 or 0. Code 999 reflects test mode or super-admin rights, code 1999 reflects
    ''' MultiplayerLimit, and any other number is first checked with CheckDLCpresent.
    ''' </summary>
    Public Function CheckDLC(nr As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        If nr = 4 Then nr = nr
        If nr = 999 Then
            If game.UserTestMode = True Then Return 1
            If game.SuperAdminRights = True Then Return 1
            Return 0
        ElseIf nr = 1999 Then
            If game.MultiplayerLimit = True Then Return 1
            Return 0
        Else
            ' An item that CheckDLCpresent reports absent always gives 0. The per-product checks
            ' below can only narrow a present item down to 0, never turn an absent one into 1.
            If game.CheckDLCpresent(nr) Then
                If game.Data.Product = NewEnums.Prods.Cmd_Ants And nr = 1 Then
                    'if at game start return all true
                    If game.Data.Round < 1 Then Return 1
                    'otherwise search stringlist 156
                    Dim id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
                    ' The check is id < 1, so the list slot 0 is treated as unusable along with
                    ' -1.
                    If id < 1 Then Return 0
                    ' Val returns a Double, which is converted to Integer here. "2" gives 2 and so
                    ' 1, while "" or "0" give 0 and so 0.
                    Dim givenDLC As Integer = Val(game.Data.StringListObj(id).GetData(0, 55, 2))
                    If givenDLC < 1 Then Return 0
                    Return 1
                ElseIf game.Data.Product = NewEnums.Prods.Cmd_Ants And nr = 2 Then
                    'if at game start return all true
                    If game.Data.Round < 1 Then Return 1
                    'otherwise search stringlist 156
                    Dim id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
                    If id < 1 Then Return 0
                    Dim givenDLC As Integer = Val(game.Data.StringListObj(id).GetData(0, 61, 2))
                    If givenDLC < 1 Then Return 0
                    Return 1
                ElseIf game.Data.Product = NewEnums.Prods.Cmd_Ants And nr = 3 Then
                    'if at game start return all true
                    If game.Data.Round < 1 Then Return 1
                    'otherwise search stringlist 156
                    Dim id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
                    If id < 1 Then Return 0
                    Dim givenDLC As Integer = Val(game.Data.StringListObj(id).GetData(0, 79, 2))
                    If givenDLC < 1 Then Return 0
                    Return 1
                Else
                    ' Every present item other than numbers 1 to 3 under Cmd_Ants is reported
                    ' available without further checks.
                    Return 1
                End If
            Else
                Return 0
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the name of the library that owns the SFType, or "" when its library slot is -1.
    ''' </summary>
    Public Function CheckGetSFTypeLib(nr As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As String
        If game.Data.SFTypeObj(nr).LibId.libSlot > -1 Then
            Return game.Data.LibraryObj(game.Data.SFTypeObj(nr).LibId.libSlot).name
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Negative event numbers return "" before EventObj is indexed.
    ''' </summary>
    Public Function CheckGetEventLib(enr As Integer) As String
        If enr < 0 Then Return ""
        If game.Data.EventObj(enr).LibId.libSlot > -1 Then Return game.Data.LibraryObj(game.Data.EventObj(enr).LibId.libSlot).name
        Return ""
    End Function
    ''' <summary>
    ''' The fallback for people without a library id compares the person's own id field with id, not
    ''' the array index the way the card and picture lookups do.
    ''' </summary>
    Public Function CheckGetPeopleByLib(libName As String, id As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.PeopleCounter
            If game.Data.PeopleObj(i).LibId.libSlot > -1 AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.PeopleObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) AndAlso (game.Data.PeopleObj(i).LibId.id = id Or (game.Data.PeopleObj(i).LibId.id = -1 And game.Data.PeopleObj(i).id = id)) Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Works like CheckGetPeopleByLib. An SFType without a library id is matched by its Id field,
    ''' and the array index of the first match is returned, or -1 if there is none.
    ''' </summary>
    Public Function CheckGetSFTypeByLib(libName As String, id As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i).LibId.libSlot > -1 AndAlso Trim(LCase(game.Data.LibraryObj(game.Data.SFTypeObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) AndAlso (game.Data.SFTypeObj(i).LibId.id = id Or (game.Data.SFTypeObj(i).LibId.id = -1 And game.Data.SFTypeObj(i).Id = id)) Then
                Return i
            End If
        Next
        Return -1
    End Function
End Class
