Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Exec 348, run early when a saved game has been loaded: the caches this class keeps for the
    ''' game in memory (string list ids, farm types, asset presentation, logic results, skill rolls,
    ''' reinforcement move matrix, initial symbol, flags) are dropped so they are rebuilt from the
    ''' loaded data, and the graphic set substitutions of SE_Random 290 are applied again to the
    ''' freshly loaded sprites.
    ''' </summary>
    Public Sub ExecMakeLoadGameEarly(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        tempStringListSet = False
        cacheFarmTypeSet = False
        cacheFarmTypeGameId = -1
        cacheAssetPresUsage = False
        cacheAssetPresList = New SimpleStringList
        cacheCheckLogic = Nothing
        useCacheCheckLogic = False
        Cache_SkillRoll = Nothing
        cache_reinf2_x = -1
        cache_reinf2_y = -1
        cache_reinf2_gameId = -1
        cache_reinf_MakeMoveMatrix2number = -1
        temp_initialSymbolGameID = -1
        cacheFlaggy = Nothing
        If game.Data.FindLibrary("SE_Random") > -1 Then
            Helper_ImplementGraphicSetLoading(True)
            Helper_ImplementGraphicSetLoading(False)
        End If
    End Sub

    ''' <summary>
    ''' Exec 352: applies the SF type modifications listed in string list listId of library libName,
    ''' one per row: SF type id (column 0), stat code as ExecSFTypeStat knows them (column 1) and the
    ''' new value (column 2). With column 3 at 1 the value is a percentage of the current one, for
    ''' the codes that ExecSFTypeStat can also read back (CheckSFTypeStat).
    ''' </summary>
    Public Sub ExecMakeHardcodedSFTypeMods(ByVal libName As String, ByVal listId As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim slot, row, sftype, statCode, value, mode As Integer

        If game.Data.FindLibrary(libName) = -1 Then Exit Sub
        slot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, listId, 0, 0))
        If slot = -1 Then Exit Sub
        For row = 0 To game.Data.StringListObj(slot).Length
            sftype = game.HandyFunctionsObj.GetSFTypeByID(CInt(Val(game.Data.StringListObj(slot).Data(row, 0))))
            statCode = CInt(Val(game.Data.StringListObj(slot).Data(row, 1)))
            value = CInt(Val(game.Data.StringListObj(slot).Data(row, 2)))
            mode = 0
            If game.Data.StringListObj(slot).Width >= 3 Then mode = CInt(Val(game.Data.StringListObj(slot).Data(row, 3)))
            If sftype > -1 And statCode > 0 Then
                If mode = 1 Then value = CInt(CheckSFTypeStat(sftype, statCode, 0, 0) * value / 100)
                ExecSFTypeStat(sftype, statCode, value, 0, "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Exec 357: file operations for user-defined screens. The page text (FINALTEXT of SE_IO 158) is
    ''' kept in the file uds/&lt;datastring&gt;.txt of the game folder: mode 1 saves it, mode 2 loads
    ''' it back (TempVar(999) is 1 when the file was there), mode 3 deletes the file. Names are
    ''' reduced to letters, digits, '-' and '_', so no other folder can be reached.
    ''' </summary>
    Public Sub ExecUdsFileOps(ByVal mode As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim ioList, i As Integer
        Dim fileName, folder, texty As String

        fileName = ""
        For i = 1 To Len(datastring)
            If Char.IsLetterOrDigit(Mid(datastring, i, 1), 0) Or Mid(datastring, i, 1) = "-" Or Mid(datastring, i, 1) = "_" Then fileName &= Mid(datastring, i, 1)
        Next
        If Len(fileName) < 1 Then Exit Sub
        folder = game.AppPath & "uds/"
        fileName = folder & fileName & ".txt"
        ioList = CheckStringlistID("SE_IO", 158, 0, 0)
        game.Data.TempVar(999) = 0
        If mode = 1 Then
            texty = CheckKey(ioList, "FINALTEXT", 0, 0)
            If IsNothing(texty) Or texty = "KEY_NOT_FOUND" Then texty = ""
            If Not System.IO.Directory.Exists(folder) Then System.IO.Directory.CreateDirectory(folder)
            System.IO.File.WriteAllText(fileName, texty)
            game.Data.TempVar(999) = 1
        ElseIf mode = 2 Then
            If System.IO.File.Exists(fileName) Then
                ExecKey(ioList, "FINALTEXT", System.IO.File.ReadAllText(fileName), "", "")
                game.Data.TempVar(999) = 1
            End If
        ElseIf mode = 3 Then
            If System.IO.File.Exists(fileName) Then
                System.IO.File.Delete(fileName)
                game.Data.TempVar(999) = 1
            End If
        End If
    End Sub

End Class
