' Two catalogue classes keep parallel arrays that describe graphics files, where slot i is read
' across fileName, fileType, fileLabel, fileCollection and fileVars and valid slots run from 0 to
' fileCounter. Callers create an instance with a slot count and then fill the slots; the lookups
' call ToLower, Length and comparisons on the names and collections, so those entries are expected
' to be set. The portrait class filters slots by type, collection and tag values, then hands
' weighted candidates to a SimpleList for a random pick, and it pairs hair and beard picks with
' gray counterparts. Its uniform picker uses a seed, scores candidates by tag bonuses and runs a
' nested first pass to find a group id. The vidcom class keeps the same layout plus fileExt and
' can grow in place.
Option Strict On

Public Class SeNewGfxPortraitClass
    ''' <summary>
    ''' Highest valid slot index, not a count; -1 means no slots, and every array is sized to
    ''' fileCounter + 1.
    ''' </summary>
    Public fileCounter As Integer = -1
    Public uniformGroup As Integer
    Public portraitGroup As Integer
    Public fileName(1) As String
    Public fileType(1) As Integer
    Public fileLabel(1) As String
    Public fileCollection(1) As String
    Public fileVars(1) As SimpleStringList

    Public Sub New(ByVal tUniGroup As Integer,
                   ByVal tPortGroup As Integer,
                   Optional ByVal numberOfFileSlots As Integer = -1)
        ' The default -1 makes every ReDim produce an empty array; a value of 3 gives slots 0 to
        ' 3, which is four entries.
        fileCounter = numberOfFileSlots
        uniformGroup = tUniGroup
        portraitGroup = tPortGroup
        ReDim fileName(fileCounter)
        ReDim fileType(fileCounter)
        ReDim fileLabel(fileCounter)
        ReDim fileCollection(fileCounter)
        ReDim fileVars(fileCounter)
    End Sub

    ''' <summary>
    ''' Scans every slot, including ones never filled, which still hold type 0, so asking for type 0
    ''' also counts empty slots.
    ''' </summary>
    Public Function CountFileType(ByVal tType As Integer) As Integer
        Dim counter As Integer = 0
        Dim i As Integer
        For i = 0 To fileCounter
            If fileType(i) = tType Then
                counter += 1
            End If
        Next i
        Return counter
    End Function

    ''' <summary>
    ''' Matches case-insensitively when the stored name is contained in tFileName, not only when it
    ''' is equal; the first such slot that has the tag wins. A result of 0 means either no match or
    ''' a tag whose value is 0.
    ''' </summary>
    Public Function FindFileVarValue(ByVal tFileName As String,
                                     ByVal tVarName As String) As Integer
        Dim i As Integer
        Dim j As Integer

        For i = 0 To fileCounter
            If InStr(tFileName.ToLower, fileName(i).ToLower) > 0 Then
                If IsNothing(fileVars(i)) = False Then
                    For j = 0 To fileVars(i).Counter Step 1
                        If fileVars(i).Id(j).ToLower = tVarName.ToLower Then
                            Return fileVars(i).Weight(j)
                        End If
                    Next j
                End If
            End If
        Next i

        Return 0
    End Function

    Public Function GetRandomCollection() As String
        Dim tReturnValue As New Coordinate
        tReturnValue.x = -1
        tReturnValue.y = -1

        Dim i As Integer
        Dim itemList As New SimpleStringList
        For i = 0 To Me.fileCounter Step 1
            ' Only slots with a non-empty collection name take part, and each one is added once
            ' with weight 1.
            If Me.fileCollection(i).Length >= 1 Then
                itemList.AddWeight(Me.fileCollection(i), 1)
            End If
        Next i

        Dim tScore As Integer = -1
        If itemList.Counter > -1 Then
            ' Random.Next has an exclusive upper bound, so with Counter 2 the index is drawn from
            ' 0, 1 or 2, one per added entry.
            tScore = DrawMod.RandyNumber.Next(0, itemList.Counter + 1)
        End If

        If tScore > -1 Then
            Return itemList.Id(tScore)
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Returns slot indexes rather than names: x is the chosen file, and y is a matching gray hair
    ''' or beard slot for types 6000 and 6200. Both stay -1 when nothing fits in any collection.
    ''' </summary>
    Public Function GetRandomPortraitFile(ByVal typeNr As Integer,
                                        ByVal tcollect As String,
                                        Optional ByVal mustHaveKey As String = "",
                                        Optional ByVal mustHaveKeyMinimumValue As Integer = 0,
                                        Optional ByVal cultureGroupId As Integer = 0,
                                        Optional ByVal techLevel As Integer = 0) As Coordinate
        Dim tReturnValue As New Coordinate
        tReturnValue.x = -1
        tReturnValue.y = -1

        Dim i As Integer
        Dim j As Integer
        Dim tPotentialList As New SimpleList
        For i = 0 To Me.fileCounter Step 1
            If Me.fileType(i) = typeNr Then
                If Me.fileCollection(i) = tcollect Or tcollect = "" Then
                    'check whether portrait uses correct culture group
                    Dim allowed As Boolean = True
                    ' For a slot with a tag list, allowed starts False and is turned on either by
                    ' the first tag when no required key is given or by the required key reaching
                    ' a minimum above 0. With mustHaveKey "" and tags [mintl=3] at techLevel 2,
                    ' j=0 sets allowed, then mintl 3 > 2 clears it, so the slot is dropped. A
                    ' non-Nothing list with Counter -1 runs no loop and stays excluded.
                    allowed = False
                    Dim tTempExtraWeigth As Integer = 0
                    If IsNothing(Me.fileVars(i)) = False Then
                        For j = 0 To Me.fileVars(i).Counter Step 1
                            If mustHaveKey.Length > 0 Then
                                If Me.fileVars(i).Id(j).ToLower = mustHaveKey.ToLower Then
                                    If mustHaveKeyMinimumValue > 0 And Me.fileVars(i).Weight(j) >= mustHaveKeyMinimumValue Then
                                        allowed = True
                                    End If
                                End If
                            End If
                            If mustHaveKey = "" And j = 0 Then allowed = True

                            ' Each tag is checked in turn. A mintl, maxtl or variant tag that
                            ' does not fit clears allowed; only a later required-key tag sets it
                            ' again.
                            If Me.fileVars(i).Id(j).ToLower = "mintl" Then
                                If Me.fileVars(i).Weight(j) > techLevel Then allowed = False
                            ElseIf Me.fileVars(i).Id(j).ToLower = "maxtl" Then
                                If Me.fileVars(i).Weight(j) < techLevel Then allowed = False
                            ElseIf Me.fileVars(i).Id(j).ToLower = "variant" Then
                                If Me.fileVars(i).Weight(j) <> cultureGroupId Then allowed = False
                            ElseIf Me.fileVars(i).Id(j).ToLower = "extraw" Then
                                ' Every extraw tag adds to the weight, so tags extraw=5 and
                                ' extraw=15 give 10 + 20 = 30 against 10 for an untagged file.
                                tTempExtraWeigth += Me.fileVars(i).Weight(j)
                            End If

                        Next j
                    Else
                        ' Files without any tag list pass every tag filter and get the base weight
                        ' of 10.
                        allowed = True
                    End If

                    If allowed = True Then
                        tPotentialList.Add(i, 10 + tTempExtraWeigth)
                    End If
                End If
            End If
        Next i

        Dim tScore As Integer = -1
        If tPotentialList.Counter > -1 Then
            ' The seed comes from the shared DrawMod.RandyNumber and lies between 1 and 998999;
            ' tScore is a position in tPotentialList, and Id(tScore) maps it back to the file
            ' slot.
            tScore = tPotentialList.GetRandomSlotbasedOnWeightWithSeed(DrawMod.RandyNumber.Next(1, 999000))
        End If

        If tScore > -1 Then
            Dim tGrayPort As Integer = -1

            If typeNr = 6000 Then 'hunter standard hair
                Dim tGrayHairFileName As String
                Dim tHairFileName As String = Me.fileName(tPotentialList.Id(tScore))
                ' For example "/hair-03" becomes "/grayhair-03"; the search below uses exact,
                ' case-sensitive equality and leaves y at -1 when no such file is in the allowed
                ' collection.
                tGrayHairFileName = tHairFileName.Replace("/hair-", "/grayhair-")
                For j = 0 To Me.fileCounter Step 1
                    If Me.fileName(j) = tGrayHairFileName Then
                        If Me.fileCollection(j) = tcollect Or tcollect = "" Then
                            tReturnValue.y = j
                            Exit For
                        End If
                    End If
                Next j
            End If

            If typeNr = 6200 Then 'hunter standard beards
                Dim tGrayBeardFileName As String
                Dim tBeardFileName As String = Me.fileName(tPotentialList.Id(tScore))
                ' Same pairing as for hair, using the "/beard-" to "/graybeard-" rename.
                tGrayBeardFileName = tBeardFileName.Replace("/beard-", "/graybeard-")
                For j = 0 To Me.fileCounter Step 1
                    If Me.fileName(j) = tGrayBeardFileName Then
                        If Me.fileCollection(j) = tcollect Or tcollect = "" Then
                            tReturnValue.y = j
                            Exit For
                        End If
                    End If
                Next j
            End If


            tReturnValue.x = tPotentialList.Id(tScore)
            Return tReturnValue
        End If

        If tcollect = "" Then
            tReturnValue.x = -1
            tReturnValue.y = -1
            Return tReturnValue
        Else
            ' Retries across all collections. Only typeNr is passed, so mustHaveKey, culture group
            ' and tech level fall back to their defaults. The retry uses an empty collection,
            ' which ends the recursion at the branch above.
            Return Me.GetRandomPortraitFile(typeNr, "")
        End If
    End Function

    ''' <summary>
    ''' Unlike the portrait picker, this does not draw at random between candidates. Each candidate
    ''' gets a seeded jitter of 1 to 9 plus tag bonuses, and position 0 of the list after
    ''' ReverseSortHighSpeed is returned. Only x is ever set.
    ''' </summary>
    Public Function GetRandomUniformFile(ByVal typeNr As Integer,
                                         ByVal tcollect As String,
                                         ByVal randomSeed As Integer,
                                         ByVal uniformVariant As Integer,
                                         Optional ByVal techLevel As Integer = 0,
                                         Optional ByVal uniformRank As Integer = 0,
                                         Optional ByVal origCultureGroupId As Integer = 0,
                                         Optional ByVal cultureLevel As Integer = 0,
                                         Optional ByVal hazardLevel As Integer = -1,
                                         Optional ByVal isNestedCall As Boolean = False) As Coordinate
        Dim tReturnValue As New Coordinate
        tReturnValue.x = -1
        tReturnValue.y = -1

        Dim i As Integer
        Dim j As Integer
        Dim tPotentialList As New SimpleList
        Dim allowed As Boolean = False
        Dim hasCorrectVariant As Boolean = False
        Dim variantMatches As Boolean = False
        Dim hasCorrectRank As Boolean = False
        Dim rankMatches As Boolean = False
        Dim hasCorrectOrigVariant As Boolean = False
        Dim origVariantMatches As Boolean = False
        Dim tExtraWeight As Integer = 0

        'get issue command group id
        Dim tGroupId As Integer = 0
        ' A top-level call first runs itself nested with tech 0, rank 1, culture 0, hazard -1 and
        ' isNestedCall True. It then reads the winner's "group" tag through FindFileVarValue's
        ' substring name match. The nested call skips this step, so the recursion goes only one
        ' level deep.
        If isNestedCall = False Then
            Dim tFirstRound As Coordinate = Me.GetRandomUniformFile(typeNr, tcollect, randomSeed, uniformVariant, 0, 1, 0, 0, -1, True) 'make sure to find lowest group variant
            If tFirstRound.x > -1 Then
                tGroupId = Me.FindFileVarValue(Me.fileName(tFirstRound.x), "group")
                If tGroupId < 0 Then tGroupId = 0
            End If
        End If


        ' A fresh Random seeded with randomSeed makes the jitter, and therefore the result, repeat
        ' for the same seed and the same data.
        Dim rGen As New Random(randomSeed)

        Dim loopCount As Integer = 1
        ' There are at most two rounds. Round one skips files with no tag list at all. Round two
        ' runs only when round one found nothing, and it admits those files. A tag list that
        ' exists but is empty passes in round one.
        Do
            For i = 0 To Me.fileCounter Step 1
                If Me.fileType(i) = typeNr Then
                    If Me.fileCollection(i) = tcollect Or tcollect = "" Then
                        'check whether uniform uses correct culture group
                        allowed = True
                        hasCorrectVariant = False
                        variantMatches = False
                        hasCorrectRank = False
                        rankMatches = False
                        hasCorrectOrigVariant = False
                        origVariantMatches = False
                        tExtraWeight = 0
                        If IsNothing(Me.fileVars(i)) = False Then
                            If Me.fileVars(i).Counter > -1 Then
                                For j = 0 To Me.fileVars(i).Counter Step 1
                                    ' For variant, origvar and rank, having the tag with a
                                    ' different value excludes the file, while a match adds a
                                    ' bonus of 1000, 200 or 1000. With repeated tags the last one
                                    ' decides the flag, but each matching one adds its bonus.
                                    If Me.fileVars(i).Id(j).ToLower = "variant" Then
                                        If Me.fileVars(i).Weight(j) <> uniformVariant Then
                                            hasCorrectVariant = True
                                            variantMatches = False
                                        Else
                                            hasCorrectVariant = True
                                            variantMatches = True
                                            tExtraWeight += 1000
                                        End If
                                    ElseIf Me.fileVars(i).Id(j).ToLower = "origvar" Then
                                        If Me.fileVars(i).Weight(j) <> origCultureGroupId Then
                                            hasCorrectOrigVariant = True
                                            origVariantMatches = False
                                        Else
                                            hasCorrectOrigVariant = True
                                            origVariantMatches = True
                                            tExtraWeight += 200
                                        End If

                                    ElseIf Me.fileVars(i).Id(j).ToLower = "mintl" Then
                                        If Me.fileVars(i).Weight(j) > techLevel Then allowed = False
                                    ElseIf Me.fileVars(i).Id(j).ToLower = "maxtl" Then
                                        If Me.fileVars(i).Weight(j) < techLevel Then allowed = False
                                    ElseIf Me.fileVars(i).Id(j).ToLower = "mincl" Then
                                        If Me.fileVars(i).Weight(j) > cultureLevel Then allowed = False
                                    ElseIf Me.fileVars(i).Id(j).ToLower = "maxcl" Then
                                        If Me.fileVars(i).Weight(j) < cultureLevel Then allowed = False
                                    ElseIf Me.fileVars(i).Id(j).ToLower = "minhl" Then
                                        ' With the default hazardLevel of -1, any minhl tag of 0
                                        ' or more excludes the file.
                                        If Me.fileVars(i).Weight(j) > hazardLevel Then allowed = False
                                    ElseIf Me.fileVars(i).Id(j).ToLower = "maxhl" Then
                                        If Me.fileVars(i).Weight(j) < hazardLevel Then allowed = False

                                    ElseIf Me.fileVars(i).Id(j).ToLower = "group" And isNestedCall = False Then
                                        If Me.fileVars(i).Weight(j) = tGroupId Then
                                            tExtraWeight += 2000
                                        End If

                                    ElseIf Me.fileVars(i).Id(j).ToLower = "extraw" Then
                                        tExtraWeight += Me.fileVars(i).Weight(j)
                                    ElseIf Me.fileVars(i).Id(j).ToLower = "rank" Then
                                        If Me.fileVars(i).Weight(j) <> uniformRank Then
                                            hasCorrectRank = True
                                            rankMatches = False
                                        Else
                                            hasCorrectRank = True
                                            rankMatches = True
                                            tExtraWeight += 1000
                                        End If
                                    End If
                                Next j
                            End If
                            If hasCorrectVariant And Not variantMatches Then
                                allowed = False
                            End If
                            If hasCorrectRank And Not rankMatches Then
                                allowed = False
                            End If
                            If hasCorrectOrigVariant And Not origVariantMatches Then
                                allowed = False
                            End If
                        Else
                            'if no var at all, allow only in the second round
                            If loopCount = 1 Then allowed = False
                        End If

                        If allowed = True Then
                            ' Example: a variant match of 1000, a group match of 2000 and a jitter
                            ' of 4 give 3004, against at most 1009 for a file that matches only
                            ' its rank.
                            tPotentialList.Add(i, rGen.Next(1, 10) + tExtraWeight)
                        End If
                    End If
                End If
            Next i
            ' Stops after the first round that produced candidates, so files without a tag list
            ' are used only as a last resort.
            If tPotentialList.Counter > -1 Then Exit Do
            loopCount += 1
        Loop Until loopCount > 2

        Dim tScore As Integer = -1
        If tPotentialList.Counter > -1 Then
            ' After the reorder the entry at position 0 is taken, so tag weights only matter
            ' through ReverseSortHighSpeed.
            tPotentialList.ReverseSortHighSpeed()
            tScore = 0
        End If

        If tScore > -1 Then
            Dim tVAlt As Integer = -1

            tReturnValue.x = tPotentialList.Id(tScore)
            Return tReturnValue
        End If

        If tcollect = "" Then
            Return tReturnValue
        Else
            ' The retry across all collections passes only typeNr, seed and variant, so tech
            ' level, rank, culture group, culture level and hazard return to their defaults. The
            ' group pre-pass runs again, since isNestedCall is False.
            Return Me.GetRandomUniformFile(typeNr, "", randomSeed, uniformVariant)
        End If
    End Function
End Class
''' <summary>
''' Holds video-comm file entries for one string-keyed group in the same parallel slot layout, with
''' an extra integer per slot in fileExt.
''' </summary>
Public Class SeNewGfxVidcomClass
    Public fileCounter As Integer = -1
    Public vidcomGroup As String
    Public fileName(1) As String
    Public fileType(1) As Integer
    Public fileLabel(1) As String
    Public fileCollection(1) As String
    Public fileExt(1) As Integer
    Public fileVars(1) As SimpleStringList

    Public Sub New(ByVal tVidcomGroup As String,
                   Optional ByVal numberOfFileSlots As Integer = -1)
        fileCounter = numberOfFileSlots
        vidcomGroup = tVidcomGroup
        ReDim fileName(fileCounter)
        ReDim fileType(fileCounter)
        ReDim fileLabel(fileCounter)
        ReDim fileCollection(fileCounter)
        ReDim fileVars(fileCounter)
        ReDim fileExt(fileCounter)
    End Sub

    ''' <summary>
    ''' Grows all six arrays together by byX while keeping existing entries, and new slots start as
    ''' Nothing or 0. From -1, a call with 1 gives one slot at index 0, and a negative byX drops
    ''' slots from the end.
    ''' </summary>
    Public Sub IncreaseFileCounter(ByVal byX As Integer)
        fileCounter += byX
        ReDim Preserve fileName(fileCounter)
        ReDim Preserve fileType(fileCounter)
        ReDim Preserve fileLabel(fileCounter)
        ReDim Preserve fileCollection(fileCounter)
        ReDim Preserve fileVars(fileCounter)
        ReDim Preserve fileExt(fileCounter)
    End Sub

    ''' <summary>
    ''' Same scan as the portrait class, so unfilled slots count toward type 0.
    ''' </summary>
    Public Function CountFileType(ByVal tType As Integer) As Integer
        Dim counter As Integer = 0
        Dim i As Integer
        For i = 0 To fileCounter
            If fileType(i) = tType Then
                counter += 1
            End If
        Next i
        Return counter
    End Function

    ''' <summary>
    ''' The same contained-name, first-hit lookup as the portrait class, with the same 0 result when
    ''' nothing matches.
    ''' </summary>
    Public Function FindFileVarValue(ByVal tFileName As String,
                                     ByVal tVarName As String) As Integer
        Dim i As Integer
        Dim j As Integer

        For i = 0 To fileCounter
            If InStr(tFileName.ToLower, fileName(i).ToLower) > 0 Then
                If IsNothing(fileVars(i)) = False Then
                    For j = 0 To fileVars(i).Counter Step 1
                        If fileVars(i).Id(j).ToLower = tVarName.ToLower Then
                            Return fileVars(i).Weight(j)
                        End If
                    Next j
                End If
            End If
        Next i

        Return 0
    End Function

End Class
