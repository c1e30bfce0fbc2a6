' Builds a random name out of linguistic string lists. A template row is picked by category,
' language, sex and culture group, and it supplies up to seven slot codes. Each code appends a
' separator or a randomly drawn word, and some word lists are filtered by language, data id,
' culture group and landscape. The landscape list passed in is first reduced to build-ground ids.
' A retry loop then draws templates and words until the name is not already in the given existing
' list, or until the trial cap is reached. The result holds the capitalized name in entry 0 and
' may also carry five numeric values and five word forms gathered from the chosen rows.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' category, language, sex (used only for category 3) and cultureGroupId select the template
    ''' row. existStringlistID and existColumnNumber name the list and column searched for
    ''' duplicates. dataId narrows slots that have a data-id column. The returned list is empty when
    ''' the template list cannot be resolved; otherwise entry 0 holds the name.
    ''' </summary>
    Public Function Helper_GetLinguisticsName2(libnameLing As String, category As Integer,
                                                  language As Integer, sex As Integer, existStringlistID As Integer, existColumnNumber As Integer,
                                                  LTS As SimpleList, cultureGroupId As Integer, Optional dataId As Integer = 0) As SimpleStringList

        ' The incoming landscape list is rebuilt. Ids above 0 and below 100 are replaced by their
        ' landscape type's BuildGround when that is positive, ids 100 to 199 are kept, and
        ' anything else is dropped. Example: {5, 120, 250} with type 5 having BuildGround 130
        ' becomes {130, 120}.
        Dim LandscapeTypeList_Test As SimpleList
        LandscapeTypeList_Test = New SimpleList
        Dim n3 As Integer
        ' Counter is the last index, so every entry is visited, and an empty list with Counter -1
        ' runs no iterations.
        For n3 = 0 To LTS.Counter
            If LTS.Id(n3) > CSng(0) And LTS.Id(n3) < CSng(100) Then
                If game.Data.LandscapeTypeObj(LTS.Id(n3)).BuildGround > 0 Then LandscapeTypeList_Test.Add(game.Data.LandscapeTypeObj(LTS.Id(n3)).BuildGround, 1, 0, 0, 0, 0, 0, True, False) '1 = NumberValue
            ElseIf LTS.Id(n3) >= CSng(100) And LTS.Id(n3) <= CSng(199) Then
                LandscapeTypeList_Test.Add(LTS.Id(n3), 1, 0, 0, 0, 0, 0, True, False) '1 = NumberValue
            End If
        Next
        ' Only the local parameter is replaced, so the caller's list is unchanged. The rebuilt
        ' list is read only by the landscape filter of the word slots further down.
        LTS = LandscapeTypeList_Test
        If category = 10 Then n3 = n3

        ' x9 is the template list: columns 0 to 6 hold slot codes, and columns 7 to 10 hold
        ' category, language, sex and culture group, as read below. The other six lists are word
        ' pools used by slot codes 3 to 8, and only their column 0 is read.
        Dim x9 As Integer = game.HandyFunctionsObj.GetStringListByID((CheckStringlistID(libnameLing, 136, 0, 0))) 'Adjective-Base
        Dim x6 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 137, 0, 0))  'Nouns-Objects
        Dim x7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 138, 0, 0))  'Nouns-Places
        Dim x8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 139, 0, 0))  'Nouns-States
        Dim x4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 142, 0, 0))  'Verbs
        Dim x3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 140, 0, 0))  'Adposition
        Dim x2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 141, 0, 0))  'Determiner
        ' Without templates no name can be built, so the method ends here with an empty list.
        If x9 = -1 Then Return New SimpleStringList

        ' These arrays are indexed by slot code. SearchColumnSignature holds the string list
        ' index. RaceOrCulture_ColumnStart, CultureCode and WordField_1 hold the columns compared
        ' with language, dataId and cultureGroupId. WordField_DivisionByTwo holds the column
        ' checked against the landscape list. WordField_2 is the first of five numeric columns,
        ' and WordField_3 is the first of three word columns. A zero switches that filter or extra
        ' off; column 0 is always the word itself.
        Dim Stringlist_SearchColumnSignature = New Integer(99) {}
        Dim Stringlist_RaceOrCulture_ColumnStart = New Integer(99) {}
        Dim Stringlist_WordField_1 = New Integer(99) {}
        Dim Stringlist_WordField_2 = New Integer(99) {}
        Dim Stringlist_WordField_3 = New Integer(99) {}
        Dim Stringlist_WordField_DivisionByTwo = New Integer(99) {}
        Dim TemplateList = New Boolean(99) {}
        Dim Stringlist_CultureCode = New Integer(99) {}
        ' This placeholder becomes the finished name at the end, so the name is always entry 0
        ' even when no extras follow.
        Dim Stringlist_MainWords = New SimpleStringList
        Stringlist_MainWords.Add("", 0, 0, 0, 0, 0, 0, True, False)

        ' Each line binds a slot code from a template to its word list. The paired column settings
        ' decide which filters and extras apply when that code is drawn.
        Stringlist_SearchColumnSignature(9) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 173, 0, 0)) 'Verbs
        Stringlist_SearchColumnSignature(10) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 176, 0, 0)) 'NatureDef-RaceDef,CultureDef
        Stringlist_SearchColumnSignature(11) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 177, 0, 0)) 'NatureDef-Object
        Stringlist_SearchColumnSignature(12) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 178, 0, 0)) 'NatureDef-Place
        ' A language column of 1 means that slot only accepts rows whose column 1 is 0 or equals
        ' the requested language.
        Stringlist_RaceOrCulture_ColumnStart(12) = 1
        Stringlist_SearchColumnSignature(13) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 179, 0, 0)) 'NatureDef-Adposition
        Stringlist_RaceOrCulture_ColumnStart(13) = 1
        Stringlist_SearchColumnSignature(14) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 180, 0, 0)) 'NatureDef-Determiner
        Stringlist_RaceOrCulture_ColumnStart(14) = 1
        Stringlist_SearchColumnSignature(15) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 181, 0, 0)) 'NatureDef-Verb
        Stringlist_RaceOrCulture_ColumnStart(15) = 1
        Stringlist_SearchColumnSignature(16) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 182, 0, 0)) 'ResourceDef-RaceDef,CultureDef
        Stringlist_SearchColumnSignature(17) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 183, 0, 0)) 'ResourceDef-MainWord
        Stringlist_RaceOrCulture_ColumnStart(17) = 1
        Stringlist_SearchColumnSignature(18) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 208, 0, 0)) 'TDef-RaceDef,CultureDef
        Stringlist_SearchColumnSignature(19) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 209, 0, 0)) 'AdjMain-RaceDef,CultureDef
        Stringlist_SearchColumnSignature(20) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 213, 0, 0)) 'Adj-Object
        Stringlist_SearchColumnSignature(21) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 214, 0, 0)) 'Adj-Place
        Stringlist_SearchColumnSignature(22) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 215, 0, 0)) 'Adv
        Stringlist_RaceOrCulture_ColumnStart(22) = 1
        Stringlist_SearchColumnSignature(23) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 216, 0, 0)) 'Adp
        Stringlist_RaceOrCulture_ColumnStart(23) = 1
        Stringlist_SearchColumnSignature(24) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 217, 0, 0)) 'Det
        Stringlist_RaceOrCulture_ColumnStart(24) = 1
        Stringlist_SearchColumnSignature(25) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 218, 0, 0)) 'Verb
        Stringlist_RaceOrCulture_ColumnStart(25) = 1
        Stringlist_SearchColumnSignature(70) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 560, 0, 0)) 'Verb
        Stringlist_RaceOrCulture_ColumnStart(25) = 1


        Stringlist_SearchColumnSignature(26) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 219, 0, 0)) 'AdjDet-RaceDef,CultureDef
        Stringlist_SearchColumnSignature(27) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 220, 0, 0)) 'AdjRes-RaceDef,CultureDef
        Stringlist_SearchColumnSignature(28) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 221, 0, 0)) 'TechDef
        Stringlist_SearchColumnSignature(29) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 222, 0, 0)) 'ThingVerbProperty
        Stringlist_SearchColumnSignature(30) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 223, 0, 0)) 'ActorVerbProperty
        Stringlist_SearchColumnSignature(31) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 224, 0, 0)) 'VerbAdjProperty

        ' Slots 40 to 50 also filter by landscape on column 2. Slots 45 to 47 add a culture group
        ' filter on column 3 and read five numbers from columns 4 to 8. Slots 45 and 47 also read
        ' three word forms from columns 9 to 11.
        Stringlist_SearchColumnSignature(40) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 320, 0, 0)) 'BlueprintComponentDef-RaceOrCultureDef
        Stringlist_RaceOrCulture_ColumnStart(40) = 1
        Stringlist_WordField_DivisionByTwo(40) = 2
        Stringlist_SearchColumnSignature(41) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 321, 0, 0)) 'TraitCategory-RaceOrCultureDef
        Stringlist_RaceOrCulture_ColumnStart(41) = 1
        Stringlist_WordField_DivisionByTwo(41) = 2
        Stringlist_SearchColumnSignature(42) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 322, 0, 0)) 'TypeDef-RaceOrCultureDef
        Stringlist_RaceOrCulture_ColumnStart(42) = 1
        Stringlist_WordField_DivisionByTwo(42) = 2
        Stringlist_SearchColumnSignature(45) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 323, 0, 0)) 'TypeVerbProperty-RaceOrCultureDef
        Stringlist_RaceOrCulture_ColumnStart(45) = 1
        Stringlist_WordField_DivisionByTwo(45) = 2
        Stringlist_WordField_1(45) = 3
        Stringlist_WordField_2(45) = 4
        Stringlist_WordField_3(45) = 9
        Stringlist_SearchColumnSignature(46) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 324, 0, 0)) 'TypeAdjective-RaceOrCultureDef
        Stringlist_RaceOrCulture_ColumnStart(46) = 1
        Stringlist_WordField_DivisionByTwo(46) = 2
        Stringlist_WordField_1(46) = 3
        Stringlist_WordField_2(46) = 4
        Stringlist_SearchColumnSignature(47) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 325, 0, 0)) 'TraitMain-RaceOrCultureDef
        Stringlist_RaceOrCulture_ColumnStart(47) = 1
        Stringlist_WordField_DivisionByTwo(47) = 2
        Stringlist_WordField_1(47) = 3
        Stringlist_WordField_2(47) = 4
        Stringlist_WordField_3(47) = 9
        Stringlist_SearchColumnSignature(50) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 326, 0, 0)) 'UnitCategoryDef-RaceOrCultureDef
        Stringlist_RaceOrCulture_ColumnStart(50) = 1
        Stringlist_WordField_DivisionByTwo(50) = 2

        ' A culture code of 1 makes the slot accept only rows whose column 1 is 0 or equals
        ' dataId, and only when dataId is positive.
        Stringlist_SearchColumnSignature(61) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 383, 0, 0)) 'DeityDef-WordField
        Stringlist_CultureCode(61) = 1
        Stringlist_SearchColumnSignature(62) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 384, 0, 0)) 'MythCreatureDef-WordField
        Stringlist_CultureCode(62) = 1
        Stringlist_SearchColumnSignature(63) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 385, 0, 0)) 'TechnologyVerbal-WordField
        Stringlist_CultureCode(64) = 1
        Stringlist_SearchColumnSignature(64) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 386, 0, 0)) 'TechnologyAdjectiv-WordField
        Stringlist_CultureCode(64) = 1
        Stringlist_SearchColumnSignature(65) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 449, 0, 0)) 'Farming-Geting
        Stringlist_RaceOrCulture_ColumnStart(65) = 1
        Stringlist_SearchColumnSignature(71) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 565, 0, 0)) 'Farming-Geting
        Stringlist_SearchColumnSignature(72) = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 566, 0, 0)) 'Farming-Geting
        Stringlist_CultureCode(72) = 1


        ' c is -1 when the existing list is not found, which disables the duplicate check below.
        Dim c = game.HandyFunctionsObj.GetStringListByID(existStringlistID)
        Dim TrialFailed As Boolean = False
        Dim count As Integer = 0
        ' There is one flag per template row. A row is flagged when it produced an empty name, so
        ' the filtered draw skips it on later passes. Loops run 0 To Length, hence Length + 1
        ' slots.
        Dim NameControl(game.Data.StringListObj(x9).Length) As Boolean
        Dim randomTemporaryList, randomTemporaryList2, randomTemporaryList3, randomTemporaryList4, randomTemporaryList5, randomTemporaryList6, randomTemporaryList7, randomTemporaryList8 As SimpleList
        Dim NewName As String
        ' The stream values and the word-form fields are declared outside the retry loop and are
        ' not reset per pass. Stream values therefore hold the maxima over all passes, and each
        ' word field holds the first non-empty value found in any pass.
        Dim NewModifier As String, NewModType As String, StreamValue1 As Integer, StreamValue2 As Integer, StreamValue3 As Integer, StreamValue4 As Integer, StreamValue5 As Integer
        Dim X4b As Integer
        Dim TempArray_Normal_Short As String, TempArray_Normal_Long As String
        Dim word_BaseWord As String, TempArray_Scale_BaseWord As String, TempArray_Scale_MainFriendly As String
        Dim x99 As Integer
        Dim int As Integer


        ' Each pass draws one template and builds one candidate name. TrialFailed is set True
        ' first; only a duplicate or a missing template sets it back to False and forces another
        ' pass. count stops the loop after pass 101 at most.
        Do Until TrialFailed = True
            TrialFailed = True
            count += 1
            randomTemporaryList = New SimpleList
            randomTemporaryList2 = New SimpleList

            ' Two candidate pools are built. From the second pass on, every template row enters
            ' randomTemporaryList as an unfiltered fallback. randomTemporaryList2 takes only
            ' unflagged rows of the requested category whose language matches, with language 0
            ' also accepted from pass 2 on. Their culture group must match or be 0, unless
            ' cultureGroupId is 0. For category 3 the sex column must also equal sex.
            For int = 0 To game.Data.StringListObj(x9).Length 'Adding Adjective-Base
                If count > 1 Then randomTemporaryList.Add(int, DrawMod.RandyNumber.Next(0, 1000), 0, 0, 0, 0, 0, True, False) 'value 2 defines order
                If CInt(Val(game.Data.StringListObj(x9).Data(int, 7))) = category And NameControl(int) = False Then
                    If CInt(Val(game.Data.StringListObj(x9).Data(int, 8))) = language Or (count > CSng(1) And CInt(Val(game.Data.StringListObj(x9).Data(int, 8))) = 0) Then
                        If CInt(Val(game.Data.StringListObj(x9).Data(int, 10))) = cultureGroupId Or CInt(Val(game.Data.StringListObj(x9).Data(int, 10))) = 0 Or cultureGroupId = 0 Then
                            If category = 3 Then
                                If CInt(Val(game.Data.StringListObj(x9).Data(int, 9))) = sex Then randomTemporaryList2.Add(int, DrawMod.RandyNumber.Next(0, 1000), 0, 0, 0, 0, 0, True, False)
                            Else
                                randomTemporaryList2.Add(int, DrawMod.RandyNumber.Next(0, 1000), 0, 0, 0, 0, 0, True, False) 'value 2 defines order
                            End If
                        End If
                    End If
                End If
            Next
            'Tensus | Declination | Perspective | Voice 
            Dim Y4, X5, Y6, Y7, Y8, Y9 As Integer
            Y4 = 0 : X5 = 0 : Y6 = 0 : Y7 = 0 : Y8 = 0 : Y9 = 0 : x99 = 0 'default
            Dim NameItemID As Integer = -1

            ' Sorting a pool by its random weights and taking the first entry amounts to a random
            ' pick. The filtered pool is preferred. The fallback is used only when no row
            ' qualifies, and it is empty on the first pass. The seven slot codes come from columns
            ' 0 to 6; non-numeric cells read as 0.
            If randomTemporaryList2.Counter > -1 Then
                randomTemporaryList2.Sort()
                NameItemID = randomTemporaryList2.Id(0)
                Y4 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList2.Id(0), 0))
                X5 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList2.Id(0), 1))
                Y6 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList2.Id(0), 2))
                Y7 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList2.Id(0), 3))
                Y8 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList2.Id(0), 4))
                Y9 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList2.Id(0), 5))
                x99 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList2.Id(0), 6))
            ElseIf randomTemporaryList.Counter > -1 Then
                randomTemporaryList.Sort()
                NameItemID = randomTemporaryList.Id(0)
                Y4 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList.Id(0), 0))
                X5 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList.Id(0), 1))
                Y6 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList.Id(0), 2))
                Y7 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList.Id(0), 3))
                Y8 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList.Id(0), 4))
                Y9 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList.Id(0), 5))
                x99 = Val(game.Data.StringListObj(x9).Data(randomTemporaryList.Id(0), 6))
            End If


            NewModifier = "" : NewModType = ""
            NewName = ""

            ' If neither pool has a row, the Else branch forces another pass. On pass 1 this
            ' happens whenever no row passes the strict filter, because the fallback pool is still
            ' empty.
            If randomTemporaryList2.Counter > -1 Or randomTemporaryList.Counter > -1 Then


                ' Slot codes are applied in column order. 1 appends a space and 2 a hyphen. 3 to 8
                ' append a random word from the object, place, state, verb, adposition or
                ' determiner list. 10 to 98 append a filtered word from the configured list. 0, 9
                ' and other values append nothing.
                For n5 = 1 To 7

                    If n5 = 1 Then X4b = Y4
                    If n5 = 2 Then X4b = X5
                    If n5 = 3 Then X4b = Y6
                    If n5 = 4 Then X4b = Y7
                    If n5 = 5 Then X4b = Y8
                    If n5 = 6 Then X4b = Y9
                    If n5 = 7 Then X4b = x99

                    If X4b = 1 Then
                        NewName = NewName & " "
                    ElseIf X4b = 2 Then
                        NewName &= "-"
                    ElseIf X4b = 3 Then
                        ' For lists over 1000 rows, the loop variable also advances by a random
                        ' step, so only every few rows become candidates. Example: 3000 rows gives
                        ' Next(5, 15), a step of 5 to 14. That samples one row in 6 to 15, leaving
                        ' roughly 200 to 500 candidates.
                        randomTemporaryList3 = New SimpleList
                        Dim n27step As Integer = 0
                        If game.Data.StringListObj(x6).Length > 1000 Then n27step = DrawMod.RandyNumber.Next(game.Data.StringListObj(x6).Length / 600, game.Data.StringListObj(x6).Length / 200)
                        For n27 = 0 To game.Data.StringListObj(x6).Length
                            randomTemporaryList3.Add(n27, DrawMod.RandyNumber.Next(0, 100000), 0, 0, 0, 0, 0, True, False)
                            n27 += n27step
                        Next

                        ' Above 1000 candidates, a random candidate's id is copied into slot 0
                        ' instead of sorting everything. Otherwise the fast sort orders by the
                        ' random weights. Either way Id(0) is the drawn row, and its column 0 is
                        ' appended.
                        If randomTemporaryList3.Counter > -1 Then
                            If randomTemporaryList3.Counter > 1000 Then
                                randomTemporaryList3.Id(0) = randomTemporaryList3.Id(DrawMod.RandyNumber.Next(0, randomTemporaryList3.Counter))
                            Else
                                randomTemporaryList3.SortHighSpeed()
                            End If
                            NewName &= game.Data.StringListObj(x6).Data(randomTemporaryList3.Id(0), 0)
                        End If
                    ElseIf X4b = 4 Then
                        ' Same stride sampling and random draw as for the object list, applied to
                        ' the place list.
                        randomTemporaryList4 = New SimpleList
                        Dim n27step As Integer = 0
                        If game.Data.StringListObj(x7).Length > 1000 Then n27step = DrawMod.RandyNumber.Next(game.Data.StringListObj(x7).Length / 600, game.Data.StringListObj(x7).Length / 200)
                        For n27 = 0 To game.Data.StringListObj(x7).Length
                            randomTemporaryList4.Add(n27, DrawMod.RandyNumber.Next(0, 100000), 0, 0, 0, 0, 0, True, False)
                            n27 += n27step
                        Next

                        If randomTemporaryList4.Counter > -1 Then
                            If randomTemporaryList4.Counter > 1000 Then
                                randomTemporaryList4.Id(0) = randomTemporaryList4.Id(DrawMod.RandyNumber.Next(0, randomTemporaryList4.Counter))
                            Else
                                randomTemporaryList4.SortHighSpeed()
                            End If
                            NewName &= game.Data.StringListObj(x7).Data(randomTemporaryList4.Id(0), 0)
                        End If
                    ElseIf X4b = 5 Then

                        ' Same stride sampling and random draw, applied to the state list.
                        randomTemporaryList5 = New SimpleList
                        Dim n27step As Integer = 0
                        If game.Data.StringListObj(x8).Length > 1000 Then n27step = DrawMod.RandyNumber.Next(game.Data.StringListObj(x8).Length / 600, game.Data.StringListObj(x8).Length / 200)
                        For n27 = 0 To game.Data.StringListObj(x8).Length
                            randomTemporaryList5.Add(n27, DrawMod.RandyNumber.Next(0, 100000), 0, 0, 0, 0, 0, True, False)
                            n27 += n27step
                        Next

                        If randomTemporaryList5.Counter > -1 Then
                            If randomTemporaryList5.Counter > 1000 Then
                                randomTemporaryList5.Id(0) = randomTemporaryList5.Id(DrawMod.RandyNumber.Next(0, randomTemporaryList5.Counter))
                            Else
                                randomTemporaryList5.SortHighSpeed()
                            End If
                            NewName &= game.Data.StringListObj(x8).Data(randomTemporaryList5.Id(0), 0)
                        End If
                    ElseIf X4b = 6 Then

                        ' Same stride sampling and random draw, applied to the verb list.
                        randomTemporaryList6 = New SimpleList
                        Dim n27step As Integer = 0
                        If game.Data.StringListObj(x4).Length > 1000 Then n27step = DrawMod.RandyNumber.Next(game.Data.StringListObj(x4).Length / 600, game.Data.StringListObj(x4).Length / 200)
                        For n27 = 0 To game.Data.StringListObj(x4).Length
                            randomTemporaryList6.Add(n27, DrawMod.RandyNumber.Next(0, 100000), 0, 0, 0, 0, 0, True, False)
                            n27 += n27step
                        Next

                        If randomTemporaryList6.Counter > -1 Then
                            If randomTemporaryList6.Counter > 1000 Then
                                randomTemporaryList6.Id(0) = randomTemporaryList6.Id(DrawMod.RandyNumber.Next(0, randomTemporaryList6.Counter))
                            Else
                                randomTemporaryList6.SortHighSpeed()
                            End If
                            NewName &= game.Data.StringListObj(x4).Data(randomTemporaryList6.Id(0), 0)
                        End If
                    ElseIf X4b = 7 Then

                        ' Same stride sampling and random draw, applied to the adposition list.
                        randomTemporaryList7 = New SimpleList
                        Dim n27step As Integer = 0
                        If game.Data.StringListObj(x3).Length > 1000 Then n27step = DrawMod.RandyNumber.Next(game.Data.StringListObj(x3).Length / 600, game.Data.StringListObj(x3).Length / 200)
                        For n27 = 0 To game.Data.StringListObj(x3).Length
                            randomTemporaryList7.Add(n27, DrawMod.RandyNumber.Next(0, 100000), 0, 0, 0, 0, 0, True, False)
                            n27 += n27step
                        Next

                        If randomTemporaryList7.Counter > -1 Then
                            If randomTemporaryList7.Counter > 1000 Then
                                randomTemporaryList7.Id(0) = randomTemporaryList7.Id(DrawMod.RandyNumber.Next(0, randomTemporaryList7.Counter))
                            Else
                                randomTemporaryList7.SortHighSpeed()
                            End If
                            NewName &= game.Data.StringListObj(x3).Data(randomTemporaryList7.Id(0), 0)
                        End If
                    ElseIf X4b = 8 Then

                        ' Same stride sampling and random draw, applied to the determiner list.
                        randomTemporaryList8 = New SimpleList
                        Dim n27step As Integer = 0
                        If game.Data.StringListObj(x2).Length > 1000 Then n27step = DrawMod.RandyNumber.Next(game.Data.StringListObj(x2).Length / 600, game.Data.StringListObj(x2).Length / 200)
                        For n27 = 0 To game.Data.StringListObj(x2).Length
                            randomTemporaryList8.Add(n27, DrawMod.RandyNumber.Next(0, 100000), 0, 0, 0, 0, 0, True, False)
                            n27 += n27step
                        Next

                        If randomTemporaryList8.Counter > -1 Then
                            If randomTemporaryList8.Counter > 1000 Then
                                randomTemporaryList8.Id(0) = randomTemporaryList8.Id(DrawMod.RandyNumber.Next(0, randomTemporaryList8.Counter))
                            Else
                                randomTemporaryList8.SortHighSpeed()
                            End If
                            NewName &= game.Data.StringListObj(x2).Data(randomTemporaryList8.Id(0), 0)
                        End If
                    ElseIf X4b > 9 And X4b < 99 Then


                        ' Filtered draw for codes 10 to 98 from the list in SearchColumnSignature.
                        ' Every row starts accepted. A configured filter rejects a row only when
                        ' its value in that column is positive and differs from the wanted value,
                        ' so a 0 there fits any request.
                        Dim TempIntList As SimpleList
                        TempIntList = New SimpleList
                        Dim AddEntry As Integer
                        Dim n27step As Integer = 0
                        If game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Length > 1000 Then n27step = DrawMod.RandyNumber.Next(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Length / 600, game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Length / 200)
                        For n27 = 0 To game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Length
                            '----------------------Language ID ColumnSignature
                            AddEntry = 1 'default
                            ' The language filter is skipped when the column is unset, the list is
                            ' narrower than the column, or language is 0 or less. The data-id and
                            ' culture group filters below follow the same pattern with dataId and
                            ' cultureGroupId.
                            If Stringlist_RaceOrCulture_ColumnStart(X4b) > 0 And game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Width >= Stringlist_RaceOrCulture_ColumnStart(X4b) And language > CSng(0) Then
                                If CInt(Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(n27, Stringlist_RaceOrCulture_ColumnStart(X4b)))) > 0 Then
                                    If CInt(Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(n27, Stringlist_RaceOrCulture_ColumnStart(X4b)))) <> language Then
                                        AddEntry = CSng(0)
                                    Else
                                        AddEntry = AddEntry
                                    End If
                                End If
                            End If
                            '----------------------MythId ColumnSignature
                            If Stringlist_CultureCode(X4b) > 0 And game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Width >= Stringlist_CultureCode(X4b) And dataId > CSng(0) Then
                                If CInt(Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(n27, Stringlist_CultureCode(X4b)))) > 0 Then
                                    If CInt(Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(n27, Stringlist_CultureCode(X4b)))) <> dataId Then AddEntry = CSng(0)
                                End If
                            End If
                            '----------------------Culture ColumnSignature
                            If Stringlist_WordField_1(X4b) > 0 And game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Width >= Stringlist_WordField_1(X4b) And cultureGroupId > CSng(0) Then
                                If CInt(Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(n27, Stringlist_WordField_1(X4b)))) > 0 Then
                                    If CInt(Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(n27, Stringlist_WordField_1(X4b)))) <> cultureGroupId Then AddEntry = CSng(0)
                                End If
                            End If

                            '-------------------------------------
                            If Stringlist_WordField_DivisionByTwo(X4b) > CSng(0) And game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Width >= Stringlist_WordField_DivisionByTwo(X4b) Then
                                ' The landscape filter has no such opt-out. A row with a positive
                                ' landscape id survives only if that id is in the rebuilt LTS, so
                                ' an empty LTS leaves only rows with 0 there. Example: value 120
                                ' with LTS {130, 120} is kept, while 140 is rejected.
                                If CInt(Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(n27, Stringlist_WordField_DivisionByTwo(X4b)))) > 0 AndAlso LTS.FindNr(CInt(Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(n27, Stringlist_WordField_DivisionByTwo(X4b)))), -1, -1, -1, -1, -1) <= -1 Then
                                    AddEntry = CSng(0)
                                End If
                            End If
                            If AddEntry = CSng(1) Then
                                TempIntList.Add(n27, DrawMod.RandyNumber.Next(0, 100000), 0, 0, 0, 0, 0, True, False)
                            End If
                            ' The stride is added whether or not the row was accepted, so rejected
                            ' rows still advance the sampling.
                            n27 += n27step
                        Next

                        ' The draw works as for the basic lists: a random pick above 1000
                        ' candidates, otherwise a sort on random weights.
                        If TempIntList.Counter > -1 Then
                            If TempIntList.Counter > CSng(1000) Then
                                TempIntList.Id(0) = TempIntList.Id(DrawMod.RandyNumber.Next(0, TempIntList.Counter))
                            Else
                                TempIntList.SortHighSpeed()
                            End If
                            ' Five numeric columns from WordField_2 onward are folded into
                            ' StreamValue1 to 5 by keeping the maximum per position. Y4 serves as
                            ' scratch here; its own slot code was already copied into X4b on the
                            ' first slot.
                            If Stringlist_WordField_2(X4b) > CSng(0) Then
                                Y4 = Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(TempIntList.Id(0), Stringlist_WordField_2(X4b)))
                                If Y4 > StreamValue1 Then StreamValue1 = Y4
                                Y4 = Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(TempIntList.Id(0), Stringlist_WordField_2(X4b) + 1))
                                If Y4 > StreamValue2 Then StreamValue2 = Y4
                                Y4 = Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(TempIntList.Id(0), Stringlist_WordField_2(X4b) + 2))
                                If Y4 > StreamValue3 Then StreamValue3 = Y4
                                Y4 = Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(TempIntList.Id(0), Stringlist_WordField_2(X4b) + 3))
                                If Y4 > StreamValue4 Then StreamValue4 = Y4
                                Y4 = Val(game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(TempIntList.Id(0), Stringlist_WordField_2(X4b) + 4))
                                If Y4 > StreamValue5 Then StreamValue5 = Y4
                                '0-1 ---- Main Word
                                If Stringlist_WordField_3(X4b) > CSng(0) Then
                                    NewModType = game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(TempIntList.Id(0), Stringlist_WordField_3(X4b))
                                    If word_BaseWord = "" Then word_BaseWord = NewModType
                                    NewModType = game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(TempIntList.Id(0), Stringlist_WordField_3(X4b) + 1)
                                    If TempArray_Scale_BaseWord = "" Then TempArray_Scale_BaseWord = NewModType
                                    NewModType = game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(TempIntList.Id(0), Stringlist_WordField_3(X4b) + 2)
                                    If TempArray_Scale_MainFriendly = "" Then TempArray_Scale_MainFriendly = NewModType
                                    If NewName <> "" Then
                                        TempArray_Normal_Short = NewName 'we save the first word (e.g. the adjective) as short-word-form
                                        TempArray_Normal_Long = game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(TempIntList.Id(0), 0)
                                    End If
                                End If
                            End If
                            ' The word is appended after the extras are read, so the short form
                            ' captured above excludes it.
                            NewName &= game.Data.StringListObj(Stringlist_SearchColumnSignature(X4b)).Data(TempIntList.Id(0), 0)
                        End If
                    End If
                Next
                ' An empty name flags its template row so the filtered pool skips it next pass.
                ' The unfiltered fallback can still draw that row.
                If NewName = "" And NameItemID > -1 Then NameControl(NameItemID) = True
                '###################
                If c > -1 And existColumnNumber > -1 And count < 80 Then
                    For n28 = 0 To game.Data.StringListObj(c).Length
                        If game.Data.StringListObj(c).Data(n28, existColumnNumber) = NewName Then TrialFailed = False
                    Next
                End If
                '###################
            Else
                TrialFailed = False
            End If

            ' The cap ends the loop after pass 101 regardless of state. NewName then holds the
            ' last attempt, which is empty if that attempt found no template.
            If count > 100 Then TrialFailed = True
        Loop

        If X4b = 50 And NewName.Length > 15 Then X4b = X4b
        ' Only the first character is upper-cased and the rest keep their list casing. An empty
        ' name stays empty.
        NewName = Left(NewName, 1).ToUpper & Mid(NewName, 2)
        ' The placeholder from the start is overwritten, so entry 0 is the name.
        Stringlist_MainWords.Id(0) = NewName

        ' Fields never assigned are Nothing; setting them to "" lets their Length be read safely
        ' below.
        If IsNothing(TempArray_Normal_Short) Then TempArray_Normal_Short = ""
        If IsNothing(TempArray_Normal_Long) Then TempArray_Normal_Long = ""
        If IsNothing(word_BaseWord) Then word_BaseWord = ""

        ' Extras are added only when a short form or base word was found, and their data values 1
        ' to 10 mark their positions. 1 to 5 are the stream values as text, 6 the short form, 7
        ' the long form, 8 the base word, 9 the scale base word and 10 the main-friendly word.
        ' Otherwise the list holds only the name.
        If TempArray_Normal_Short.Length > 0 Or word_BaseWord.Length > 0 Then
            Stringlist_MainWords.Add(StreamValue1.ToString, 1, 0, 0, 0, 0, 0, False, False)
            Stringlist_MainWords.Add(StreamValue2.ToString, 2, 0, 0, 0, 0, 0, False, False)
            Stringlist_MainWords.Add(StreamValue3.ToString, 3, 0, 0, 0, 0, 0, False, False)
            Stringlist_MainWords.Add(StreamValue4.ToString, 4, 0, 0, 0, 0, 0, False, False)
            Stringlist_MainWords.Add(StreamValue5.ToString, 5, 0, 0, 0, 0, 0, False, False)
            Stringlist_MainWords.Add(TempArray_Normal_Short, 6, 0, 0, 0, 0, 0, False, False)
            Stringlist_MainWords.Add(TempArray_Normal_Long, 7, 0, 0, 0, 0, 0, False, False)
            Stringlist_MainWords.Add(word_BaseWord, 8, 0, 0, 0, 0, 0, False, False)
            Stringlist_MainWords.Add(TempArray_Scale_BaseWord, 9, 0, 0, 0, 0, 0, False, False)
            Stringlist_MainWords.Add(TempArray_Scale_MainFriendly, 10, 0, 0, 0, 0, 0, False, False)

        End If


        ' The caller reads the name from entry 0 and any extras by their data value.
        Return Stringlist_MainWords


    End Function  'Creates a costum name
End Class
