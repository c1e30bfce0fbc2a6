' Indexes optional portrait and uniform overlay layers by scanning subfolders of
' graphics/shadow/newgfx/portraits and turning each folder of PNG files into one
' SeNewGfxPortraitClass entry. IndexNewGraphics runs the portrait and vidcom indexers and marks
' the work done, and RemoveIndexNewGraphics empties both indexes again. The indexes live in shared
' fields: seNewGfxPortraitObj and seNewGfxVidcomObj hold the entries, and the matching counters
' hold the last filled index, with -1 meaning empty. The Get functions scan slots 0 through the
' counter in order and return the first match, or Nothing.
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Indexing runs at most once until RemoveIndexNewGraphics clears the flag, and only when
    ''' Product is 7 and allowNewGfx is set. The flag is set only after both indexers return.
    ''' </summary>
    Public Sub IndexNewGraphics()
        If seNewGfxIndexed = True Then Exit Sub
        If game.Data.Product <> 7 Then Exit Sub
        If game.allowNewGfx = False Then Exit Sub
        IndexNewGraphicsPortrait()
        IndexNewGraphicsVidcom()
        seNewGfxIndexed = True
    End Sub

    ''' <summary>
    ''' The same guards as IndexNewGraphics apply here, so if Product or allowNewGfx changed after
    ''' indexing, nothing is reset and the flag stays True. ReDim without Preserve replaces each
    ''' array with a fresh two-slot array. The -1 counters make every lookup loop run zero times.
    ''' </summary>
    Public Sub RemoveIndexNewGraphics()
        If seNewGfxIndexed = False Then Exit Sub
        If game.Data.Product <> 7 Then Exit Sub
        If game.allowNewGfx = False Then Exit Sub
        seNewGfxPortraitCounter = -1
        ReDim seNewGfxPortraitObj(1)
        seNewGfxVidcomCounter = -1
        ReDim seNewGfxVidcomObj(1)
        seNewGfxIndexed = False
    End Sub

    ''' <summary>
    ''' If two folders parse to the same group number, the one enumerated first wins. The function
    ''' returns Nothing when there is no match or the counter is -1.
    ''' </summary>
    Public Function GetPortraitObj(ByVal portraitGroupId As Integer) As SeNewGfxPortraitClass
        For i As Integer = 0 To seNewGfxPortraitCounter
            If seNewGfxPortraitObj(i).portraitGroup = portraitGroupId Then Return seNewGfxPortraitObj(i)
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Both sides are lowercased, so group names match regardless of case.
    ''' </summary>
    Public Function GetVidcomObj(ByVal vidcomGroupId As String) As SeNewGfxVidcomClass
        For i As Integer = 0 To seNewGfxVidcomCounter
            If seNewGfxVidcomObj(i).vidcomGroup.ToLower = vidcomGroupId.ToLower Then Return seNewGfxVidcomObj(i)
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' The scan covers the same shared array as GetPortraitObj, but compares uniformGroup instead.
    ''' </summary>
    Public Function GetUniformObj(ByVal uniformGroupId As Integer) As SeNewGfxPortraitClass
        For i As Integer = 0 To seNewGfxPortraitCounter
            If seNewGfxPortraitObj(i).uniformGroup = uniformGroupId Then Return seNewGfxPortraitObj(i)
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' This method does not check seNewGfxIndexed, so a direct call rebuilds the index from slot 0
    ''' and overwrites earlier entries.
    ''' </summary>
    Public Sub IndexNewGraphicsPortrait()
        If game.allowNewGfxPortrait = False Then Exit Sub
        Dim dInfo, dInfo2 As IO.DirectoryInfo
        Dim dInfos() As IO.DirectoryInfo = Nothing
        Dim failed As Boolean
        ' A missing or unreadable portraits folder exits here, before the counter is reset, which
        ' leaves any earlier index untouched.
        Try
            dInfo = New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory & "graphics/shadow/newgfx/portraits/")
            dInfos = dInfo.GetDirectories
            failed = False
        Catch
            failed = True
        End Try
        If failed = True Then Exit Sub

        seNewGfxPortraitCounter = -1

        For Each itm In dInfos
            dInfo = itm
            Dim folderCode As String = dInfo.Name.ToLower

            ' folderCode is lowercased, and InStr matches the keyword anywhere in the name. For
            ' example, "PortraitGroup12" becomes "12" and Val gives 12, while a name with no
            ' digits gives 0. A name containing both keywords is indexed by both branches.
            If InStr(folderCode, "portraitgroup") > 0 Then
                'Portrait
                Dim pGroup As Integer = CInt(Val(folderCode.Replace("portraitgroup", "")))
                dInfo2 = New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory & "graphics/shadow/newgfx/portraits/" & dInfo.Name & "/")
                Dim fInfos() As IO.FileInfo = dInfo2.GetFiles("*.png")
                ' A folder without PNG files adds no entry and leaves the counter unchanged.
                If fInfos.Length > 0 Then
                    seNewGfxPortraitCounter += 1
                    ' The array is kept one slot longer than the counter, so the trailing slot
                    ' stays empty until the next folder claims it.
                    ReDim Preserve seNewGfxPortraitObj(seNewGfxPortraitCounter + 1)
                    Dim fileCounter As Integer = -1
                    ' The arrays are sized by the full PNG count, which is an upper bound because
                    ' rejected files take no slot.
                    Dim obj As New SeNewGfxPortraitClass(0, pGroup, fInfos.Length)

                    For Each step1 In fInfos
                        Dim fInfo As IO.FileInfo = step1
                        Dim fileSplitId As Integer
                        Dim fileCode As String, fileCodeNoExt() As String
                        Dim fileInfoString() As String

                        Dim validFile As Boolean = True
                        fileCode = fInfo.Name
                        ' Only the text before the first dot is kept. For example,
                        ' "hair-set1-brown_age-2.png" gives "hair-set1-brown_age-2", and the
                        ' stored path re-adds ".png" to that part. A name with extra dots would
                        ' therefore produce a path to a different file.
                        fileCodeNoExt = fileCode.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)

                        If fileCodeNoExt.Length > 0 Then
                            ' Underscores split off the layer descriptor (part 0) from optional
                            ' condition tokens (later parts).
                            fileInfoString = fileCodeNoExt(0).Split(New Char() {"_"c}, StringSplitOptions.RemoveEmptyEntries)

                            If fileInfoString.Length > 0 Then
                                Dim fileLayerString() As String

                                For fileSplitId = 0 To fileInfoString.Length - 1
                                    fileCode = fileInfoString(fileSplitId)
                                    fileLayerString = fileCode.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)

                                    If fileSplitId = 0 Then
                                        'Layer names
                                        If fileLayerString.Length >= 3 Then 'at least three
                                            fileCode = fileLayerString(0).ToLower
                                            Dim fileType As Integer = -1
                                            If fileCode = "base" Then fileType = 0
                                            If fileCode = "eyesnose" Then fileType = 1000
                                            If fileCode = "mouth" Then fileType = 2000
                                            If fileCode = "mouthnose" Then fileType = 3000
                                            If fileCode = "eyes" Then fileType = 4000
                                            If fileCode = "adultskin" Then fileType = 4500
                                            If fileCode = "elderlyskin" Then fileType = 5000
                                            If fileCode = "hair" Then fileType = 6000
                                            If fileCode = "grayhair" Then fileType = 6100
                                            If fileCode = "glasses" Then fileType = 7000
                                            If fileCode = "hat" Then fileType = 8000

                                            If fileCode = "beard" Then fileType = 6200
                                            If fileCode = "graybeard" Then fileType = 6300

                                            ' An unrecognised keyword leaves fileType at -1, and
                                            ' the file is rejected.
                                            If fileType > -1 Then
                                                ' fileCounter advances only for accepted files, so
                                                ' slots 0 through fileCounter are filled with no
                                                ' gaps and obj.fileCounter mirrors the last one.
                                                fileCounter += 1
                                                obj.fileName(fileCounter) = "shadow/newgfx/portraits/" & dInfo2.Name & "/" & fileCodeNoExt(0) & ".png"
                                                obj.fileLabel(fileCounter) = fileLayerString(2).ToLower
                                                obj.fileType(fileCounter) = fileType
                                                obj.fileCollection(fileCounter) = fileLayerString(1).ToLower
                                                obj.fileCounter = fileCounter
                                            Else
                                                ' Clearing validFile stops this file's later tokens
                                                ' from being attached to the slot of the previously
                                                ' accepted file.
                                                validFile = False
                                            End If
                                        Else
                                            validFile = False
                                        End If
                                    End If


                                    ' Each later token "name-number" is added to this file's
                                    ' fileVars list. For example, "age-2" adds ("age", 2), a bare
                                    ' "age" defaults to 1, and a non-numeric number gives 0. The
                                    ' list is created on the first such token.
                                    If fileSplitId >= 1 AndAlso validFile Then
                                        fileCode = fileLayerString(0).ToLower
                                        If fileCode.Length >= 1 Then
                                            Dim minimumGraphic As Integer = 1
                                            If fileLayerString.Length >= 2 Then minimumGraphic = CInt(Val(fileLayerString(1)))
                                            If IsNothing(obj.fileVars(fileCounter)) = True Then obj.fileVars(fileCounter) = New SimpleStringList
                                            obj.fileVars(fileCounter).Add(fileCode, minimumGraphic, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                    ' The entry fills the slot reserved before the file loop, even if every file
                    ' in the folder was rejected.
                    seNewGfxPortraitObj(seNewGfxPortraitCounter) = obj
                End If
            End If


            ' The uniform check is a separate If rather than ElseIf, and it parses the folder
            ' exactly like the portrait branch.
            If InStr(folderCode, "uniformgroup") > 0 Then
                'UniformOverlay
                Dim pGroup As Integer = CInt(Val(folderCode.Replace("uniformgroup", "")))
                dInfo2 = New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory & "graphics/shadow/newgfx/portraits/" & dInfo.Name & "/")
                Dim fInfos() As IO.FileInfo = dInfo2.GetFiles("*.png")
                If fInfos.Length > 0 Then
                    seNewGfxPortraitCounter += 1
                    ReDim Preserve seNewGfxPortraitObj(seNewGfxPortraitCounter + 1)
                    Dim fileCounter As Integer = -1
                    ' Here the group number goes in the first constructor argument and zero in the
                    ' second, the reverse of the portrait branch.
                    Dim obj As New SeNewGfxPortraitClass(pGroup, 0, fInfos.Length)

                    For Each step1 In fInfos
                        Dim fInfo As IO.FileInfo = step1
                        Dim fileSplitId As Integer
                        Dim fileCode As String, fileCodeNoExt() As String
                        Dim fileInfoString() As String

                        Dim validFile As Boolean = True
                        fileCode = fInfo.Name
                        fileCodeNoExt = fileCode.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)

                        If fileCodeNoExt.Length > 0 Then
                            fileInfoString = fileCodeNoExt(0).Split(New Char() {"_"c}, StringSplitOptions.RemoveEmptyEntries)

                            If fileInfoString.Length > 0 Then
                                Dim fileLayerString() As String

                                For fileSplitId = 0 To fileInfoString.Length - 1
                                    fileCode = fileInfoString(fileSplitId)
                                    fileLayerString = fileCode.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)

                                    If fileSplitId = 0 Then
                                        'Layer names
                                        If fileLayerString.Length >= 3 Then 'at least three
                                            fileCode = fileLayerString(0).ToLower
                                            Dim fileType As Integer = -1
                                            ' Only these five keywords are accepted for uniform
                                            ' layers; any other keyword rejects the file.
                                            If fileCode = "army" Then fileType = 9001
                                            If fileCode = "airforce" Then fileType = 9002
                                            If fileCode = "navy" Then fileType = 9003

                                            If fileCode = "private" Then fileType = 9011
                                            If fileCode = "manager" Then fileType = 9012

                                            If fileType > -1 Then
                                                fileCounter += 1
                                                obj.fileName(fileCounter) = "shadow/newgfx/portraits/" & dInfo2.Name & "/" & fileCodeNoExt(0) & ".png"
                                                obj.fileLabel(fileCounter) = fileLayerString(2).ToLower
                                                obj.fileType(fileCounter) = fileType
                                                obj.fileCollection(fileCounter) = fileLayerString(1).ToLower
                                                obj.fileCounter = fileCounter
                                            Else
                                                validFile = False
                                            End If
                                        Else
                                            validFile = False
                                        End If
                                    End If


                                    ' Condition tokens are parsed as in the portrait branch, with
                                    ' the same default of 1 and the same lazy list creation.
                                    If fileSplitId >= 1 AndAlso validFile Then
                                        fileCode = fileLayerString(0).ToLower
                                        If fileCode.Length >= 1 Then
                                            Dim minimumGraphic As Integer = 1
                                            If fileLayerString.Length >= 2 Then minimumGraphic = CInt(Val(fileLayerString(1)))
                                            If IsNothing(obj.fileVars(fileCounter)) = True Then obj.fileVars(fileCounter) = New SimpleStringList
                                            obj.fileVars(fileCounter).Add(fileCode, minimumGraphic, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                    ' Uniform and portrait entries share one counter and array, so they are
                    ' interleaved in the order the folders are enumerated.
                    seNewGfxPortraitObj(seNewGfxPortraitCounter) = obj
                End If
            End If


        Next



    End Sub


End Class
