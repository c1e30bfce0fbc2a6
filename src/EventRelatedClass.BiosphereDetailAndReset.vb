' Reads and rewrites rows in the game's string lists for a generated biosphere and atmosphere, and
' turns a hazard level into a label. ExecMakeBiosphereDetail gives each qualifying row of one list
' a random name, assembled from word lists and unique within its list, plus a random weight. It
' may then overwrite that weight with 3 when no partner row exists.
' ExecMakeBiosphereAndAtmosphere_RESET drains another list into a SimpleList, rescales and caps
' its values and writes them back, then grades them with stored settings into four phase levels
' and a breakpoint saved to a list resolved from datalib. Both procedures resolve lists by id
' through CheckStringlistID and GetStringListByID, and point DC2AIObj at map 0 first.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Renames and reweights rows of the list resolved from id 104. Only rows whose column 2 key,
    ''' looked up in the list for id 111, gives 1 are changed; the name and weight columns of every
    ''' other row keep their values.
    ''' </summary>
    Public Sub ExecMakeBiosphereDetail(ByVal libname As String, ByVal libnameData As String, ByVal libnameLing As String, ByVal dat4 As Integer, ByVal datastring As String)

        Dim hl As Integer
        Dim weight As Integer

        Dim ddl As Integer
        Dim tpfeudal As Integer
        Dim tsttemperature As Integer
        Dim tsttechnology As Integer
        Dim tpthr As Integer
        Dim tpdestrst As Integer
        Dim population As Integer
        Dim ssn As String
        Dim e1gactivelist As Integer
        Dim eralist As Integer
        Dim biosphererequirement As Integer
        Dim i, d, speciesnumber, p, i2 As Integer
        Dim flg As Boolean
        Dim strsl As Integer
        Dim biocomplexitydata As Integer
        Dim biophotosynthesisdata As Integer
        Dim bioanaerobicdata As Integer
        Dim abilitydata As Integer
        Dim criteriarestrictiondata As Integer
        Dim criteriatolerancedata As Integer
        Dim criteriaresistancedata As Integer
        Dim hazaardname As Integer
        Dim adjhazaardname1 As Integer
        Dim adjhazaardname2 As Integer
        Dim weightdata As Integer
        Dim habitablecriteriadata As Integer
        Dim mapwidth As Integer
        Dim mapheight As Integer
        Dim speciesreprname As Integer
        Dim t As String
        Dim strsubstring As String
        Dim tst As Integer
        Dim ty, somrand As Integer
        Dim eratypename As Integer
        Dim eralorename As Integer
        Dim eramidname As Integer
        Dim eraendname As Integer
        Dim eraechoname As Integer
        Dim majmajname As Integer

        ' Returns before anything is touched when libname is not a loaded library, so neither the
        ' map helper nor any list changes.
        If game.Data.FindLibrary(libname) = -1 Then Exit Sub

        mapwidth = game.Data.MapObj(0).MapWidth
        mapheight = game.Data.MapObj(0).MapHeight

        ' Points the AI helper at map 0 and rebuilds its temporary hex neighbour data before any
        ' list is read.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()


        ' Each id is resolved inside libname: CheckStringlistID turns it into a list id and
        ' GetStringListByID into an index into game.Data.StringListObj.
        eralist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 109, 0, 0))
        biosphererequirement = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 110, 0, 0))
        strsl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 112, 0, 0))
        speciesnumber = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 100, 0, 0))
        biocomplexitydata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 101, 0, 0))
        biophotosynthesisdata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 102, 0, 0))
        bioanaerobicdata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 103, 0, 0))
        abilitydata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 104, 0, 0))
        criteriarestrictiondata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 105, 0, 0))
        criteriatolerancedata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 106, 0, 0))
        criteriaresistancedata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 111, 0, 0))
        weightdata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 113, 0, 0))
        habitablecriteriadata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 114, 0, 0))
        eratypename = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 117, 0, 0))
        eralorename = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 118, 0, 0))
        eramidname = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 119, 0, 0))
        eraendname = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 120, 0, 0))
        eraechoname = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 121, 0, 0))
        majmajname = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 122, 0, 0))

        population = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 86, 0, 0))
        e1gactivelist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 91, 0, 0))
        ' The four lists that supply name parts come from libnameLing rather than libname.
        speciesreprname = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 126, 0, 0))
        adjhazaardname1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 127, 0, 0))
        hazaardname = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 128, 0, 0))
        adjhazaardname2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libnameLing, 129, 0, 0))

        ssn = ""
        strsubstring = ""
        t = ""
        Dim startd As Integer = 0

        ' Length is used throughout this file as the index of the last row, so the loop runs to it
        ' inclusively.
        For d = startd To game.Data.StringListObj(abilitydata).Length

            flg = False
            i = Val(game.Data.StringListObj(abilitydata).Data(d, 0))
            i2 = Val(game.Data.StringListObj(abilitydata).Data(d, 2))
            ' The row's column 2 value is the key looked up in the list for id 111; a result of 1
            ' marks the row for processing.
            tst = Val(game.Data.StringListObj(criteriaresistancedata).GetData(0, i2, 2))


            If tst = 1 Then


                ' These columns are cached before the naming loop. rindex picks the preferred name
                ' parts, biotacnt drives the weight, and mxcplx, factsnum, splnum and msgtype feed
                ' the partner test at the end.
                Dim rindex As Integer = Val(game.Data.StringListObj(abilitydata).Data(d, 3))
                Dim mxcplx As Integer = Val(game.Data.StringListObj(abilitydata).Data(d, 13))
                Dim factsnum As Integer = Val(game.Data.StringListObj(abilitydata).Data(d, 15))
                Dim seriesnum As Integer = Val(game.Data.StringListObj(abilitydata).Data(d, 7))
                Dim splnum As Integer = Val(game.Data.StringListObj(abilitydata).Data(d, 16))
                Dim msgtype As Integer = Val(game.Data.StringListObj(abilitydata).Data(d, 17))


                Dim biotacnt As Integer = Val(game.Data.StringListObj(abilitydata).Data(d, 18))


                ' iele counts naming attempts. The loop ends once a candidate is unique or after
                ' 101 attempts.
                Dim iele As Integer = 0
                While flg = False

                    ' The candidate is assumed unique until the duplicate scan below finds a
                    ' clash.
                    flg = True


                    iele += 1

                    Dim majorlist2 As New SimpleList
                    Dim minorlist2 As New SimpleList

                    ' Every template row goes into majorlist2 with a random key from 0 to 999, and
                    ' rows whose column 4 equals rindex also go into minorlist2. Sorting on the
                    ' random keys and taking Id(0) picks one row at random, and a matching row is
                    ' preferred whenever one exists.
                    For i = 0 To game.Data.StringListObj(speciesreprname).Length
                        majorlist2.Add(i, RandyNumber.Next(0, 1000), 0, 0, 0, 0, 0, True, False)

                        If CInt(Val(game.Data.StringListObj(speciesreprname).Data(i, 4))) = rindex Then
                            minorlist2.Add(i, RandyNumber.Next(0, 1000), 0, 0, 0, 0, 0, True, False)
                        End If
                    Next

                    ' With an empty template list both SimpleLists stay empty, so all four codes
                    ' remain 0 and nothing is appended.
                    ty = 0
                    Dim som = 0
                    Dim sor = 0
                    Dim oto = 0
                    If minorlist2.Counter > -1 Then
                        minorlist2.Sort()
                        ty = Val(game.Data.StringListObj(speciesreprname).Data(minorlist2.Id(0), 0))
                        som = Val(game.Data.StringListObj(speciesreprname).Data(minorlist2.Id(0), 1))
                        sor = Val(game.Data.StringListObj(speciesreprname).Data(minorlist2.Id(0), 2))
                        oto = Val(game.Data.StringListObj(speciesreprname).Data(minorlist2.Id(0), 3))
                    ElseIf majorlist2.Counter > -1 Then
                        majorlist2.Sort()
                        ty = Val(game.Data.StringListObj(speciesreprname).Data(majorlist2.Id(0), 0))
                        som = Val(game.Data.StringListObj(speciesreprname).Data(majorlist2.Id(0), 1))
                        sor = Val(game.Data.StringListObj(speciesreprname).Data(majorlist2.Id(0), 2))
                        oto = Val(game.Data.StringListObj(speciesreprname).Data(majorlist2.Id(0), 3))
                    End If

                    ssn = ""
                    strsubstring = ""
                    t = ""

                    ' The four codes from columns 0 to 3 of the chosen template are applied in
                    ' order. A code of 1 adds a space, 2 adds a hyphen and 3 to 5 add a random
                    ' word from one of three lists; any other code adds nothing. For example,
                    ' codes 3,1,4,0 give a word, a space and a word.
                    For i = 1 To 4
                        If i = 1 Then somrand = ty
                        If i = 2 Then somrand = som
                        If i = 3 Then somrand = sor
                        If i = 4 Then somrand = oto

                        If somrand = 1 Then
                            t = t & " "
                        ElseIf somrand = 2 Then
                            t = t & "-"
                        ElseIf somrand = 3 Then
                            ' Uses the same random pick as the template choice, preferring words
                            ' whose column 1 equals rindex.
                            Dim majorlist As New SimpleList
                            Dim minorlist As New SimpleList
                            For p = 0 To game.Data.StringListObj(adjhazaardname1).Length
                                majorlist.Add(p, RandyNumber.Next(0, 1000), 0, 0, 0, 0, 0, True, False)
                                If CInt(Val(game.Data.StringListObj(adjhazaardname1).Data(p, 1))) = rindex Then
                                    minorlist.Add(p, RandyNumber.Next(0, 1000), 0, 0, 0, 0, 0, True, False)
                                End If
                            Next
                            If minorlist.Counter > -1 Then
                                minorlist.Sort()
                                t = t & game.Data.StringListObj(adjhazaardname1).Data(minorlist.Id(0), 0)
                            ElseIf majorlist.Counter > -1 Then
                                majorlist.Sort()
                                t = t & game.Data.StringListObj(adjhazaardname1).Data(majorlist.Id(0), 0)
                            End If
                        ElseIf somrand = 4 Then
                            Dim majorlist As New SimpleList
                            ' Words for codes 4 and 5 are drawn from the whole list, with no
                            ' rindex preference.
                            For p = 0 To game.Data.StringListObj(hazaardname).Length
                                majorlist.Add(p, RandyNumber.Next(0, 1000), 0, 0, 0, 0, 0, True, False)
                            Next
                            If majorlist.Counter > -1 Then
                                majorlist.Sort()
                                t = t & game.Data.StringListObj(hazaardname).Data(majorlist.Id(0), 0)
                            End If
                        ElseIf somrand = 5 Then
                            Dim majorlist As New SimpleList
                            For p = 0 To game.Data.StringListObj(adjhazaardname2).Length
                                majorlist.Add(p, RandyNumber.Next(0, 1000), 0, 0, 0, 0, 0, True, False)
                            Next
                            If majorlist.Counter > -1 Then
                                majorlist.Sort()
                                t = t & game.Data.StringListObj(adjhazaardname2).Data(majorlist.Id(0), 0)
                            End If
                        End If
                    Next

                    ' The candidate is compared with column 1 of every row, including row d itself
                    ' and the names already written for earlier rows. So a candidate equal to the
                    ' row's current name also triggers another attempt.
                    For i2 = 0 To game.Data.StringListObj(abilitydata).Length
                        If game.Data.StringListObj(abilitydata).Data(i2, 1) = t Then
                            flg = False
                        End If
                    Next

                    ' After 101 attempts the last candidate is accepted even if it clashes, which
                    ' guarantees the While loop ends.
                    If iele > 100 Then flg = True
                End While

                ' The name is stored at once, so the uniqueness checks of later rows see it.
                game.Data.StringListObj(abilitydata).Data(d, 1) = t


                ' hl is a random threshold from 800 to 1199. Rows with biotacnt above it get
                ' biotacnt times a random 50 to 149 divided by 1000, and all other rows get 0. For
                ' example, biotacnt 2000 with a draw of 100 gives 200.
                hl = RandyNumber.Next(800, 1200)

                If biotacnt > hl Then
                    weight = CInt((biotacnt / 300) ^ 2) * 100
                    weight = biotacnt * RandyNumber.Next(50, 150) / 1000
                Else
                    weight = 0
                End If

                game.Data.StringListObj(abilitydata).Data(d, 7) = weight.ToString


                ' The partner test applies only to rows with column 13 equal to 4, a positive
                ' column 16 and a column 17 below 1.
                If mxcplx = 4 And splnum > 0 And msgtype < 1 Then
                    Dim flg2 As Boolean = False


                    ' The test on ddl uses row d's key, which already passed above, so it holds
                    ' for every p. In effect flg2 is set when any other row has column 13 equal to
                    ' 3 and column 15 equal to this row's factsnum.
                    For p = 0 To game.Data.StringListObj(abilitydata).Length
                        If d <> p Then
                            tpfeudal = Val(game.Data.StringListObj(abilitydata).Data(d, 2))
                            ddl = Val(game.Data.StringListObj(criteriaresistancedata).GetData(0, tpfeudal, 2))
                            If ddl = 1 Then
                                tsttemperature = Val(game.Data.StringListObj(abilitydata).Data(p, 13))
                                tsttechnology = Val(game.Data.StringListObj(abilitydata).Data(p, 15))
                                tpthr = Val(game.Data.StringListObj(abilitydata).Data(d, 16))
                                tpdestrst = Val(game.Data.StringListObj(abilitydata).Data(d, 17))


                                If mxcplx = 4 And tsttemperature = 3 And factsnum = tsttechnology And splnum > 0 And msgtype < 1 Then
                                    flg2 = True
                                End If
                            End If
                        End If
                    Next


                    ' With no such partner, the random weight just stored in column 7 is replaced
                    ' by 3.
                    If flg2 = False Then

                        game.Data.StringListObj(abilitydata).Data(d, 7) = 3.ToString
                    End If
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the values in the list for id 102 and grades the result into phase levels stored in
    ''' the list for id 156 from datalib. Every list read by id comes from libname except that one.
    ''' </summary>
    Public Sub ExecMakeBiosphereAndAtmosphere_RESET(ByVal libname As String, ByVal datalib As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String) 'atmosphere

        Dim majorlist As SimpleList
        Dim activesortlist As SimpleList

        Dim n, d, mapwidth, mapheight As Integer

        Dim continueondirectionprocessing As Boolean
        Dim loopcnt As Integer

        Dim atmopressure As Integer
        Dim hrcolumn As Integer
        Dim dypmin As Integer
        Dim dypmax As Integer
        Dim gasval1 As Integer
        Dim gasval2 As Integer
        Dim gasval3 As Integer
        Dim hazardfloor As Integer
        Dim tptemperature As Integer
        Dim tpweight As Integer
        Dim tpgravity As Integer
        Dim tpwaterfull As Integer
        Dim BioSphereType As Integer
        Dim tpphschg As Integer
        Dim tpphsyc As Integer
        Dim tpfeudal As Integer
        Dim tptechnology As Integer
        Dim massbonus As Single
        Dim vol As Integer
        Dim tempm As Integer
        Dim tpstock As Integer
        Dim sumpres As Integer
        Dim vrt As Single
        Dim ReqPres As Integer
        Dim GasPressure As Integer
        Dim pressuremod As Integer
        Dim lastrow As Integer
        Dim activecnt As Integer
        Dim slave As Integer
        Dim slave2 As Integer
        Dim slave3 As Integer
        Dim finalbreakpoint1 As Integer
        Dim regularbreakpoint2 As Integer
        Dim textdisplayphase1 As Integer
        Dim textdisplayphase2 As Integer
        Dim textdisplayphase3 As Integer
        Dim textdisplayphase4 As Integer
        Dim biositeabundance As Integer
        Dim habitatn As Integer
        Dim importance As Integer
        Dim excesscnt As Integer
        Dim deficitcnt As Integer
        Dim deficitcnt5 As Integer
        Dim deficitcnt30 As Integer
        Dim gasid As Integer
        Dim GasNumber As Integer
        Dim minpres As Integer
        Dim goodpres As Integer
        Dim highpres As Integer
        Dim maxpres As Integer
        Dim heavymetal As Integer
        Dim metalfactor As Single

        Dim tpbiotaspnum As Integer
        Dim eralist As Integer
        Dim biosphererequirement As Integer
        Dim strsl As Integer
        Dim speciesnumber As Integer
        Dim biocomplexitydata As Integer
        Dim biophotosynthesisdata As Integer
        Dim bioanaerobicdata As Integer
        Dim abilitydata As Integer
        Dim criteriarestrictiondata As Integer
        Dim criteriatolerancedata As Integer
        Dim criteriaresistancedata As Integer
        Dim weightdata As Integer
        Dim habitablecriteriadata As Integer
        Dim eratypename As Integer
        Dim eralorename As Integer
        Dim eramidname As Integer
        Dim eraendname As Integer
        Dim eraechoname As Integer
        Dim majmajname As Integer
        Dim population As Integer
        Dim e1gactivelist As Integer

        If game.Data.FindLibrary(libname) = -1 Then Exit Sub

        mapwidth = game.Data.MapObj(0).MapWidth
        mapheight = game.Data.MapObj(0).MapHeight

        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        ' This list, resolved from datalib, supplies two breakpoints and a value for
        ' HeavyMetalMod, and receives all results at the end.
        tpbiotaspnum = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 156, 0, 0))

        eralist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 109, 0, 0))
        biosphererequirement = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 110, 0, 0))
        strsl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 112, 0, 0))
        speciesnumber = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 100, 0, 0))
        biocomplexitydata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 101, 0, 0))
        biophotosynthesisdata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 102, 0, 0))
        bioanaerobicdata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 103, 0, 0))
        abilitydata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 104, 0, 0))
        criteriarestrictiondata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 105, 0, 0))
        criteriatolerancedata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 106, 0, 0))
        criteriaresistancedata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 111, 0, 0))
        weightdata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 113, 0, 0))
        habitablecriteriadata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 114, 0, 0))
        eratypename = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 117, 0, 0))
        eralorename = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 118, 0, 0))
        eramidname = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 119, 0, 0))
        eraendname = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 120, 0, 0))
        eraechoname = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 121, 0, 0))
        majmajname = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 122, 0, 0))

        population = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 86, 0, 0))
        e1gactivelist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 91, 0, 0))

        activesortlist = New SimpleList

        ' hrcolumn is a column index read from the settings list; the three settings under keys
        ' 96, 97 and 124 are read from that column instead of column 2.
        hrcolumn = Val(game.Data.StringListObj(population).GetData(0, 79, 2))

        ' Tracks the minimum and maximum of columns 4 to 6 over all rows. The starting values 9999
        ' and -9999 are replaced by the first row read and stay as they are when the list is
        ' empty.
        dypmin = 9999
        dypmax = -9999
        For n = 0 To game.Data.StringListObj(e1gactivelist).Length
            gasval1 = Val(game.Data.StringListObj(e1gactivelist).Data(n, 4))
            gasval2 = Val(game.Data.StringListObj(e1gactivelist).Data(n, 5))
            gasval3 = Val(game.Data.StringListObj(e1gactivelist).Data(n, 6))
            If dypmin > gasval1 Then dypmin = gasval1
            If gasval1 > dypmax Then dypmax = gasval1
            If dypmin > gasval2 Then dypmin = gasval2
            If gasval2 > dypmax Then dypmax = gasval2
            If dypmin > gasval3 Then dypmin = gasval3
            If gasval3 > dypmax Then dypmax = gasval3
        Next

        hazardfloor = Val(game.Data.StringListObj(population).GetData(0, 67, 2))
        tptemperature = Val(game.Data.StringListObj(population).GetData(0, 18, 2))
        tpweight = Val(game.Data.StringListObj(population).GetData(0, 19, 2))
        tpgravity = Val(game.Data.StringListObj(population).GetData(0, 17, 2))
        tpwaterfull = Val(game.Data.StringListObj(population).GetData(0, 54, 2))
        BioSphereType = Val(game.Data.StringListObj(population).GetData(0, 96, hrcolumn))
        tpphschg = Val(game.Data.StringListObj(population).GetData(0, 97, hrcolumn))
        tpphsyc = Val(game.Data.StringListObj(population).GetData(0, 124, hrcolumn))
        tpfeudal = Val(game.Data.StringListObj(population).GetData(0, 62, 2))
        tptechnology = Val(game.Data.StringListObj(population).GetData(0, 63, 2))
        atmopressure = Val(game.Data.StringListObj(population).GetData(0, 21, 2))
        ' massbonus is the square root of the setting divided by 100, and it scales the random
        ' range for vol. For example, 400 gives 2, so vol is drawn from 500 to 1499.
        massbonus = Val(game.Data.StringListObj(population).GetData(0, 16, 2)) / 100
        massbonus = Math.Sqrt(massbonus)
        vol = RandyNumber.Next(CInt(250 * massbonus), CInt(750 * massbonus))
        tempm = tptemperature - vol
        tpstock = Val(game.Data.StringListObj(population).GetData(0, 106, 2))
        ' A value of 1 under key 106 forces biosphere type 2 and fixed phase values, overriding
        ' those read from hrcolumn.
        If tpstock = 1 Then
            BioSphereType = 2
            tpphschg = 3
            tpphsyc = 0
        End If

        ' Drains the list from its last row to its first, copying column 0 as each entry's Id and
        ' column 1 as its weight. The list is left empty until it is refilled from majorlist
        ' below.
        majorlist = New SimpleList
        While game.Data.StringListObj(biophotosynthesisdata).Length > -1
            majorlist.Add(CInt(Val(game.Data.StringListObj(biophotosynthesisdata).Data(game.Data.StringListObj(biophotosynthesisdata).Length, 0))), CInt(Val(game.Data.StringListObj(biophotosynthesisdata).Data(game.Data.StringListObj(biophotosynthesisdata).Length, 1))), 0, 0, 0, 0, 0, True, False)
            game.Data.StringListObj(biophotosynthesisdata).RemoveRow(game.Data.StringListObj(biophotosynthesisdata).Length)
        End While

        ' Runs at most 19 passes. Each pass rescales the weights to sum to about 1,000,000; for
        ' biosphere type 1 it then clamps entries above their cap, and another pass runs only if
        ' something was clamped. For example, weights 300 and 100 become 750000 and 250000.
        continueondirectionprocessing = True
        loopcnt = 0
        While continueondirectionprocessing And loopcnt < 19
            continueondirectionprocessing = False
            loopcnt += 1
            sumpres = 0
            For n = 0 To majorlist.Counter
                sumpres += majorlist.Weight(n)
            Next
            ' A zero total, from an empty list or all-zero weights, skips the rescale and so
            ' avoids dividing by zero.
            If sumpres > 0 Then
                vrt = 1000000 / sumpres
                For n = 0 To majorlist.Counter
                    majorlist.Weight(n) = CInt(majorlist.Weight(n) * vrt)
                Next
            End If
            majorlist.ReverseSort()
            If BioSphereType = 1 Then
                For n = 0 To majorlist.Counter
                    ' The cap data is looked up by tptechnology in column 0 and the entry's Id in
                    ' column 1. Column 3 gives the required value and column 4 the cap.
                    ReqPres = Val(game.Data.StringListObj(biocomplexitydata).GetData2(0, tptechnology, 1, majorlist.Id(n), 3))
                    GasPressure = Val(game.Data.StringListObj(biocomplexitydata).GetData2(0, tptechnology, 1, majorlist.Id(n), 4))
                    pressuremod = Val(game.Data.StringListObj(biocomplexitydata).GetData2(0, tptechnology, 1, majorlist.Id(n), 5))
                    ' A cap of 0 or less means no limit. A weight above a positive cap becomes the
                    ' midpoint of the required value and the cap; for example, a cap of 500000 and
                    ' a required value of 300000 give 400000.
                    If majorlist.Weight(n) > GasPressure And GasPressure > 0 Then
                        majorlist.Weight(n) = CInt((GasPressure + ReqPres) / 2)
                        continueondirectionprocessing = True
                    End If
                Next
            End If
        End While

        ' Writes each entry back as a new last row, Id in column 0 and weight in column 1, in the
        ' order left by ReverseSort.
        majorlist.ReverseSort()
        For n = 0 To majorlist.Counter
            game.Data.StringListObj(biophotosynthesisdata).AddRow(game.Data.StringListObj(biophotosynthesisdata).Length)
            lastrow = game.Data.StringListObj(biophotosynthesisdata).Length
            game.Data.StringListObj(biophotosynthesisdata).Data(lastrow, 0) = majorlist.Id(n).ToString
            game.Data.StringListObj(biophotosynthesisdata).Data(lastrow, 1) = majorlist.Weight(n).ToString
        Next

        ' Counts the rows of the list for id 104 with column 2 above 1 and column 17 below 1. A
        ' count of zero later forces phase 3 and the regular breakpoint to -1.
        activecnt = 0
        For d = 0 To game.Data.StringListObj(abilitydata).Length
            slave = Val(game.Data.StringListObj(abilitydata).Data(d, 2))
            slave2 = Val(game.Data.StringListObj(abilitydata).Data(d, 17))
            slave3 = Val(game.Data.StringListObj(abilitydata).Data(d, 18))
            If slave > 1 And slave2 < 1 Then
                activecnt += 1
            End If
        Next

        ' Both breakpoints are read from the datalib list under keys 11 and 2, and the final one
        ' is saved back under key 11 at the end.
        finalbreakpoint1 = Val(game.Data.StringListObj(tpbiotaspnum).GetData(0, 11, 2))
        regularbreakpoint2 = Val(game.Data.StringListObj(tpbiotaspnum).GetData(0, 2, 2))
        textdisplayphase1 = 0
        textdisplayphase2 = 0
        textdisplayphase3 = 0
        textdisplayphase4 = 0
        ' The abundance is what ExecMakeBiosphereAndAtmosphere stored in row 1 of list 106. Higher
        ' abundance gives a lower level: 90+ gives 0, 60..89 gives 1, 30..59 gives 2, 10..29 gives
        ' 3, and below 10 gives 4.
        biositeabundance = Val(game.Data.StringListObj(criteriatolerancedata).GetData(0, 1, 2))
        If biositeabundance >= 90 Then
            textdisplayphase3 = 0
        ElseIf biositeabundance >= 60 Then
            textdisplayphase3 = 1
        ElseIf biositeabundance >= 30 Then
            textdisplayphase3 = 2
        ElseIf biositeabundance >= 10 Then
            textdisplayphase3 = 3
        Else
            textdisplayphase3 = 4
        End If
        If activecnt < 1 Then
            textdisplayphase3 = -1
        End If
        ' Phase 4 starts at its highest level and is lowered only if the second scan finds a row
        ' for gas 15.
        textdisplayphase4 = 4

        ' First scan: each row of the list for id 101 whose column 0 equals the key-74 setting
        ' grades the rebuilt value of its gas. Values at or below the minimum, or at or above the
        ' maximum, grade 0. Values up to the good level and values from the high level upward are
        ' graded through Helper_MinimalToGoodMod, and anything else grades 100; importance keeps
        ' the lowest grade.
        habitatn = Val(game.Data.StringListObj(population).GetData(0, 74, 2))
        importance = 100
        excesscnt = 0
        deficitcnt = 0
        deficitcnt5 = 0
        deficitcnt30 = 0
        For n = 0 To game.Data.StringListObj(biocomplexitydata).Length
            gasid = Val(game.Data.StringListObj(biocomplexitydata).Data(n, 0))
            If gasid = habitatn Then
                GasNumber = Val(game.Data.StringListObj(biocomplexitydata).Data(n, 1))
                minpres = Val(game.Data.StringListObj(biocomplexitydata).Data(n, 2))
                goodpres = Val(game.Data.StringListObj(biocomplexitydata).Data(n, 3))
                highpres = Val(game.Data.StringListObj(biocomplexitydata).Data(n, 4))
                maxpres = Val(game.Data.StringListObj(biocomplexitydata).Data(n, 5))
                GasPressure = Val(game.Data.StringListObj(biophotosynthesisdata).GetData(0, GasNumber, 1))
                pressuremod = 100
                ' A stored value of -1 is treated as zero before grading.
                If GasPressure = -1 Then
                    GasPressure = 0
                End If
                If GasPressure <= minpres And minpres > 0 Then
                    pressuremod = 0
                    deficitcnt += 1
                    ' For example, a minimum of 100 counts a value of 21 or less in deficitcnt5,
                    ' since 1 + 100/5 = 21. The threshold 1 + 100/30 is about 4.33, so a value of
                    ' 4 or less also counts in deficitcnt30.
                    If GasPressure <= 1 + minpres / 5 Then
                        deficitcnt5 += 1
                    End If
                    If GasPressure <= 1 + minpres / 30 Then
                        deficitcnt30 += 1
                    End If
                ElseIf GasPressure <= goodpres And goodpres > 0 Then
                    pressuremod = Helper_MinimalToGoodMod(minpres, goodpres, GasPressure)
                ElseIf GasPressure >= maxpres And maxpres > 0 Then
                    pressuremod = 0
                    excesscnt += 1
                ElseIf GasPressure >= highpres And highpres > 0 Then
                    pressuremod = 100 - Helper_MinimalToGoodMod(highpres, maxpres, GasPressure)
                End If
                If importance > pressuremod Then
                    importance = pressuremod
                End If
            End If
        Next
        ' Maps the lowest grade to phase 2: exactly 100 gives 0, 75 to 99 gives 1, 50 to 74 gives
        ' 2, 20 to 49 gives 3 and below 20 gives 4. Any value at or above a maximum then forces 4.
        If importance >= 100 Then
            textdisplayphase2 = 0
        ElseIf importance >= 75 Then
            textdisplayphase2 = 1
        ElseIf importance >= 50 Then
            textdisplayphase2 = 2
        ElseIf importance >= 20 Then
            textdisplayphase2 = 3
        Else
            textdisplayphase2 = 4
        End If
        If excesscnt > 0 Then
            textdisplayphase2 = 4
        End If
        ' Biosphere type 1 caps the regular breakpoint at 0 and phase 2 at 1. Type 2 raises a
        ' breakpoint of 0 to 3 and a phase 3 of 0 to 3 up to 4.
        If BioSphereType = 1 AndAlso regularbreakpoint2 > 0 Then
            regularbreakpoint2 = 0
        End If
        If BioSphereType = 2 Then
            If regularbreakpoint2 > -1 And regularbreakpoint2 < 4 Then
                regularbreakpoint2 = 4
            End If
            If textdisplayphase3 > -1 And textdisplayphase3 < 4 Then
                textdisplayphase3 = 4
            End If
        End If
        If BioSphereType = 1 AndAlso textdisplayphase2 > 1 Then
            textdisplayphase2 = 1
        End If
        ' The first branch is empty, so low phase 2 and breakpoint values leave everything
        ' unchanged. Otherwise, with a nonnegative breakpoint and a valid phase 3, a breakpoint of
        ' 3 or more forces phase 2 to 4, and a phase 3 below 4 drops one level, floored at 0. For
        ' example, breakpoint 2, phase 2 at 2 and phase 3 at 2 end with phase 3 at 1.
        If textdisplayphase2 <= 1 And regularbreakpoint2 <= 1 And textdisplayphase3 > -1 Then
        ElseIf regularbreakpoint2 >= 0 And textdisplayphase3 > -1 Then
            If regularbreakpoint2 >= 3 Then
                textdisplayphase2 = 4
            End If
            If textdisplayphase3 < 4 Then
                textdisplayphase3 -= 1
                If 0 > textdisplayphase3 Then
                    textdisplayphase3 = 0
                End If
            End If
        End If
        ' Re-applied because the adjustments above can move phase 3 off -1.
        If activecnt < 1 Then
            textdisplayphase3 = -1
            regularbreakpoint2 = -1
        End If

        ' Second scan: it selects rows by the key-63 setting and grades them the same way, but its
        ' deficit and excess counts feed phase 1 and a row for gas 15 sets phase 4.
        habitatn = Val(game.Data.StringListObj(population).GetData(0, 63, 2))
        importance = 100
        excesscnt = 0
        deficitcnt = 0
        deficitcnt5 = 0
        deficitcnt30 = 0
        For n = 0 To game.Data.StringListObj(biocomplexitydata).Length
            gasid = Val(game.Data.StringListObj(biocomplexitydata).Data(n, 0))
            If gasid = habitatn Then
                GasNumber = Val(game.Data.StringListObj(biocomplexitydata).Data(n, 1))
                minpres = Val(game.Data.StringListObj(biocomplexitydata).Data(n, 2))
                goodpres = Val(game.Data.StringListObj(biocomplexitydata).Data(n, 3))
                highpres = Val(game.Data.StringListObj(biocomplexitydata).Data(n, 4))
                maxpres = Val(game.Data.StringListObj(biocomplexitydata).Data(n, 5))
                GasPressure = Val(game.Data.StringListObj(biophotosynthesisdata).GetData(0, GasNumber, 1))
                pressuremod = 100
                If GasPressure = -1 Then
                    GasPressure = 0
                End If
                If GasPressure <= minpres And minpres > 0 Then
                    pressuremod = 0
                    deficitcnt += 1
                    If GasPressure <= 1 + minpres / 5 Then
                        deficitcnt5 += 1
                    End If
                    If GasPressure <= 1 + minpres / 30 Then
                        deficitcnt30 += 1
                    End If
                ElseIf GasPressure <= goodpres And goodpres > 0 Then
                    pressuremod = Helper_MinimalToGoodMod(minpres, goodpres, GasPressure)
                ElseIf GasPressure >= maxpres And maxpres > 0 Then
                    pressuremod = 0
                    excesscnt += 1
                ElseIf GasPressure >= highpres And highpres > 0 Then
                    pressuremod = 100 - Helper_MinimalToGoodMod(highpres, maxpres, GasPressure)
                End If
                If importance > pressuremod Then
                    importance = pressuremod
                End If
                ' For gas 15, a value above the minimum gives 0, above a fifth of it 1, above a
                ' thirtieth 2, above zero 3 and otherwise 4. For example, a minimum of 300 and a
                ' value of 100 give 1.
                If GasNumber = 15 Then
                    If GasPressure > minpres Then
                        textdisplayphase4 = 0
                    ElseIf GasPressure > minpres / 5 Then
                        textdisplayphase4 = 1
                    ElseIf GasPressure > minpres / 30 Then
                        textdisplayphase4 = 2
                    ElseIf GasPressure > 0 Then
                        textdisplayphase4 = 3
                    Else
                        textdisplayphase4 = 4
                    End If
                End If
            End If
        Next
        ' Scales the grade to tenths, raises it to at least 4, subtracts the excess count and
        ' floors it at 0. With no deficits it moves halfway to 10 using CInt's round-half-to-even;
        ' for example, 7 gains CInt(1.5) = 2 and becomes 9.
        importance = CInt(importance / 10)
        If 4 > importance Then
            importance = 4
        End If
        If excesscnt < 0 Then
            excesscnt = 0
        End If
        importance -= excesscnt
        If 0 > importance Then
            importance = 0
        End If
        If deficitcnt < 1 Then
            importance += CInt((10 - importance) / 2)
        End If
        ' Phase 1 follows the worst deficit: any value at the thirtieth level gives 3, else at the
        ' fifth level 2, else any deficit 1. Any excess overrides all of these with 4.
        textdisplayphase1 = 0
        If deficitcnt30 > 0 Then
            textdisplayphase1 = 3
        ElseIf deficitcnt5 > 0 Then
            textdisplayphase1 = 2
        ElseIf deficitcnt > 0 Then
            textdisplayphase1 = 1
        End If
        If textdisplayphase1 = 0 And excesscnt > 0 Then
            textdisplayphase1 = 1
        End If
        If excesscnt > 0 Then
            textdisplayphase1 = 4
        End If
        ' Low atmospheric pressure sets a floor through Math.Max and never lowers the level. For
        ' example, 150 lifts a phase 1 of 1 to 3.
        If atmopressure < 100 Then
            textdisplayphase1 = Math.Max(4, textdisplayphase1)
        ElseIf atmopressure < 200 Then
            textdisplayphase1 = Math.Max(3, textdisplayphase1)
        ElseIf atmopressure < 300 Then
            textdisplayphase1 = Math.Max(2, textdisplayphase1)
        ElseIf atmopressure < 400 Then
            textdisplayphase1 = Math.Max(1, textdisplayphase1)
        End If
        ' When the stored final breakpoint is below 1, active rows lower the regular breakpoint by
        ' one, floored at 0. No active rows with a positive hazard floor set it to -1. When the
        ' final breakpoint is 1 or more, only an absence of active rows changes it, to -1.
        If finalbreakpoint1 < 1 Then
            If hazardfloor > 0 And activecnt < 1 Then
                regularbreakpoint2 = -1
            ElseIf activecnt > 0 Then
                regularbreakpoint2 -= 1
                If regularbreakpoint2 < 0 Then
                    regularbreakpoint2 = 0
                End If
            End If
        ElseIf activecnt < 1 Then
            regularbreakpoint2 = -1
        End If
        ' The final breakpoint is never saved below hazardfloor.
        If hazardfloor > finalbreakpoint1 Then
            finalbreakpoint1 = hazardfloor
        End If
        ' Phase 3 is multiplied by the factor from HeavyMetalMod and rounded up. For example, a
        ' factor of 1.5 turns 3 into 5.
        heavymetal = CInt(game.Data.StringListObj(tpbiotaspnum).GetData(0, 68, 2))
        metalfactor = HeavyMetalMod(heavymetal)
        textdisplayphase3 = CInt(Math.Ceiling(textdisplayphase3 * metalfactor))
        ' The four phase levels and the final breakpoint are saved to column 2 of the datalib list
        ' under keys 1, 3, 4, 5 and 11.
        game.Data.StringListObj(tpbiotaspnum).SetData(0, 1, 2, textdisplayphase1, False)
        game.Data.StringListObj(tpbiotaspnum).SetData(0, 3, 2, textdisplayphase2, False)
        game.Data.StringListObj(tpbiotaspnum).SetData(0, 4, 2, textdisplayphase3, False)
        game.Data.StringListObj(tpbiotaspnum).SetData(0, 5, 2, textdisplayphase4, False)
        game.Data.StringListObj(tpbiotaspnum).SetData(0, 11, 2, finalbreakpoint1, False)

    End Sub

    ''' <summary>
    ''' Maps each level from 0 to 9 to its own label, and every level of 10 or more to one shared
    ''' label.
    ''' </summary>
    Public Function GetHazardLevelName(ByVal lvl As Integer) As String
        If lvl = 0 Then Return "Limited/No effects"
        If lvl = 1 Then Return "Impaired vitals"
        If lvl = 2 Then Return "Critical impediment"
        If lvl = 3 Then Return "Semi-incapacitation"
        If lvl = 4 Then Return "Incapacitation"
        If lvl = 5 Then Return "Terminal morbidity"
        If lvl = 6 Then Return "Near Instant Death"
        If lvl = 7 Then Return "Instant Death"
        If lvl = 8 Then Return "Nightmarish Death"
        If lvl = 9 Then Return "Unfathomable Death"
        If lvl >= 10 Then Return "Terminal Death"
    End Function
End Class
