' Event actions that change the game state. They cover diplomacy between regimes, creating,
' removing and reordering regimes, transferring hexes and units, variable slots, key/value editing
' of string lists with tab-separated export and import under the metadata folder, recon on the
' event map, and commander values. Every Exec routine takes five parameters, and each one ignores
' the slots it does not need. All routines work on the shared game.Data and game.editObj, and the
' hex-based routines act on game.editObj.EventMap. The string-list routines first resolve a list
' ID through GetStringListByID and do nothing when it returns -1.
Partial Public Class EventRelatedClass
	''' <summary>
	''' Acts only when reg1's current relation toward reg2 differs from the requested one: rel 0
	''' declares war, 1 makes peace and 2 makes an alliance. Any other rel value changes nothing.
	''' Only reg1's side of the relation is checked. When dat4 is 1, the first flag passed to the
	''' processing call is True; otherwise it is False.
	''' </summary>
	Sub ExecSetRelation(reg1 As Integer, reg2 As Integer, rel As Integer, dat4 As Integer, datastring As String)
		If rel = 0 And game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 0 Then
			If dat4 = 1 Then
				game.ProcessingObj.DeclareWar(reg1, reg2, True, False, False)
			Else
				game.ProcessingObj.DeclareWar(reg1, reg2, False, False, False)
			End If
		ElseIf rel = 1 And game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 1 Then
			If dat4 = 1 Then
				game.ProcessingObj.MakePeace(reg1, reg2, True, False)
			Else
				game.ProcessingObj.MakePeace(reg1, reg2, False, False)
			End If
		ElseIf rel = 2 And game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 2 Then
			If dat4 = 1 Then
				game.ProcessingObj.MakeAlliance(reg1, reg2, True, False)
			Else
				game.ProcessingObj.MakeAlliance(reg1, reg2, False, False)
			End If
		End If
	End Sub
	''' <summary>
	''' AddRegime must run first, so that RegimeCounter indexes the new slot. The slot is then
	''' overwritten with a clone of reg1, which takes datastring as its name and uber as its
	''' UberRegime.
	''' </summary>
	Sub ExecAddRegime(ByVal reg1 As Integer, ByVal uber As Integer, dat3 As Integer, dat4 As Integer, datastring As String)
		game.Data.AddRegime(False, False)
		game.Data.RegimeObj(game.Data.RegimeCounter) = game.Data.RegimeObj(reg1).Clone
		game.Data.RegimeObj(game.Data.RegimeCounter).Name = datastring
		game.Data.RegimeObj(game.Data.RegimeCounter).UberRegime = uber
		' Relations are copied from reg1 in both directions, covering every older regime including
		' reg1 itself. For example, if regime 3's relation toward reg1 is 0, then both 3→new and
		' new→3 become 0.
		For i As Integer = 0 To game.Data.RegimeCounter - 1
			game.Data.RegimeObj(i).RegimeRel(game.Data.RegimeCounter) = game.Data.RegimeObj(i).RegimeRel(reg1)
			game.Data.RegimeObj(game.Data.RegimeCounter).RegimeRel(i) = game.Data.RegimeObj(i).RegimeRel(reg1)
		Next i
		' Sprites are loaded after the clone, because the clone replaced the object that AddRegime
		' created.
		game.Data.RegimeObj(game.Data.RegimeCounter).LoadSprites()
		For i As Integer = 0 To game.Data.RegimeCounter
			game.Data.RegimeObj(i).TempCounter = Nothing
			game.Data.RegimeObj(i).TempCounterHigh = Nothing
		Next i
		' This runs last so that the forced alliance (2) with the parent regime overrides the
		' relations copied above.
		If uber > -1 Then
			game.Data.RegimeObj(game.Data.RegimeCounter).RegimeRel(uber) = 2
			game.Data.RegimeObj(uber).RegimeRel(game.Data.RegimeCounter) = 2
		End If
	End Sub
	''' <summary>
	''' With reg1 = -1 the regime is looked up by name. The loop does not stop early, so the last
	''' regime with a matching name wins. If no name matches, nothing is removed.
	''' </summary>
	Sub ExecRemoveRegime(ByVal reg1 As Integer, dat2 As Integer, dat3 As Integer, dat4 As Integer, datastring As String)
		Dim col As Integer
		Dim z As Integer
		Dim a As Integer
		Dim b As Integer
		If reg1 = -1 Then
			b = -1
			For counter As Integer = 0 To game.Data.RegimeCounter
				If game.Data.RegimeObj(counter).Name = datastring Then b = counter
			Next counter
			reg1 = b
		End If
		If reg1 > -1 Then
			' When dat2 > -1, every hex on every map and every unit owned by reg1 is handed to
			' dat2 before removal. When dat2 is -1, the regime is removed without any transfer.
			' MapWidth, MapHeight and UnitCounter are used as inclusive upper indices.
			If dat2 > -1 Then
				For z = 0 To game.Data.MapCounter
					For a = 0 To game.Data.MapObj(z).MapWidth
						For b = 0 To game.Data.MapObj(z).MapHeight
							col = game.Data.MapObj(z).HexObj(a, b).Regime
							If col = reg1 Then game.Data.MapObj(z).HexObj(a, b).Regime = dat2
						Next b
					Next a
				Next z
				For a = 0 To game.Data.UnitCounter
					col = game.Data.UnitObj(a).Regime
					If col = reg1 Then game.Data.UnitObj(a).Regime = dat2
				Next a
			End If
			game.Data.RemoveRegime(reg1)
		End If
	End Sub
	''' <summary>
	''' The his parameter arrives as a historical ID and is replaced by its index. uc is the unit
	''' that carries that historical; if there is none, nothing changes.
	''' </summary>
	Sub ExecAddOOB(ByVal reg As Integer, ByVal his As Integer, dat3 As Integer, dat4 As Integer, datastring As String)
        his = game.handyFunctionsObj.GetHistoricalUnitByID(his)
        Dim uc As Integer = game.handyFunctionsObj.GetUnitByHistorical(his)
		If uc > -1 Then
			game.Data.UnitObj(uc).Regime = reg
			' Besides uc itself, this also transfers every unit sharing the same historical and
			' every unit that IsUnitInHQChain places under uc.
			For b As Integer = 0 To game.Data.UnitCounter
				If game.Data.UnitObj(b).Historical = his Then game.Data.UnitObj(b).Regime = reg
                If game.handyFunctionsObj.IsUnitInHQChain(b, uc) And uc <> b Then
                    game.Data.UnitObj(b).Regime = reg
                End If
            Next b
		End If
	End Sub
	''' <summary>
	''' A colour argument of -1 leaves that channel unchanged. The name is replaced only when
	''' datastring is longer than one character, so an empty or single-character string keeps the
	''' old name.
	''' </summary>
	Sub ExecSetRegimeColor(reg1 As Integer, r As Integer, g As Integer, b As Integer, datastring As String)
		If r > -1 Then game.Data.RegimeObj(reg1).Red = r
		If g > -1 Then game.Data.RegimeObj(reg1).Green = g
		If b > -1 Then game.Data.RegimeObj(reg1).Blue = b
		If Len(datastring) > 1 Then game.Data.RegimeObj(reg1).Name = datastring
	End Sub
    ''' <summary>
    ''' Scans the whole event map, not only the area around the centre, and collects every hex whose
    ''' regime equals the centre hex's regime and whose Distance, called with 9999 as its last
    ''' argument, is at most disperse.
    ''' </summary>
    Function GetDisperseHex(ByVal cx As Integer, ByVal cy As Integer, disperse As Integer) As Coordinate
        'Returns a random hex within the disperse distance that has the same regime as the given hex
        Dim tz As Integer = game.editObj.EventMap
        Dim x As Integer
        Dim y As Integer
        Dim list As New CoordList
        For x = 0 To game.Data.MapObj(tz).MapWidth
            For y = 0 To game.Data.MapObj(tz).MapHeight
                If game.Data.MapObj(tz).HexObj(x, y).Regime = game.Data.MapObj(tz).HexObj(cx, cy).Regime Then
                    If game.handyFunctionsObj.Distance(x, y, tz, cx, cy, tz, 9999) <= disperse Then list.AddCoord(x, y, tz)
                End If
            Next y
        Next x
        ' Rnd is in [0,1), so (counter+1)*Rnd floored gives an index from 0 to counter. With 4
        ' candidates (counter 3), Rnd 0.99 gives 3.96, which becomes 3. When no hex qualifies the
        ' function returns Nothing, and callers must handle that.
        If list.counter > -1 Then Return list.coord(CInt(Int(((list.counter + 1) * Rnd()))))
        Return Nothing
    End Function
    Sub ExecSetGameVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, dat4 As Integer, datastring As String)
        game.Data.GameSlot(dat1) = dat2
    End Sub
	Sub ExecSetTempVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, dat4 As Integer, datastring As String)
		game.Data.TempVar(dat1) = dat2
	End Sub
	''' <summary>
	''' Writes to TempString, which is a separate array from the RealTempString used by
	''' ExecSetTempString and ExecAppendTempString.
	''' </summary>
	Sub ExecSetGroupName(ByVal dat1 As Integer, dat2 As String, dat3 As Integer, dat4 As Integer, datastring As String)
		game.Data.TempString(dat1) = dat2
	End Sub
	Sub ExecSetRegimeVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, dat4 As Integer, datastring As String)
		game.Data.RegimeObj(dat1).RegimeSlot(dat2) = dat3
	End Sub
    Sub ExecSetTempString(ByVal dat1 As Integer, ByVal dat2 As String, dat3 As Integer, dat4 As Integer, datastring As String)
        game.Data.RealTempString(dat1) = dat2
    End Sub
    Sub ExecAppendTempString(ByVal dat1 As Integer, ByVal dat2 As String, dat3 As Integer, dat4 As Integer, datastring As String)
        ' A negative slot is ignored. An unset slot starts as an empty string before dat2 is
        ' appended.
        If dat1 < 0 Then Exit Sub
        If IsNothing(game.Data.RealTempString(dat1)) Then game.Data.RealTempString(dat1) = ""
        game.Data.RealTempString(dat1) &= dat2
    End Sub
	''' <summary>
	''' Rows are appended at the end until Length reaches dat2, and columns until Width reaches
	''' dat3, so that cell (dat2, dat3) exists before it is written. Length and Width act as highest
	''' indices throughout this file, since loops run 0 To Length.
	''' </summary>
	Sub ExecSetStringList(dat1 As Integer, dat2 As Integer, dat3 As Integer, dat4 As String, datastring As String)
        Dim stringListIndex As Integer = game.handyFunctionsObj.GetStringListByID(dat1)
        If stringListIndex = -1 Then Exit Sub
        While game.Data.StringListObj(stringListIndex).Length < dat2
            game.Data.StringListObj(stringListIndex).AddRow(game.Data.StringListObj(stringListIndex).Length)
        End While
		While game.Data.StringListObj(stringListIndex).Width < dat3
			game.Data.StringListObj(stringListIndex).AddCol(game.Data.StringListObj(stringListIndex).Width, "New Col")
		End While
		game.Data.StringListObj(stringListIndex).Data(dat2, dat3) = dat4
    End Sub
	''' <summary>
	''' The key comparison on column 0 is exact and case-sensitive, unlike ExecKey. Every matching
	''' row gets column dat3 set, not only the first match. Columns are widened only when some row
	''' matches.
	''' </summary>
	Sub ExecSetStringListQuick(dat1 As Integer, dat2 As String, dat3 As Integer, dat4 As String, datastring As String)
        Dim i As Integer
        Dim s As Integer = game.handyFunctionsObj.GetStringListByID(dat1)
        If s = -1 Then Exit Sub
        For i = 0 To game.Data.StringListObj(s).Length
            If game.Data.StringListObj(s).Data(i, 0) = dat2 Then
                While game.Data.StringListObj(s).Width < dat3
                    game.Data.StringListObj(s).AddCol(game.Data.StringListObj(s).Width, "New Col")
                End While
                game.Data.StringListObj(s).Data(i, dat3) = dat4
            End If
        Next i
	End Sub
	Sub ExecSetDssDominant(dat1 As Integer, dat2 As Integer, dat3 As Integer, dat4 As Integer, datastring As String)
        game.editObj.dssLastDominant = dat1
    End Sub
    ''' <summary>
    ''' Case-insensitive lookup of keyname in column 0. The first match has its column 1
    ''' overwritten, and the stored key keeps its original casing.
    ''' </summary>
    Sub ExecKey(stringlistid As Integer, keyname As String, tvalue As String, unused As String, datastring As String)
        Dim i As Integer
        Dim s As Integer = game.handyFunctionsObj.GetStringListByID(stringlistid)
        If s = -1 Then Exit Sub
        For i = 0 To game.Data.StringListObj(s).Length
            If LCase(game.Data.StringListObj(s).Data(i, 0)) = LCase(keyname) Then
                game.Data.StringListObj(s).Data(i, 1) = tvalue
                Exit Sub
            End If
        Next i

        'else key didnt exist, add it
        game.Data.StringListObj(s).AddRow(game.Data.StringListObj(s).Length)
        i = game.Data.StringListObj(s).Length
        game.Data.StringListObj(s).Data(i, 0) = keyname
        game.Data.StringListObj(s).Data(i, 1) = tvalue
    End Sub
    ''' <summary>
    ''' Composite key: column 0 is read numerically through Val and CInt, and column 1 is compared
    ''' case-insensitively with dat3; the value lives in column 2. Text that is not numeric reads as
    ''' 0, so "abc" matches dat2 = 0, while "7x" matches 7. CInt throws when the number is outside
    ''' the Integer range.
    ''' </summary>
    Sub ExecDoubleKey(dat1 As Integer, dat2 As Integer, dat3 As String, dat4 As String, datastring As String)
        Dim ipos As Integer
        Dim s As Integer = game.handyFunctionsObj.GetStringListByID(dat1)
        If s = -1 Then Exit Sub
        For ipos = 0 To game.Data.StringListObj(s).Length
            If CInt(Val(game.Data.StringListObj(s).Data(ipos, 0))) = dat2 Then
                If LCase(game.Data.StringListObj(s).Data(ipos, 1)) = LCase(dat3) Then
                    game.Data.StringListObj(s).Data(ipos, 2) = dat4
                    Exit Sub
                End If
            End If
        Next ipos


        'end of list and key not found, add it
        game.Data.StringListObj(s).AddRow(game.Data.StringListObj(s).Length)
        ipos = game.Data.StringListObj(s).Length
        ' The new row stores dat2 as text, so it is read back through Val on later lookups.
        game.Data.StringListObj(s).Data(ipos, 0) = dat2.ToString
        game.Data.StringListObj(s).Data(ipos, 1) = dat3
        game.Data.StringListObj(s).Data(ipos, 2) = dat4
    End Sub
	Sub ExecSetUDStabText(dat1 As String, dat2 As String, dat3 As String, dat4 As String, datastring As String)
		game.EditObj.UDStabText = dat1
	End Sub
	Sub ExecSetUDSbottomText(dat1 As String, dat2 As String, dat3 As String, dat4 As String, datastring As String)
		game.EditObj.UDSbottomText = dat1
	End Sub
	''' <summary>
	''' Sets the popup text together with its mode; the other two setters above take only dat1.
	''' </summary>
	Sub ExecSetUDSpopupText(dat1 As String, dat2 As Integer, dat3 As String, dat4 As String, datastring As String)
		game.EditObj.UDSpopupText = dat1
		game.EditObj.UDSpopupMode = dat2
	End Sub
    ''' <summary>
    ''' Same lookup as ExecKey, but an existing value is extended by string concatenation rather
    ''' than replaced. A new key starts with dat3 as its value.
    ''' </summary>
    Sub ExecKeyAdd(dat1 As Integer, dat2 As String, dat3 As String, dat4 As String, datastring As String)
        Dim i As Integer
        Dim s As Integer = game.handyFunctionsObj.GetStringListByID(dat1)
        If s = -1 Then Exit Sub
        For i = 0 To game.Data.StringListObj(s).Length
            If LCase(game.Data.StringListObj(s).Data(i, 0)) = LCase(dat2) Then
                game.Data.StringListObj(s).Data(i, 1) &= dat3
                Exit Sub
            End If
        Next i
        'end of list and key not found, add it
        game.Data.StringListObj(s).AddRow(game.Data.StringListObj(s).Length)
        i = game.Data.StringListObj(s).Length
        game.Data.StringListObj(s).Data(i, 0) = dat2
        game.Data.StringListObj(s).Data(i, 1) = dat3
    End Sub
    ''' <summary>
    ''' Uses the same composite key as ExecDoubleKey. Column 2 is treated as a number only if it
    ''' survives the round trip of Val, CInt and ToString unchanged.
    ''' </summary>
    Sub ExecDoubleKeyAdd(dat1 As Integer, dat2 As Integer, dat3 As String, dat4 As String, datastring As String)
        Dim ipos As Integer
        Dim s As Integer = game.handyFunctionsObj.GetStringListByID(dat1)
        If s = -1 Then Exit Sub
        For ipos = 0 To game.Data.StringListObj(s).Length
            If CInt(Val(game.Data.StringListObj(s).Data(ipos, 0))) = dat2 Then
                If LCase(game.Data.StringListObj(s).Data(ipos, 1)) = LCase(dat3) Then
                    Dim tnr As Integer = CInt(Val(game.Data.StringListObj(s).Data(ipos, 2)))
                    ' "12" plus dat4 "5" gives "17", and a dat4 that is not numeric adds 0. "12a"
                    ' or "012" fail the round trip, so dat4 is appended as text instead: "12a"
                    ' becomes "12a5".
                    If tnr.ToString = game.Data.StringListObj(s).Data(ipos, 2) Then
                        game.Data.StringListObj(s).Data(ipos, 2) = (CInt(Val(game.Data.StringListObj(s).Data(ipos, 2))) + CInt(Val(dat4))).ToString
                    Else
                        game.Data.StringListObj(s).Data(ipos, 2) &= dat4
                    End If
                    Exit Sub
                End If
            End If
        Next ipos

        'end of list and key not found; add it
        game.Data.StringListObj(s).AddRow(game.Data.StringListObj(s).Length)
        ipos = game.Data.StringListObj(s).Length
        game.Data.StringListObj(s).Data(ipos, 0) = dat2.ToString
        game.Data.StringListObj(s).Data(ipos, 1) = dat3
        game.Data.StringListObj(s).Data(ipos, 2) = dat4
    End Sub
    ''' <summary>
    ''' Always adds numerically. An existing value that is not numeric counts as its Val, so "abc"
    ''' counts as 0. A new key stores valueToAdd exactly as given, without normalising it. Results
    ''' outside the Integer range make CInt throw.
    ''' </summary>
    Sub ExecKeyAddNumeric(ByVal stringlistID As Integer, ByVal keyName As String, ByVal valueToAdd As String, ByVal empty As String, datastring As String)
        Dim i As Integer
        Dim s As Integer = game.handyFunctionsObj.GetStringListByID(stringlistID)
        If s = -1 Then Exit Sub
        For i = 0 To game.Data.StringListObj(s).Length
            If LCase(game.Data.StringListObj(s).Data(i, 0)) = LCase(keyName) Then
                game.Data.StringListObj(s).Data(i, 1) = (CInt(Val(game.Data.StringListObj(s).Data(i, 1))) + CInt(Val(valueToAdd))).ToString
                Exit Sub
            End If
        Next i
        'end of list and key not found; add it
        game.Data.StringListObj(s).AddRow(game.Data.StringListObj(s).Length)
        i = game.Data.StringListObj(s).Length
        game.Data.StringListObj(s).Data(i, 0) = keyName
        game.Data.StringListObj(s).Data(i, 1) = valueToAdd
    End Sub

    ''' <summary>
    ''' Writes rows 0 through Length, each one as columns 0 through Width joined by tabs, with one
    ''' line per row. CreateText overwrites any existing file. A path that resolves outside the
    ''' metadata folder exits without writing anything. A cell that contains a tab will split into
    ''' extra columns when the file is imported again.
    ''' </summary>
    Sub ExecExportStringList(dat1 As Integer, ByVal filename As String, dat3 As Integer, dat4 As Integer, datastring As String)
        Dim i As Integer
        Dim j As Integer
        Dim s As Integer = game.handyFunctionsObj.GetStringListByID(dat1)
        If s = -1 Then Exit Sub
        Dim line As String
        Dim target As String = GetMetadataFilePath(filename)
        If target Is Nothing Then Exit Sub
        Dim sw As IO.StreamWriter = IO.File.CreateText(target)
        For i = 0 To game.Data.StringListObj(s).Length
            line = ""
            For j = 0 To game.Data.StringListObj(s).Width
                If j > 0 Then line &= vbTab
                line &= game.Data.StringListObj(s).Data(i, j)
            Next j
            sw.WriteLine(line)
        Next i
        sw.Close()
    End Sub
    ''' <summary>
    ''' Both paths are normalised with GetFullPath so that segments like ".." are collapsed before
    ''' the prefix test. For example, "..\x.txt" resolves beside the metadata folder, fails
    ''' StartsWith, and returns Nothing.
    ''' </summary>
    Private Function GetMetadataFilePath(ByVal filename As String) As String
        Dim baseDir As String = IO.Path.GetFullPath(game.AppPath & "metadata" & IO.Path.DirectorySeparatorChar)
        ' The trailing separator keeps a sibling folder whose name merely begins with "metadata"
        ' from passing the prefix test.
        If Not baseDir.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then baseDir &= IO.Path.DirectorySeparatorChar
        Dim full As String = IO.Path.GetFullPath(baseDir & filename)
        If Not full.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return full
    End Function
    ''' <summary>
    ''' Returns -1 for an unknown list, an unresolvable path or a missing file. It returns -2 when
    ''' an exception occurs during the reset or the read, and 1 on success.
    ''' </summary>
    Function CheckImportStringList(dat1 As Integer, ByVal filename As String, dat3 As Integer, dat4 As Integer) As Integer
        Dim id As Integer
        Dim libslot As Integer
        Dim libid As Integer
        Dim stringlistname As String
        Dim stringlistid As Integer = game.handyFunctionsObj.GetStringListByID(dat1)
        If stringlistid = -1 Then Return -1

        Dim file As String
        Try
            file = GetMetadataFilePath(filename)
        Catch ex As Exception
            Return -1
        End Try
        If file Is Nothing Then Return -1
        If IO.File.Exists(file) = False Then Return -1

        Dim sr As IO.StreamReader
        Try
            'reset list
            libslot = game.Data.StringListObj(stringlistid).LibId.libSlot
            libid = game.Data.StringListObj(stringlistid).LibId.id
            stringlistname = game.Data.StringListObj(stringlistid).Name
            game.Data.StringListObj(stringlistid) = New StringListClass(game.Data.StringListObj(stringlistid).ID)
            game.Data.StringListObj(stringlistid).LibId = New LibIdClass
            game.Data.StringListObj(stringlistid).LibId.libSlot = libslot
            game.Data.StringListObj(stringlistid).LibId.id = libid
            game.Data.StringListObj(stringlistid).Name = stringlistname
            sr = IO.File.OpenText(file)
            Do While sr.EndOfStream = False
                ' The file variable is reused as the buffer for the current line. Empty lines are
                ' skipped and never create rows.
                file = sr.ReadLine
                If Len(file) > 0 Then
                    game.Data.StringListObj(stringlistid).AddRow(game.Data.StringListObj(stringlistid).Length)
                    ' Each field goes into the row just added, at index Length, and columns are
                    ' added whenever a field index passes Width. For example, "a<tab>b<tab>c"
                    ' fills columns 0 to 2.
                    Dim subs() As String = file.Split(vbTab.ToCharArray)
                    id = -1
                    For Each s As String In subs
                        id += 1
                        If id > game.Data.StringListObj(stringlistid).Width Then game.Data.StringListObj(stringlistid).AddCol(game.Data.StringListObj(stringlistid).Width, "New Col")
                        game.Data.StringListObj(stringlistid).Data(game.Data.StringListObj(stringlistid).Length, id) = s
                    Next s
                End If
            Loop
            sr.Close()
        Catch ex As Exception
            Return -2
        End Try


        Return 1
    End Function
	Sub ExecClearStringList(dat1 As Integer, dat2 As Integer, dat3 As Integer, dat4 As String, datastring As String)
        Dim stringListIndex As Integer = game.handyFunctionsObj.GetStringListByID(dat1)
        If stringListIndex = -1 Then Exit Sub
		' Removes the last row repeatedly until Length is -1, which is the empty state. Columns
		' are kept.
		While game.Data.StringListObj(stringListIndex).Length > -1
			game.Data.StringListObj(stringListIndex).RemoveRow(game.Data.StringListObj(stringListIndex).Length)
		End While
	End Sub
    ''' <summary>
    ''' A dat1 of -1 selects the regime by name, with the last match winning, and the routine exits
    ''' if none matches.
    ''' </summary>
    Sub ExecMoveRegimeUp(ByVal dat1 As Integer, ByVal dat2 As Integer, dat3 As Integer, dat4 As Integer, datastring As String)
        If dat1 = -1 Then
            Dim b As Integer = -1
            For counter As Integer = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(counter).Name = datastring Then b = counter
            Next counter
            dat1 = b
            If dat1 = -1 Then Exit Sub
        End If
        ' MoveRegimeHigher is called at each index from dat1 up to RegimeCounter - 1, following
        ' the regime as it moves. For dat1 = 1 and RegimeCounter = 4, the calls use 1, 2 and 3.
        While dat1 < game.Data.RegimeCounter
            game.Data.MoveRegimeHigher(dat1)
            dat1 += 1
        End While
	End Sub
    ''' <summary>
    ''' For hex (dat1, dat2) on the event map, every regime that is allied with dat3 or is dat3
    ''' itself has its ReconPts raised to at least dat4. Values are never lowered.
    ''' </summary>
    Sub ExecSetRecon(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, dat4 As Integer, datastring As String)
        Dim reg As Integer
        Dim b As Integer
        b = dat3
        For reg = 0 To game.Data.RegimeCounter
            If game.handyFunctionsObj.IsAlliedOrSelf(reg, b, True) = True Then
                If game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).ReconPts(reg) < dat4 Then
                    game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).ReconPts(reg) = dat4
                    ' MaxRecon is raised only for the regime whose turn it currently is.
                    If reg = game.Data.Turn AndAlso game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).MaxRecon < dat4 Then game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).MaxRecon = dat4
                End If
                ' Runs even when recon was not raised. Once the regime has any recon, or the
                ' shroud is off, the map is flagged CanSee and the hex's landscape, sprite and
                ' owner are stored as that regime's last-seen values.
                If game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).ReconPts(reg) >= 1 Or Not game.Data.ShrowdOn Then
                    game.Data.MapObj(game.editObj.EventMap).CanSee = True
                    game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LastLT(reg) = game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LandscapeType
                    game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LastSpr(reg) = game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).SpriteNr
                    game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LastReg(reg) = game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).Regime
                End If
                ' When RuleVar 328 is 1, the same recon floor and snapshot also reach each regime
                ' that IsAlliedOrSelf, called with False, links to reg. HasSeen is set only when
                ' those points actually reach at least 1, not merely because the shroud is off.
                If game.Data.RuleVar(328) = 1 Then
                    For i As Integer = 0 To game.Data.RegimeCounter
                        If i <> reg And game.handyFunctionsObj.IsAlliedOrSelf(i, reg, False) Then
                            If game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).ReconPts(i) < dat4 Then
                                game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).ReconPts(i) = dat4
                            End If
                            If game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).ReconPts(i) >= 1 Or Not game.Data.ShrowdOn Then
                                game.Data.MapObj(game.editObj.EventMap).CanSee = True
                                If game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).ReconPts(i) >= 1 Then game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).HasSeen(i) = 1
                                game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LastLT(i) = game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LandscapeType
                                game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LastSpr(i) = game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).SpriteNr
                                game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LastReg(i) = game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).Regime
                            End If
                        End If
                    Next i
                End If
            End If
        Next reg
    End Sub

    ''' <summary>
    ''' Works like ExecSetRecon, but raises the recon of each matched regime through
    ''' SetHexReconAndZOCUnitMoves, passing dat4 as its last argument, and does not touch MaxRecon
    ''' here. The spread to allies under RuleVar 328 is identical.
    ''' </summary>
    Sub ExecSetRecon2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, dat4 As Integer, datastring As String)
        Dim reg As Integer
        Dim b As Integer
        b = dat3
        For reg = 0 To game.Data.RegimeCounter
            If game.handyFunctionsObj.IsAlliedOrSelf(reg, b, True) = True Then
                game.handyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, -1, dat1, dat2, 0, reg, -1, False, False, False, dat4)
                If game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).ReconPts(reg) >= 1 Or Not game.Data.ShrowdOn Then
                    game.Data.MapObj(game.editObj.EventMap).CanSee = True
                    game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LastLT(reg) = game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LandscapeType
                    game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LastSpr(reg) = game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).SpriteNr
                    game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LastReg(reg) = game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).Regime
                End If
                If game.Data.RuleVar(328) = 1 Then
                    For i As Integer = 0 To game.Data.RegimeCounter
                        If i <> reg And game.handyFunctionsObj.IsAlliedOrSelf(i, reg, False) Then
                            If game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).ReconPts(i) < dat4 Then
                                game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).ReconPts(i) = dat4
                            End If
                            If game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).ReconPts(i) >= 1 Or Not game.Data.ShrowdOn Then
                                game.Data.MapObj(game.editObj.EventMap).CanSee = True
                                If game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).ReconPts(i) >= 1 Then game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).HasSeen(i) = 1
                                game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LastLT(i) = game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LandscapeType
                                game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LastSpr(i) = game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).SpriteNr
                                game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).LastReg(i) = game.Data.MapObj(game.editObj.EventMap).HexObj(dat1, dat2).Regime
                            End If
                        End If
                    Next i
                End If
            End If
        Next reg
    End Sub

    ''' <summary>
    ''' dat1 is a unit index. The three deltas are added to its historical unit, and each result is
    ''' clamped at 0 from below only. For example, CombatMod 3 with dat2 = -5 gives -2, which is
    ''' clamped to 0.
    ''' </summary>
    Sub ExecChangeCommanderSkill(dat1 As Integer, dat2 As Integer, dat3 As Integer, dat4 As Integer, datastring As String)
		Dim i As Integer = game.Data.UnitObj(dat1).Historical
		If i = -1 Then Exit Sub
		game.Data.HistoricalUnitObj(i).CombatMod += dat2
		game.Data.HistoricalUnitObj(i).MoraleMod += dat3
		game.Data.HistoricalUnitObj(i).StaffSize += dat4
		If 0 > game.Data.HistoricalUnitObj(i).CombatMod Then game.Data.HistoricalUnitObj(i).CombatMod = 0
		If 0 > game.Data.HistoricalUnitObj(i).MoraleMod Then game.Data.HistoricalUnitObj(i).MoraleMod = 0
		If 0 > game.Data.HistoricalUnitObj(i).StaffSize Then game.Data.HistoricalUnitObj(i).StaffSize = 0
	End Sub
    ''' <summary>
    ''' dat1 is a historical ID rather than a unit index. The values are set outright, without
    ''' clamping.
    ''' </summary>
    Sub ExecChangeCommanderSkill2(dat1 As Integer, dat2 As Integer, dat3 As Integer, dat4 As Integer, datastring As String)
        Dim i As Integer = game.handyFunctionsObj.GetHistoricalUnitByID(dat1)
        If i = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(i).CombatMod = dat2
        game.Data.HistoricalUnitObj(i).MoraleMod = dat3
        game.Data.HistoricalUnitObj(i).StaffSize = dat4
    End Sub
    ''' <summary>
    ''' Uses the unit index dat1 when it is -1 or greater, and otherwise the historical ID in dat4.
    ''' dat2 from 1 to 5 selects TempVar1 to TempVar5 and 6 selects AIlist; any other value changes
    ''' nothing.
    ''' </summary>
    Sub ExecChangeCommanderTemp(dat1 As Integer, dat2 As Integer, dat3 As Integer, dat4 As Integer, datastring As String)
        Dim stab As Integer
        If dat1 > -1 Then
            stab = game.Data.UnitObj(dat1).Historical
        Else
            stab = game.handyFunctionsObj.GetHistoricalUnitByID(dat4)
        End If

        If stab = -1 Then Exit Sub
        If dat2 = 1 Then game.Data.HistoricalUnitObj(stab).TempVar1 = dat3
        If dat2 = 2 Then game.Data.HistoricalUnitObj(stab).TempVar2 = dat3
        If dat2 = 3 Then game.Data.HistoricalUnitObj(stab).TempVar3 = dat3
        If dat2 = 4 Then game.Data.HistoricalUnitObj(stab).TempVar4 = dat3
        If dat2 = 5 Then game.Data.HistoricalUnitObj(stab).TempVar5 = dat3
        If dat2 = 6 Then game.Data.HistoricalUnitObj(stab).AIlist = dat3
    End Sub
    Sub ExecChangeCommanderDescript(dat1 As Integer, dat2 As String, dat3 As Integer, dat4 As Integer, datastring As String)
        Dim i As Integer = game.handyFunctionsObj.GetHistoricalUnitByID(dat1)
        If i = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(i).Descript = dat2
    End Sub
    ''' <summary>
    ''' dat1 is a unit index. Sprites are reloaded right after the overlay file name changes, so
    ''' that the new file is picked up.
    ''' </summary>
    Sub ExecChangeCommanderOverlay(dat1 As Integer, dat2 As String, dat3 As Integer, dat4 As Integer, datastring As String)
        Dim i As Integer = game.Data.UnitObj(dat1).Historical
        If i = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(i).OverdrawFileName = dat2
        game.Data.HistoricalUnitObj(i).LoadSprites()
    End Sub

End Class
