' Maintains rebel regimes, capital titles and zone ownership, all stored as rows in "SE_Data"
' string lists that are fetched through CheckStringlistID and GetStringListByID.
' CheckRebelRegimesArePresentForAll makes sure every regime marked 1 in column 1 of list 143 has a
' linked rebel regime, and it copies each parent's relations onto that rebel.
' Helper_ClearMaximizationPoints and ChangeCapitals act only on the regime whose turn it is.
' CheckChangeZoneOwnerShip walks every zone row and hands qualifying zones to the turn regime
' through Input, DoZoneEconomy_ChangeZoneOwner and Output, then logs and rewards the conquest.
' game.Data.Turn and regime numbers are array indexes, while the lists are keyed by regime id, so
' the code converts between the two.
Option Strict Off
Option Explicit On
Imports SharpDX
Imports SharpDX.Direct2D1
Imports Newtonsoft
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.Web

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Makes three passes over regimes 1..RegimeCounter. Column 1 of list 143 marks each regime's
    ''' role: 1 for a parent that should have rebels, 3 for a rebel. Column 11 holds the
    ''' parent–rebel link in both directions. Pass one sets rebel sleep state and pass two creates
    ''' missing rebels. Pass three copies relations, and its loop bound is read after the additions,
    ''' so it also covers newly created rebels.
    ''' </summary>
    Public Sub CheckRebelRegimesArePresentForAll()

        Dim RegimeID As Int32
        Dim API_RegimeID As Int32
        Dim regimeListnr As Int32
        Dim i As Int32
        Dim b As Int32
        Dim c As Int32
        Dim c1 As Int32

        Dim RegimeName As String
        Dim PlayerName As String = ""

        Dim FateSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        Dim DiploSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim ZoneRegKeysSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 242, 0, 0))
        Dim RegimesSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 169, 0, 0))
        Dim RegimeKeysSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 168, 0, 0))
        Dim CityRegKeysSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 236, 0, 0))
        Dim CitiesSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 238, 0, 0))
        Dim LangSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 241, 0, 0))
        Dim UnitRegKeysSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
        Dim UnitsSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 273, 0, 0))

        ' RebelSlot (list 143) backs every GetData and SetData call below. VB names are
        ' case-insensitive, so rebelslot in the loops is this same variable. Rows are keyed by
        ' regime id in column 0.
        Dim RebelSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
        Dim TitlesSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        Dim rebeldatasheetslot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))

        Dim MaxX As Int32
        Dim MaxY As Int32

        MaxX = game.Data.MapObj(0).MapWidth
        MaxY = game.Data.MapObj(0).MapHeight

        Dim RegimesCreated As Boolean = False
        Dim RebelFound As Boolean
        Dim WarPercent As Int32
        Dim PeacePercent As Int32
        Dim test As Int32


        'lets work out unit count for every regime

        Dim RegimeUnitCount(game.Data.RegimeCounter) As Int32
        ' Counts units with PreDef = -1 per regime index. The array is sized before any rebel is
        ' added, which is enough because only the next loop reads it.
        For c = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(c).PreDef = -1 Then
                RegimeUnitCount(game.Data.UnitObj(c).Regime) += 1
            End If
        Next c

        ' A rebel (column 1 = 3) sleeps while it owns no counted units and wakes as soon as it has
        ' one. For example, a count of 2 sets Sleep to False and a count of 0 sets it to True.
        ' Regimes with other markers are left untouched.
        For c = 1 To game.Data.RegimeCounter
            regimeListnr = game.Data.RegimeObj(c).id
            WarPercent = Val(game.Data.StringListObj(rebelslot).GetData(0, regimeListnr, 1))
            If WarPercent = 3 Then
                If RegimeUnitCount(c) > 0 Then 'Reawaken.
                    game.Data.RegimeObj(c).Sleep = False
                Else 'Still Sleep.
                    game.Data.RegimeObj(c).Sleep = True
                End If
            End If
        Next c

        For c = 1 To game.Data.RegimeCounter
            RegimeID = game.Data.RegimeObj(c).id
            WarPercent = Val(game.Data.StringListObj(rebelslot).GetData(0, RegimeID, 1))
            If WarPercent = 1 Then

                'check if there is a rebel regime.
                RebelFound = False
                ' Looks for a rebel whose column 11 holds this parent's id. The first match is
                ' enough, so a parent with several linked rebels still counts as covered.
                For b = 1 To game.Data.RegimeCounter
                    API_RegimeID = game.Data.RegimeObj(b).id
                    PeacePercent = Val(game.Data.StringListObj(rebelslot).GetData(0, API_RegimeID, 1))
                    test = Val(game.Data.StringListObj(rebelslot).GetData(0, API_RegimeID, 11))
                    If PeacePercent = 3 AndAlso test = RegimeID Then
                        RebelFound = True
                        Exit For
                    End If
                Next b

                If RebelFound = False Then

                    'create a new regime
                    game.Data.AddRegime(False, True)
                    ' RegimesCreated defers RedimStats until all additions in this loop are done.
                    RegimesCreated = True
                    ' The new regime is read from the last index, RegimeCounter, and its id keys
                    ' its own row in list 143. The For bound above was fixed when the loop
                    ' started, so this appended regime is not visited again by this loop.
                    regimeListnr = game.Data.RegimeCounter
                    API_RegimeID = game.Data.RegimeObj(regimeListnr).id

                    'set start data
                    game.Data.RegimeObj(regimeListnr).Sleep = True
                    game.Data.RegimeObj(regimeListnr).AI = True
                    game.Data.RegimeObj(regimeListnr).DipBlock = True

                    i = regimeListnr

                    'set Strings data
                    RegimeName = game.Data.StringListObj(rebelslot).GetData(0, RegimeID, 6)
                    PlayerName = game.Data.StringListObj(rebelslot).GetData(0, RegimeID, 7)

                    ' The base name comes from column 6 of the parent's row, falling back to the
                    ' parent's Name when that is empty. A parent based on "X" yields a rebel named
                    ' "X Rebels".
                    If RegimeName = "" Then
                        RegimeName = game.Data.RegimeObj(c).Name
                    End If
                    game.Data.RegimeObj(regimeListnr).Name = RegimeName & " Rebels"

                    game.Data.StringListObj(rebelslot).SetData(0, API_RegimeID, 6, RegimeName, True) 'Named after parent.
                    game.Data.StringListObj(rebelslot).SetData(0, API_RegimeID, 7, "Rebels", True)
                    ' Setting column 1 to 3 is what lets pass one, pass three and later calls
                    ' recognise this row as a rebel.
                    game.Data.StringListObj(rebelslot).SetData(0, API_RegimeID, 1, (3).ToString, True)

                    game.Data.StringListObj(rebelslot).SetData(0, API_RegimeID, 4, game.Data.RegimeObj(regimeListnr).Name, True) 'Display is the name.

                    game.Data.StringListObj(rebelslot).SetData(0, API_RegimeID, 8, "rebels", True)
                    game.Data.StringListObj(rebelslot).SetData(0, API_RegimeID, 9, "rebel", True)
                    game.Data.StringListObj(rebelslot).SetData(0, API_RegimeID, 10, "rebel leader", True)

                    ' Two-way link: the rebel's column 11 points to the parent's id and the
                    ' parent's column 11 points back to the rebel's id.
                    game.Data.StringListObj(rebelslot).SetData(0, API_RegimeID, 11, RegimeID, True) 'Direct.
                    game.Data.StringListObj(rebelslot).SetData(0, RegimeID, 11, API_RegimeID, True) 'Link back.


                    'set color
                    c1 = RandyNumber.Next(0, 100)
                    If c1 < 33 Then
                        game.Data.RegimeObj(regimeListnr).Red = game.Data.RegimeObj(c).Red / 1
                        game.Data.RegimeObj(regimeListnr).Green = 255
                        game.Data.RegimeObj(regimeListnr).Blue = game.Data.RegimeObj(c).Blue / 2
                    ElseIf c1 < 66 Then
                        game.Data.RegimeObj(regimeListnr).Red = game.Data.RegimeObj(c).Red / 2
                        game.Data.RegimeObj(regimeListnr).Green = game.Data.RegimeObj(c).Green / 1
                        game.Data.RegimeObj(regimeListnr).Blue = 255
                    Else
                        game.Data.RegimeObj(regimeListnr).Red = 255
                        game.Data.RegimeObj(regimeListnr).Green = game.Data.RegimeObj(c).Green / 2
                        game.Data.RegimeObj(regimeListnr).Blue = game.Data.RegimeObj(c).Blue / 1
                    End If

                    ' Columns 2 and 5 are copied unchanged from parent to rebel. PeacePercent
                    ' serves only as a temporary here.
                    PeacePercent = Val(game.Data.StringListObj(rebelslot).GetData(0, RegimeID, 2))
                    game.Data.StringListObj(rebelslot).SetData(0, API_RegimeID, 2, PeacePercent, True)
                    PeacePercent = Val(game.Data.StringListObj(rebelslot).GetData(0, RegimeID, 5))
                    game.Data.StringListObj(rebelslot).SetData(0, API_RegimeID, 5, PeacePercent, True)

                    'add banner
                    game.Data.RegimeObj(regimeListnr).ReplaceBannerSprite(game.Data.RegimeObj(c).BannerSpriteFileName)

                    'add Roundel and Symbol
                    game.Data.RegimeObj(regimeListnr).ReplaceRoundelSprite(game.Data.RegimeObj(c).RoundelSpriteName)
                    ' Roundel and symbol reuse the parent's sprite names, as the banner does, so a
                    ' rebel differs visibly from its parent only in colour and name.
                    game.Data.RegimeObj(regimeListnr).ReplaceSymbolSprite(game.Data.RegimeObj(c).SymbolSpriteName)

                    'add HQ Style
                    game.Data.RegimeObj(regimeListnr).ReplaceHQSprite(game.Data.RegimeObj(c).HQSpriteFileName)
                    game.Data.RegimeObj(regimeListnr).ReplaceHQSprite2(game.Data.RegimeObj(c).HQSpriteFileName2)


                End If

            End If
        Next c

        ' RedimStats runs once after all additions, and only if at least one regime was added.
        If RegimesCreated = True Then
            game.HandyFunctionsObj.RedimStats()
        End If

        ' Runs on every call, not only when a rebel is created, so each rebel's relations keep
        ' following its parent's current ones.
        For c = 1 To game.Data.RegimeCounter
            API_RegimeID = game.Data.RegimeObj(c).id
            WarPercent = Val(game.Data.StringListObj(rebelslot).GetData(0, API_RegimeID, 1))
            If WarPercent = 1 Then

                'check if there is a rebel regime.
                RebelFound = False
                For b = 1 To game.Data.RegimeCounter
                    RegimeID = game.Data.RegimeObj(b).id
                    PeacePercent = Val(game.Data.StringListObj(rebelslot).GetData(0, RegimeID, 1))
                    test = Val(game.Data.StringListObj(rebelslot).GetData(0, RegimeID, 11)) ' link
                    If PeacePercent = 3 AndAlso test = API_RegimeID Then
                        ' Copies the parent's relation row onto the rebel and mirrors each value
                        ' into the other regime's entry for the rebel, keeping relations
                        ' symmetric. i starts at 0, so index 0 is included.
                        For i = 0 To game.Data.RegimeCounter
                            game.Data.RegimeObj(b).RegimeRel(i) = game.Data.RegimeObj(c).RegimeRel(i)
                            game.Data.RegimeObj(i).RegimeRel(b) = game.Data.RegimeObj(b).RegimeRel(i)
                        Next i
                        ' The parent–rebel pair is then forced to 0 both ways. This overrides the
                        ' copied values, including the parent's self-relation that was mirrored
                        ' when i = c.
                        game.Data.RegimeObj(b).RegimeRel(c) = 0
                        game.Data.RegimeObj(c).RegimeRel(b) = 0
                    End If
                Next b

            End If
        Next c


    End Sub

    ''' <summary>
    ''' Acts only on the turn regime. It removes item ids 16–20 and 22 from that regime's SHQ units
    ''' and from the locations of zones it owns in list 123. Units are matched by regime index
    ''' (Turn), while zones are matched by regime id in column 8.
    ''' </summary>
    Public Sub Helper_ClearMaximizationPoints()
        'removes all old max points boosts.
        Dim RegimeID As Int32
        Dim StrSlot As Int32
        Dim UnitHistIndex As Int32
        Dim LocNr As Int32
        Dim i As Int32

        Dim ZoneLocalID As Int32
        Dim LocalRegimeID As Int32


        RegimeID = game.Data.RegimeObj(game.Data.Turn).id

        ' StrSlot serves here as a unit index and is reused afterwards as a string list slot.
        For StrSlot = 0 To game.Data.UnitCounter
            UnitHistIndex = game.Data.UnitObj(StrSlot).Historical
            ' Applies the same PreDef = -1 filter as the unit count in
            ' CheckRebelRegimesArePresentForAll, and additionally requires a historical entry.
            If UnitHistIndex > -1 And game.Data.UnitObj(StrSlot).PreDef = -1 Then
                If game.Data.UnitObj(StrSlot).Regime = game.Data.Turn Then

                    If game.Data.HistoricalUnitObj(UnitHistIndex).Type = tHistUnitType.SHQ Then
                        game.Data.UnitObj(StrSlot).items.list.Remove(16)
                        game.Data.UnitObj(StrSlot).items.list.Remove(17)
                        game.Data.UnitObj(StrSlot).items.list.Remove(18)
                        game.Data.UnitObj(StrSlot).items.list.Remove(19)
                        game.Data.UnitObj(StrSlot).items.list.Remove(20)
                        game.Data.UnitObj(StrSlot).items.list.Remove(22)
                    End If

                End If
            End If
        Next StrSlot

        StrSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

        ' Column 6 holds a location id and column 8 the owning regime id. Rows with location 0,
        ' and ids that GetLocationByID cannot resolve (-1), are skipped.
        For i = 0 To game.Data.StringListObj(StrSlot).Length
            ZoneLocalID = Val(game.Data.StringListObj(StrSlot).Data(i, 6))
            LocalRegimeID = Val(game.Data.StringListObj(StrSlot).Data(i, 8))

            If LocalRegimeID = RegimeID And ZoneLocalID > 0 Then
                LocNr = game.HandyFunctionsObj.GetLocationByID(ZoneLocalID)

                If LocNr > -1 Then
                    If IsNothing(game.Data.LocObj(LocNr).items) = False Then
                        'no selectionlist necessary as deleting non existing id's just goes by without a problem
                        game.Data.LocObj(LocNr).items.list.Remove(16)
                        game.Data.LocObj(LocNr).items.list.Remove(17)
                        game.Data.LocObj(LocNr).items.list.Remove(18)
                        game.Data.LocObj(LocNr).items.list.Remove(19)
                        game.Data.LocObj(LocNr).items.list.Remove(20)
                        game.Data.LocObj(LocNr).items.list.Remove(22)

                    End If
                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' For the turn regime, first makes sure column 12 of list 143 holds the location id of a
    ''' palace zone, then normalises the title rows in list 148 for every other zone it owns. Palace
    ''' selection only happens when column 1 of the regime's row is 1.
    ''' </summary>
    Public Sub ChangeCapitals()
        'Changes capitals sometimes.
        Dim Z As Int32
        Dim Z1 As Int32
        Dim i As Int32
        Dim j As Int32
        Dim c As Int32

        Dim ZL As String = "SE_Data"
        Dim MaxX As Int32
        Dim MaxY As Int32


        MaxX = game.Data.MapObj(0).MapWidth
        MaxY = game.Data.MapObj(0).MapHeight

        Dim FateSlot As Int32
        Dim ZoneRegKeysSlot As Int32
        Dim ZoneSlot As Int32
        Dim TitleSlot As Int32
        Dim RegimeID As Int32
        Dim RegimeNr As Int32


        FateSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        ' Within this method, ZoneRegKeysSlot is list 160 and ZoneSlot is list 143.
        ZoneRegKeysSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(ZL, 160, 0, 0))
        ZoneSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(ZL, 143, 0, 0))

        RegimeID = game.Data.RegimeObj(game.Data.Turn).id
        RegimeNr = Val(game.Data.StringListObj(ZoneSlot).GetData(0, RegimeID, 1))
        Dim IsRebel As Int32 = Val(game.Data.StringListObj(ZoneSlot).GetData(0, RegimeID, 2))
        Dim DecoyPalaceZone As Int32 = Val(game.Data.StringListObj(ZoneSlot).GetData(0, RegimeID, 12))


        Dim bestid As Int32
        Dim subtotal As Int32
        Dim check As Boolean

        bestid = 0

        Dim zonevalue As Int32
        Dim capvalue As Int32
        Dim highestcap As Int32

        Dim a As Int32
        Dim ZoneLocalID As Int32
        Dim ZoneLocalRegime As Int32
        Dim Reb As Int32

        'lets clean, possible old information in string 143
        'we need it to do some cleanup
        If RegimeNr = 1 Then
            ' A stored palace is kept only if its location still maps, through column 6, to a zone
            ' row whose column 8 is this regime. Otherwise bestid is cleared and a new zone is
            ' chosen.
            If DecoyPalaceZone > 0 Then
                bestid = Val(game.Data.StringListObj(FateSlot).GetData(6, DecoyPalaceZone, 0)) 'zone*capital by link 
            End If

            If bestid > 0 Then
                Z = Val(game.Data.StringListObj(FateSlot).GetData(0, bestid, 8)) 'zone*regime
                'if there is a decoy palace for your regime left there, keep it
                If Z <> RegimeID Then
                    bestid = 0
                End If
            End If

            If bestid < 1 Then

                ' Scores each owned zone that has a location as (pop + worker) × city from list
                ' 160, multiplied by 10 when the zone's column 9 equals this regime's column 2.
                ' For example, pop 5, worker 3 and city 2 gives 16, or 160 with the match. A zone
                ' with city 0 scores 0.
                Dim Slist As New SimpleList
                For i = 0 To game.Data.StringListObj(FateSlot).Length
                    Z = Val(game.Data.StringListObj(CInt(FateSlot)).Data(i, 0)) 'zone*id
                    ZoneLocalID = Val(game.Data.StringListObj(CInt(FateSlot)).Data(i, 6)) 'zone*capital by link
                    ZoneLocalRegime = Val(game.Data.StringListObj(CInt(FateSlot)).Data(i, 8)) 'zone*regime
                    Reb = Val(game.Data.StringListObj(CInt(FateSlot)).Data(i, 9)) 'zone* rebel

                    If ZoneLocalRegime = RegimeID And ZoneLocalID > 0 Then
                        subtotal = Val(game.Data.StringListObj(CInt(ZoneRegKeysSlot)).GetData2(0, Z, 1, "pop", 2))
                        subtotal += CInt(Val(game.Data.StringListObj(CInt(ZoneRegKeysSlot)).GetData2(0, Z, 1, "worker", 2)))
                        a = Val(game.Data.StringListObj(CInt(ZoneRegKeysSlot)).GetData2(0, Z, 1, "city", 2))
                        subtotal = subtotal * a
                        If Reb = IsRebel Then
                            subtotal = subtotal * 10
                        End If
                        ' Each entry uses the zone's row index i as its id and the score as its
                        ' weight.
                        Slist.Add(i, subtotal, 0, 0, 0, 0, 0, True, False)
                    End If
                Next i
                ' The entry at Id(0) after ReverseSort is taken as the winner, and its location id
                ' is stored in column 12. If the regime owns no zone with a location, column 12
                ' keeps its previous value.
                If Slist.Counter > -1 Then
                    Slist.ReverseSort()
                    ZoneLocalID = Val(game.Data.StringListObj(CInt(FateSlot)).Data(Slist.Id(0), 6)) 'zone*capital by link
                    game.Data.StringListObj(CInt(ZoneSlot)).SetData(0, RegimeID, 12, ZoneLocalID, False)
                End If

            End If
        End If


        'check if capital zone still exists. if not, find a new zone
        'check if capital zone still is ours
        'strslot, zone*id, item
        TitleSlot = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(ZL, 148, 0, 0))
        ' Column 12 is re-read so that a palace chosen above is honoured. bestid is the zone whose
        ' column 6 is that location, and that zone's titles are left alone below.
        DecoyPalaceZone = Val(game.Data.StringListObj(ZoneSlot).GetData(0, RegimeID, 12))
        bestid = Val(game.Data.StringListObj(FateSlot).GetData(6, DecoyPalaceZone, 0)) 'zone*capital by link

        For i = 0 To game.Data.StringListObj(CInt(FateSlot)).Length
            Z = Val(game.Data.StringListObj(CInt(FateSlot)).Data(CInt(i), 0))  'id
            ZoneLocalRegime = Val(game.Data.StringListObj(CInt(FateSlot)).Data(i, 8)) 'zone*regime

            ' Every other zone of this regime has its titles normalised.
            If ZoneLocalRegime = RegimeID And Z <> bestid Then
                'zone has no palace
                check = False
                capvalue = 0
                highestcap = 0
                ' The forward scan finds titles coded 3241–3247 for this zone. The last such row
                ' wins, supplying capvalue from column 9 and highestcap = a − 3240, which falls in
                ' the range 1–7.
                For j = 0 To game.Data.StringListObj(TitleSlot).Length
                    Z1 = Val(game.Data.StringListObj(TitleSlot).Data(j, 0))
                    If Z1 = Z Then
                        a = Val(game.Data.StringListObj(TitleSlot).Data(j, 1))
                        If a >= 3241 And a <= 3247 Then
                            capvalue = Val(game.Data.StringListObj(TitleSlot).Data(j, 9))
                            check = True
                            highestcap = a - 3240
                        End If
                    End If
                Next j
                ' Runs backwards because RemoveRow shifts the rows after j, and those rows have
                ' already been visited in this direction.
                For j = game.Data.StringListObj(CInt(TitleSlot)).Length To 0 Step -1
                    Z1 = Val(game.Data.StringListObj(CInt(TitleSlot)).Data(j, 0))
                    If Z1 = Z Then 'zoneID in title StrList
                        a = Val(game.Data.StringListObj(CInt(TitleSlot)).Data(j, 1))
                        ' Codes 601–605 are moved into the 3241–3245 band by adding 2640; for
                        ' example, 603 becomes 3243 with zonevalue 3. If the zone already has a
                        ' band title, only the higher rank survives. With highestcap 2 and a =
                        ' 604, the existing row located by capvalue becomes 3244 and row j is
                        ' removed. With a lower or equal zonevalue, row j is simply removed.
                        If a >= 601 And a <= 605 Then
                            zonevalue = a - 600
                            If check = True Then
                                If zonevalue > highestcap Then
                                    'swap the capital
                                    c = Val(game.Data.StringListObj(TitleSlot).Data(j, 9))
                                    game.Data.StringListObj(TitleSlot).SetData(9, capvalue, 1, a + 2640, False)
                                    game.Data.StringListObj(TitleSlot).SetData(9, capvalue, 5, a + 2640, False)
                                    game.Data.StringListObj(TitleSlot).RemoveRow(j)
                                Else
                                    'kill the title
                                    game.Data.StringListObj(TitleSlot).RemoveRow(j)
                                End If
                            Else
                                'swap the capital
                                c = Val(game.Data.StringListObj(TitleSlot).Data(j, 9))
                                ' With no band title present, the row is rewritten in place in
                                ' columns 1 and 5 instead of being removed.
                                game.Data.StringListObj(TitleSlot).Data(j, 1) = (a + 2640).ToString
                                game.Data.StringListObj(TitleSlot).Data(j, 5) = (a + 2640).ToString
                            End If
                        End If
                    End If
                Next j
            End If


        Next i

    End Sub

    ''' <summary>
    ''' Reuses one HelperEconomyData object for every zone row, overwriting its ids on each pass.
    ''' Zones without a valid location change hands by hex share. Zones with a location change hands
    ''' when the turn regime holds the location hex or a pending conquest flag is set.
    ''' </summary>
    Public Sub CheckChangeZoneOwnerShip()
        Dim ZoneLocDef As String = "SE_Data"
        Dim o As Int32

        Dim ZoneLocal As HelperEconomyData
        Dim ZoneLocalMap As Int32

        Dim ZoneScripted As Int32


        Dim MaxX As Int32
        Dim MaxY As Int32
        ZoneLocalMap = 0

        MaxX = game.Data.MapObj(0).MapWidth
        MaxY = game.Data.MapObj(0).MapHeight
        game.ProcessingObj.plogcounter = -1

        ZoneLocal = New HelperEconomyData(game, ZoneLocDef)

        Dim T As Int32
        Dim i As Int32
        Dim j As Int32
        Dim A As Int32
        Dim B As Int32

        Dim c2 As Int32
        Dim ACivil As Int32
        Dim ConquestGainCheck As String

        Dim Conquer As Boolean
        Dim ConquestGainedDuringTurn As Int32

        Dim X As Int32
        Dim Y As Int32
        Dim j1 As Int32
        Dim W As Int32


        For o = 0 To game.Data.StringListObj(ZoneLocal.slotZones).Length
            ' The row supplies zone id (column 0), name (7), location id (6) and owning regime id
            ' (8). A value of -1 marks an owner or location that was absent or could not be
            ' resolved.
            ZoneLocal.zoneId = Val(game.Data.StringListObj(ZoneLocal.slotZones).Data(o, 0))
            ZoneLocal.zoneName = game.Data.StringListObj(ZoneLocal.slotZones).Data(o, 7)
            ZoneLocal.locId = Val(game.Data.StringListObj(ZoneLocal.slotZones).Data(o, 6))
            ZoneLocal.origRegimeId = Val(game.Data.StringListObj(ZoneLocal.slotZones).Data(o, 8))
            ZoneLocal.origRegimeNr = -1
            If ZoneLocal.origRegimeId > 0 Then
                ZoneLocal.origRegimeNr = game.HandyFunctionsObj.GetRegimeByID(ZoneLocal.origRegimeId)
            End If
            ZoneLocal.locNr = -1
            If ZoneLocal.locId > 0 Then
                ZoneLocal.locNr = game.HandyFunctionsObj.GetLocationByID(ZoneLocal.locId)
            End If

            ' The current owner starts out equal to the stored owner, before any transfer.
            ZoneLocal.currentRegimeId = ZoneLocal.origRegimeId
            ZoneLocal.currentRegimeNr = ZoneLocal.origRegimeNr

            If ZoneLocal.locNr = -1 Then ZoneLocal.locId = -1  'Prevents ocean zones or those with invalid locations from being scanned at all.

            ' "conqueredDuringTurn" for this turn regime and zone is a one-shot flag. Any value
            ' above 0 sets Conquer and is reset to 0 at once. In the branch for zones without a
            ' location, Conquer has no effect but the flag is still cleared.
            ConquestGainedDuringTurn = Val(game.Data.StringListObj(ZoneLocal.slotZoneRegKeys).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, ZoneLocal.zoneId, 2, "conqueredDuringTurn", 3))
            Conquer = False
            If ConquestGainedDuringTurn > 0 Then
                Conquer = True
                game.Data.StringListObj(ZoneLocal.slotZoneRegKeys).SetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, ZoneLocal.zoneId, 2, "conqueredDuringTurn", 3, 0, True)
            End If

            'BASIC OWNERSHIP TRANSFER VIA LOCATION - MAIN FUNCTION.
            If ZoneLocal.locId <= 0 Then 'Using zone.

                If ZoneLocal.origRegimeNr <> game.Data.Turn Then 'Not already owned by turn-taking regime.

                    'Steal zone.
                    j = 0 'Zone hexes.
                    ' j counts the zone's hexes and A counts those held by the turn regime,
                    ' scanning 0..MaxX by 0..MaxY inclusive.
                    A = 0 'Regime owned zone hexes.
                    For T = 0 To MaxX
                        For i = 0 To MaxY
                            If ZoneLocal.zones.Value(T, i) = ZoneLocal.zoneId Then
                                j += 1
                                If game.Data.MapObj(ZoneLocalMap).HexObj(T, i).Regime = game.Data.Turn Then A += 1
                            End If
                        Next i
                    Next T

                    ' c2 is the held share as a percentage, rounded when the Double is stored in
                    ' Int32. Two of three hexes gives 66.67, which rounds to 67 and passes the >
                    ' 66 test. One of two gives 50 and does not. A zone with no hexes yields 0.
                    If j > 0 Then c2 = (A * 100) / j Else c2 = 0

                    If c2 > 0 Then

                        If c2 > 66 Then

                            'Transfers ownership of zone (and all it's town locations and their dependent zones through ApplyCityLocationResourceEffects) if conditions met.  Use HexCounter function.
                            ZoneLocal.Input(game.Data.RegimeObj(game.Data.Turn).id)
                            ' Both branches use the same Input, DoZoneEconomy_ChangeZoneOwner,
                            ' Output order with the turn regime, so keep these three calls
                            ' together.
                            DoZoneEconomy_ChangeZoneOwner(ZoneLocal, game.Data.Turn)
                            ZoneLocal.Output(game.Data.RegimeObj(game.Data.Turn).id)

                        End If
                    End If
                End If 'Not turn-taking regime own zone by default.

            ElseIf ZoneLocal.locId > 0 Then

                'No ownership change due to conquest is possible without region location ownership change.
                If game.Data.MapObj(ZoneLocalMap).HexObj(game.Data.LocObj(ZoneLocal.locNr).X, game.Data.LocObj(ZoneLocal.locNr).Y).Regime = ZoneLocal.origRegimeNr And Conquer = False Then Continue For 'Conquer is if it's unrest reduce etc ...

                ' Reached when the location hex is not held by the original owner, or when Conquer
                ' is set. A location hex held by a third regime leaves the zone unchanged unless
                ' Conquer is set. With Conquer set, a zone the turn regime already owns still goes
                ' through the change calls.
                If game.Data.MapObj(ZoneLocalMap).HexObj(game.Data.LocObj(ZoneLocal.locNr).X, game.Data.LocObj(ZoneLocal.locNr).Y).Regime = game.Data.Turn Or Conquer = True Then
                    'No need to check for zone landcrawl, If region owner of zone center location, apply to zone with all locations.
                    'Transfers ownership of zone (and all it's town locations and their dependent zones through ApplyCityLocationResourceEffects) if conditions met.
                    ZoneLocal.Input(game.Data.RegimeObj(game.Data.Turn).id)
                    DoZoneEconomy_ChangeZoneOwner(ZoneLocal, game.Data.Turn)
                    ZoneLocal.Output(game.Data.RegimeObj(game.Data.Turn).id)

                    'Run additional routines to track territory and receive bonuses...
                    If game.Data.Round > 1 Then
                        ' B is the sum of max(0, pop + worker) over the zone rows whose column 8
                        ' is the turn regime's id.
                        ConquestGainCheck = "" 'Flag for conquestgain reward.
                        B = 0
                        For X = 0 To game.Data.StringListObj(ZoneLocal.slotZones).Length
                            ZoneScripted = Val(game.Data.StringListObj(ZoneLocal.slotZones).Data(X, 8)) 'Original Owner
                            If ZoneScripted = game.Data.RegimeObj(game.Data.Turn).id Then  'Get my total current population
                                Y = Val(game.Data.StringListObj(ZoneLocal.slotZones).Data(X, 0))
                                j1 = Val(game.Data.StringListObj(ZoneLocal.slotZoneKeys).GetData2(0, Y, 1, "pop", 2))
                                W = Val(game.Data.StringListObj(ZoneLocal.slotZoneKeys).GetData2(0, Y, 1, "worker", 2))
                                B = B + Math.Max(0, j1 + W)
                            End If
                        Next X

                        ' ConquestGainedDuringTurn is reused to hold "conqFlag" for this regime
                        ' and zone; a value of 1 means this regime was already rewarded for this
                        ' zone.
                        ConquestGainedDuringTurn = Val(game.Data.StringListObj(ZoneLocal.slotZoneRegKeys).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, ZoneLocal.zoneId, 2, "conqFlag", 3))
                        If B > 0 And ZoneLocal.pop + ZoneLocal.worker > 0 And ConquestGainedDuringTurn < 1 Then
                            ' The chance scales with the zone's share of B. Next(0, 2000) returns
                            ' 0–1999, so pop + worker of 10 against a B of 200 gives a threshold
                            ' of 500, which is a 25% chance. Any share of 20% or more always
                            ' succeeds.
                            If RandyNumber.Next(0, 2000) < (10000 * (ZoneLocal.pop + ZoneLocal.worker)) / B Then
                                ConquestGainCheck = "#Fate Pack awarded + 1 Fate Point"
                            End If
                        End If
                        ' The gain is logged on every transfer, with the reward text appended only
                        ' after a successful roll.
                        Helper_ZoneLog(ZoneLocal.zoneId, "Conquest acquired us a new zone: " & ZoneLocal.zoneName & ConquestGainCheck, LogType.TerritoryGain, -1, 0)

                        'Loss of the zone log.
                        If ZoneLocal.origRegimeId <> (game.Data.RegimeObj(game.Data.Turn).id) And ZoneLocal.origRegimeNr > -1 Then
                            ' The previous owner, if one existed and differs from the turn regime,
                            ' receives a matching loss entry.
                            Helper_ZoneLog(ZoneLocal.zoneId, "Enemy conquest lost us a zone: " & ZoneLocal.zoneName & ".", LogType.TerritoryLoss, ZoneLocal.origRegimeNr, 0)
                        End If

                        'YOU CAN ONLY HAVE THIS BONUS ONCE FOR THIS ZONE EVEN IF AT WAR.
                        If game.Data.RegimeObj(game.Data.Turn).AI = False And ConquestGainCheck.Length > 0 And ConquestGainedDuringTurn < 1 Then 'Sanity check against double rewards.
                            ' Only non-AI regimes qualify, and the log text above depended on the
                            ' roll alone. Points are added only when the previous owner's column 1
                            ' in the regimes list is 1 or 2. In that case fateCardPoints rises by
                            ' 4 and fp by 1, and conqFlag is set to 1 so the same zone cannot pay
                            ' out again for this regime.
                            ACivil = Val(game.Data.StringListObj(ZoneLocal.slotRegimes).GetData(0, ZoneLocal.origRegimeId, 1))
                            If ACivil = 1 Or ACivil = 2 Then
                                'Fate point, Mana point max bonus storage.
                                A = Val(game.Data.StringListObj(ZoneLocal.slotRegimeKeys).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "fateCardPoints", 2))
                                A += 4
                                game.Data.StringListObj(ZoneLocal.slotRegimeKeys).SetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "fateCardPoints", 2, A, True)
                                'Spendable current fate.
                                'The current score extra fate point.
                                A = Val(game.Data.StringListObj(ZoneLocal.slotRegimeKeys).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "fp", 2))
                                A += 1
                                game.Data.StringListObj(ZoneLocal.slotRegimeKeys).SetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "fp", 2, A, True)
                                game.Data.StringListObj(ZoneLocal.slotZoneRegKeys).SetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, ZoneLocal.zoneId, 2, "conqFlag", 3, 1, True)

                            End If 'XCivil = 1
                        End If 'Game.Data.RegimeObj(Game.Data.Turn).AI = False
                    End If 'Game.Data.Round > 1
                End If
            End If 'No zone owning location....
        Next o


    End Sub

End Class
