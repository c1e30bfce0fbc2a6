' Builds the per-turn news pages and advisor messages for a human-controlled regime. For each of
' the regime's HQ units, a page is laid out with the IO_ helpers, listing the HQ and its direct
' subordinates with their stored texts, and appended as a row to the news string list. If advice
' is enabled and the regime is still early in the game, the advisor list (emptied at the start) is
' refilled with regime-wide, per-SHQ, per-zone and HQ-goal advice rows. Rows are then dropped by a
' per-id round threshold, duplicate ids are thinned at random to one row, and TempBlockAdvice
' records whether any advice remains.
Partial Public Class EventRelatedClass

''' <summary>
''' Works on game.Data for the regime whose turn it is and returns nothing. Its results are rows in
''' the news and advisor string lists plus the TempBlockAdvice flag. The AI check returns before
''' anything is touched. The later early exits happen after the advisor list has already been
''' emptied.
''' </summary>
Public Sub Helper_Advice()
' AI regimes get neither news nor advice, so everything below assumes a human player at
' game.Data.Turn.
If game.Data.RegimeObj(game.Data.Turn).AI = True Then
    Exit Sub
End If

Dim AIuseaid As Integer
Dim DefaultAdvisorId As Integer
Dim NewsId As Integer
Dim MaxAdvice As Integer
Dim AdviceCount As Integer
Dim NewsValue1 As Integer
Dim NewsValue2 As Integer
Dim NewsValue3 As Integer
Dim i As Integer
Dim k As Integer
Dim tempValue As Integer
Dim tempValue2 As Integer
Dim triggerValue As Integer
Dim Danger As Integer
Dim LowestRelation As Integer
Dim LowestRelationLeader As String
Dim Relation As Integer
Dim LeaderId As Integer

Dim RegName As String
Dim RegimeId As Integer
Dim ThisAid As Integer
Dim ZoneNr As Integer
Dim ShqNr As Integer
Dim AdvisorRow As Integer
Dim AdviceTriggerPopupSLID As Integer
Dim CityInZone As Integer
Dim HQLeaderVar As Integer
Dim tx As String
Dim ty As Integer
Dim zoneid As Integer
Dim AdvisorSLID As Integer
Dim zsSLID As Integer
Dim GovSLID As Integer
Dim ZoneMood1SLID As Integer
Dim ResourceProfileSLID As Integer
Dim RegimeProfileRecentSLID As Integer
Dim AidSLID As Integer
Dim IndustrySLID As Integer
Dim ZoneSLID As Integer
Dim ZoneMood2SLID As Integer
Dim DecisionsSLID As Integer
Dim SponsorsSLID As Integer
Dim BiasListSLID As Integer
Dim DailyEffectSLID As Integer
Dim CheckSLID As Integer
Dim RegimeStatsSLID As Integer
Dim RegimeDataSLID As Integer
Dim HqSLID As Integer
Dim NewsSLID As Integer
Dim UnitTextSLID As Integer
Dim MapWidth As Integer
Dim mapHeight As Integer
Dim HexesPrevious As Integer
Dim HexesNow As Integer
Dim GreenTroops As Integer
Dim RegularTroops As Integer
Dim SeasonedTroops As Integer
Dim VeteranTroops As Integer
Dim RegularMilitia As Integer
Dim SeasonedMilitia As Integer
Dim VeteranMilitia As Integer
Dim AverageMorale As Integer
Dim MilitiaPercentage As Integer
Dim TotalManpower As Integer
Dim Population As Integer
Dim Workers As Integer
Dim Soldiers As Integer
Dim Recruits As Integer
Dim Colonists As Integer
Dim FreeFolk As Integer
Dim ZoneUnrest As Integer
Dim ZoneDanger As Integer
Dim ZoneWorkerHappiness As Integer
Dim ZoneWorkers As Integer
Dim regimeCredits As Integer
Dim soldierMorale As Integer
Dim RecruitLeaderID As Integer
Dim HQInstanceId As Integer
Dim ShadowStrategic As Shadow_Strategic_AI
Dim ShadowEconomic As Shadow_Economic_AI
Dim zoning As Integer
Dim FormationCountTotal As Integer
Dim hq As Integer
Dim HQname As String
Dim hqId As Integer
Dim HQunitId As Integer
Dim ME_list As SimpleList
Dim RegimeIdReal As Integer
Dim ProfileName As String
Dim HexX As Integer
Dim HexY As Integer
Dim GoalFaction As Integer
Dim GoalState As Integer
Dim GoalData As String
Dim StringId1 As Integer
Dim haCount As Integer
Dim ypd As String
Dim AdviceTxt As String
Dim AdviceTitle As String
Dim AdviceRoot As Integer
Dim AdviceLink As Integer
Dim Advice As Boolean
Dim Force As Boolean

' Every CheckStringlistID lookup below uses this library name unless another is written out. The
' number picks the list within it, and GetStringListByID turns the result into an index into
' game.Data.StringListObj.
Dim RegimeName As String = "SE_Data"

' RegimeId is the regime's own id, used for rows keyed by regime id. game.Data.Turn is the regime
' index, which statistics rows and unit Regime fields are compared against.
RegimeId = game.Data.RegimeObj(game.Data.Turn).id

GovSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 123, 0, 0))  'governorships
AidSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 156, 0, 0))  'aids
ZoneMood2SLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 242, 0, 0))  'zoneone
IndustrySLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 169, 0, 0))  'industry
ZoneSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 168, 0, 0))  'zones
DecisionsSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 236, 0, 0))  'decisions
SponsorsSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 238, 0, 0))  'sponsorings
BiasListSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 241, 0, 0))  'bias
ZoneMood1SLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 160, 0, 0))  'zonemood
ResourceProfileSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 273, 0, 0))  'resource rporfile
RegimeProfileRecentSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 143, 0, 0))  'regime profile
CheckSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 148, 0, 0)) 'check sl
DailyEffectSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 144, 0, 0))  'daily effect SL
' The advisor list receives every advice row built below. The trigger list supplies, per advice
' id, the value that gates its round and picks between text variants.
AdvisorSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 502, 0, 0)) 'adviorslist
AdviceTriggerPopupSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 503, 0, 0)) 'advicetrigger
RegimeStatsSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 292, 0, 0)) 'regime statistics per round
zsSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 196, 0, 0)) 'zonesponsor
RegimeDataSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 210, 0, 0)) 'regime credits and morale

HqSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 398, 0, 0))  '398 = hqsl


' Statistics rows are matched on column 1 (regime index), column 2 (statistic name) and column 3
' (round), with the value in column 4. Only the hex count is also read for the previous round, so
' advice 53 can measure growth between the two.
HexesPrevious = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "SizeHex", 3, game.Data.Round - 1, 4))
HexesNow = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "SizeHex", 3, game.Data.Round, 4))
GreenTroops = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Green Troops", 3, game.Data.Round, 4))
RegularTroops = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Regular Troops", 3, game.Data.Round, 4))
SeasonedTroops = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Seasoned Troops", 3, game.Data.Round, 4))
VeteranTroops = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Veteran Troops", 3, game.Data.Round, 4))
RegularMilitia = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Regular Militia", 3, game.Data.Round, 4))
SeasonedMilitia = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Seasoned Militia", 3, game.Data.Round, 4))
VeteranMilitia = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Veteran Militia", 3, game.Data.Round, 4))
AverageMorale = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Average Morale", 3, game.Data.Round, 4))
MilitiaPercentage = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Miltia Percentage", 3, game.Data.Round, 4))
TotalManpower = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Total Manpower", 3, game.Data.Round, 4))
Population = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Population", 3, game.Data.Round, 4))
Workers = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Workers", 3, game.Data.Round, 4))
Soldiers = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Soldiers", 3, game.Data.Round, 4))
Recruits = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Recruits", 3, game.Data.Round, 4))
Colonists = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Colonists", 3, game.Data.Round, 4))
FreeFolk = Val(game.Data.StringListObj(RegimeStatsSLID).GetData3(1, game.Data.Turn, 2, "Free Folk", 3, game.Data.Round, 4))

' Credits and soldier morale come from a list keyed by regime id in column 0 and key name in
' column 1, with the value in column 2. They drive advice 701 and 502.
regimeCredits = Val(game.Data.StringListObj(RegimeDataSLID).GetData2(0, RegimeId, 1, "credits", 2))
soldierMorale = Val(game.Data.StringListObj(RegimeDataSLID).GetData2(0, RegimeId, 1, "soldiersMorale", 2))


MapWidth = game.Data.MapObj(0).MapWidth
mapHeight = game.Data.MapObj(0).MapHeight

'first delete previous advices from furhter
While game.Data.StringListObj(AdvisorSLID).Length > -1
    ' Length is the index of the last row and -1 when empty, so removing the row at Length
    ' repeatedly empties the list from the end. All advice is rebuilt from scratch on every call.
    game.Data.StringListObj(AdvisorSLID).RemoveRow(game.Data.StringListObj(AdvisorSLID).Length)
End While

' ADVICE ALGORYTMES -----------------------------------------------------------
If game.Data.RegimeObj(game.Data.Turn).AI = False Then

    'add a breakdown of each HQ to the news list
    UnitTextSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 293, 0, 0))
    ' The unit list is only used here to seed the news ids.
    Dim unitlist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RegimeName, 211, 0, 0)) 'unitsl

    ' News ids start above the larger of 25000 and the highest value in column 0 of the unit list.
    ' Because NewsId is incremented again before each row is written, the first page gets that
    ' base plus two. With a highest value of 25010, the base is 25011 and the first row is 25012.
    NewsId = Math.Max(25000, game.Data.StringListObj(unitlist).GetHighestValue(0, False)) + 1
    If NewsId < 0 Then
        NewsId = 0
    End If

    ' News rows go to list 79 of the SE_Present library, not to SE_Data.
    NewsSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))  'news

    ' CityInZone keeps the raw CheckStringlistID result rather than a StringListObj index, because
    ' it is handed to CheckKey to read back each finished page.
    CityInZone = CheckStringlistID("SE_IO", 158, 0, 0)

    ' Only live (PreDef = -1) HQ units of the current regime that have a historical record get a
    ' page, and each qualifying HQ yields exactly one news row.
    For ThisAid = 0 To game.Data.UnitCounter
        If game.Data.UnitObj(ThisAid).PreDef = -1 And game.Data.UnitObj(ThisAid).IsHQ = True Then
            If game.Data.UnitObj(ThisAid).Regime = game.Data.Turn And game.Data.UnitObj(ThisAid).Historical > -1 Then

                RecruitLeaderID = game.Data.UnitObj(ThisAid).Historical
                ' HQInstanceId is the ID field of the historical record, passed to the intro and
                ' extro helpers. RecruitLeaderID is only the array index of that record.
                HQInstanceId = game.Data.HistoricalUnitObj(RecruitLeaderID).ID

                ' Each page is laid out on a cleared IO canvas. ty is the running vertical
                ' position in pixels, advanced by the heights the IO_ calls return.
                IO_AddClear()

                RegName = game.Data.UnitObj(ThisAid).Name

                ty = 0
                Force = False

                ' Force marks a strategic HQ. It switches how subordinates are classified, into
                ' militia or regular units instead of regular or auxiliary formations.
                If game.Data.HistoricalUnitObj(RecruitLeaderID).Type = tHistUnitType.SHQ Then
                    Force = True
                End If

                ' Historical variable 1 of the HQ is compared with the same variable on each
                ' subordinate to separate regular formations from auxiliary ones.
                HQLeaderVar = game.Data.HistoricalUnitObj(RecruitLeaderID).GiveHisVarValue(1)

                Dim AdviceTitle_T As String = RegName + " news"
                Dim AdviceTextExtro_T As String = ""

                ' Helper_TextIntro returns the y position to continue from. Twenty pixels of
                ' spacing are added before the greeting.
                ty = Helper_TextIntro(AdviceTitle_T, 6, HQInstanceId, 0)
                ty += 20
                Dim AdviceText_T As String

                AdviceText_T = "Sir,"
                AdviceText_T &= vbNewLine
                AdviceText_T &= vbNewLine
                AdviceText_T &= "Here follows a breakdown of this HQ."
                AdviceText_T &= vbNewLine

                ty += IO_AddTextAndReturnHeight(AdviceText_T, 0, ty, 750, IO_ColNr.Black, IO_FontNr.Regular)

                ME_list = New SimpleList
                ' The HQ itself goes in first with weight 1. The weights double as the category
                ' that selects each entry's label when the page is drawn.
                ME_list.Add(ThisAid, 1, 0, 0, 0, 0, 0, True, False)

                For ThisAid2 As Integer = 0 To game.Data.UnitCounter
                    ' Only direct subordinates are listed: units whose HQ field is this HQ's unit
                    ' index. Subordinate HQs and units without a historical record are left off
                    ' the page.
                    If game.Data.UnitObj(ThisAid2).HQ = ThisAid Then
                        If game.Data.UnitObj(ThisAid2).IsHQ = False Then
                            'add others
                            Dim RecruitLeaderID2 As Integer
                            RecruitLeaderID2 = game.Data.UnitObj(ThisAid2).Historical
                            Dim ME_listweight As Integer = 0
                            If RecruitLeaderID2 > -1 Then
                                ' Under an SHQ, a subordinate whose historical variable 11 is
                                ' above zero is weighted 5 (Militia Unit), otherwise 4 (Regular
                                ' Unit). Under any other HQ, a matching variable 1 gives 2
                                ' (Regular Formation) and a different one gives 3 (Auxilliary
                                ' Formation).
                                If Force = True Then
                                    If game.Data.HistoricalUnitObj(RecruitLeaderID2).GiveHisVarValue(11) > 0 Then
                                        ME_listweight = 5
                                    Else
                                        ME_listweight = 4
                                    End If
                                Else
                                    Dim UnitLeaderVar As Integer = game.Data.HistoricalUnitObj(RecruitLeaderID2).GiveHisVarValue(1)
                                    If UnitLeaderVar = HQLeaderVar Then
                                        ME_listweight = 2
                                    Else
                                        ME_listweight = 3
                                    End If
                                End If
                                ME_list.Add(ThisAid2, ME_listweight, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                Next

                ' The list is sorted before drawing, so the page order is whatever Sort produces
                ' for these weights, not the unit index order used while collecting.
                ME_list.Sort()
                For ThisAid2 As Integer = 0 To ME_list.Counter
                    Dim ThisAidId As Integer = ME_list.Id(ThisAid2)
                    ' Every entry has a historical record here: the HQ was checked before its page
                    ' started, and subordinates without one were never added.
                    Dim RecruitLeaderID2 As Integer = game.Data.UnitObj(ThisAidId).Historical
                    Dim RecruitLeaderInstance As Integer = game.Data.HistoricalUnitObj(RecruitLeaderID2).ID
                    tx = ""
                    ' Concatenates column 3 of every unit-text row whose column 1 equals this
                    ' unit's historical ID and whose column 2 is 1, each followed by a space. Rows
                    ' with any other column 2 value are ignored.
                    For i1 As Integer = 0 To game.Data.StringListObj(UnitTextSLID).Length
                        If CInt(Val(game.Data.StringListObj(UnitTextSLID).Data(i1, 1))) = RecruitLeaderInstance Then
                            If CInt(Val(game.Data.StringListObj(UnitTextSLID).Data(i1, 2))) = 1 Then
                                tx &= game.Data.StringListObj(UnitTextSLID).Data(i1, 3)
                                tx &= " "
                            End If
                        End If
                    Next
                    ' Line breaks are flattened so the collected texts read as a single paragraph
                    ' under the unit name.
                    tx = tx.Replace(vbNewLine, " ")


                    Dim aidUnitName As String = game.Data.UnitObj(ThisAidId).Name
                    Dim unitKindLabel As String = ""
                    ' Weight 1 only ever belongs to the HQ itself, labelled SHQ or OHQ according
                    ' to Force. A weight outside 1 to 5 would leave the label as bare parentheses.
                    If ME_list.Weight(ThisAid2) = 1 And Force = True Then
                        unitKindLabel = "SHQ"
                    End If
                    If ME_list.Weight(ThisAid2) = 1 And Force = False Then
                        unitKindLabel = "OHQ"
                    End If

                    If ME_list.Weight(ThisAid2) = 2 Then
                        unitKindLabel = "Regular Formation"
                    End If
                    If ME_list.Weight(ThisAid2) = 3 Then
                        unitKindLabel = "Auxilliary Formation"
                    End If

                    If ME_list.Weight(ThisAid2) = 4 Then
                        unitKindLabel = "Regular Unit"
                    End If
                    If ME_list.Weight(ThisAid2) = 5 Then
                        unitKindLabel = "Militia Unit"
                    End If
                    unitKindLabel = "(" + unitKindLabel + ")"

                    ' The name's drawn width is returned so the grey label can start two pixels
                    ' before the name ends, on the same line. Only the label's height is added to
                    ' ty.
                    Dim txtLength As Integer = IO_AddTextAndReturnWidth(aidUnitName, 0, ty, 750, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
                    ty += IO_AddTextAndReturnHeight(unitKindLabel, txtLength - 2, ty, 300, IO_ColNr.GrayDark, IO_FontNr.RegularBigger)
                    ty += 4
                    ty += IO_AddTextAndReturnHeight(tx, 0, ty, 750, IO_ColNr.Black, IO_FontNr.Regular)
                    ty += 20

                Next

                ty += 10

                AdviceTitle_T = RegName + " news"
                ' The extro is drawn at a fixed 500-pixel width and its height is not added to ty,
                ' so anything drawn after it would start at the same y.
                AdviceTextExtro_T = Helper_TextExtro(6, HQInstanceId)

                IO_AddText(AdviceTextExtro_T, 0, ty, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                ' Incremented before use, so consecutive pages get consecutive ids.
                NewsId += 1

                NewsValue1 = 2
                NewsValue2 = 73
                NewsValue3 = 20
                IO_AddStamp(1, -35, -35)

                ' The text stored in the news row is read from the FINALTEXT key of the SE_IO list
                ' after layout, with a 35 by 35 layout element put in front of it.
                tx = CheckKey(CityInZone, "FINALTEXT", 0, 0)
                tx = "[element][type]layout[/type][w]35[/w][h]35[/h][/element]" & tx

                Dim tempval As String
                tempval = NewsId.ToString

                ' Columns written: the news id, the constant 3, NewsValue2, NewsValue3, the title,
                ' 0, 0, -1, the page text and 0, with every remaining column empty.
                game.Data.StringListObj(NewsSLID).AddRowWithData(tempval, "3", NewsValue2.ToString, NewsValue3.ToString, AdviceTitle_T, _
                                                                      "0", "0", "-1", tx, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
        End If
    Next
End If

' News pages are produced whatever this setting is; only advisor messages depend on it. When it is
' off, the advisor list stays emptied and TempBlockAdvice keeps its previous value.
If game.EditObj.showAdvice = False Then
    Exit Sub
End If

'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
'ADVICELESS check:
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
Dim countdecision As Integer = 0
' Counts the governorship rows whose column 8 holds this regime's id.
For k = 0 To game.Data.StringListObj(GovSLID).Length
    tempValue = Val(game.Data.StringListObj(GovSLID).Data(k, 8))
    If tempValue = RegimeId Then
        countdecision += 1
    End If
Next

' Advice stops for good once the regime has nine or more such rows, or once round 70 is reached.
' In both cases the advisor list was already emptied above and TempBlockAdvice is left unchanged.
If countdecision >= 9 Then
    Exit Sub
End If
If game.Data.Round >= 70 Then
    Exit Sub
End If

' The character found with 8 and no further key is the fallback speaker whenever an SHQ or zone
' character lookup returns a value below 1.
DefaultAdvisorId = Helper_GetCharacterId(RegimeId, 8, 0, 0, -1)
' MaxAdvice bounds the candidate advice ids tried in each loop. Only the ids that have a matching
' If block below ever produce text.
MaxAdvice = 999
AdviceCount = 0
' Advice is never set to True in this method, so every "Danger = 1 Or Advice = True" test below
' comes down to Danger = 1.
Advice = False

' The strategic shadow AI gathers SHQ groups, stages and OOB first and is then passed to the
' economic one. Per-SHQ zone lists, population and item figures can then be queried for this human
' regime.
ShadowStrategic = New Shadow_Strategic_AI(game.DC2AIObj)
ShadowStrategic.GetSHQgroupsAndStagesAndOobAndSHQchanges()
ShadowEconomic = New Shadow_Economic_AI(game.DC2AIObj, ShadowStrategic)


zoning = -1
' One pass over own live units with a historical record. OHQ-type records are counted as
' formations for advice 55, and the first unit whose SupplyIn is below 66% of SupplyInReq is kept
' for advice 501. For example, SupplyInReq 100 with SupplyIn 65 qualifies because 65 < 66.
For ThisAid = 0 To game.Data.UnitCounter
    If game.Data.UnitObj(ThisAid).PreDef = -1 And game.Data.UnitObj(ThisAid).Regime = game.Data.Turn Then
        If game.Data.UnitObj(ThisAid).Historical > -1 Then
            If game.Data.HistoricalUnitObj(game.Data.UnitObj(ThisAid).Historical).Type = tHistUnitType.OHQ Then
                FormationCountTotal += 1
            End If

            ' Only the first qualifying unit is kept, and zoning stays -1 when none is found.
            If zoning = -1 Then
                If game.Data.UnitObj(ThisAid).SupplyIn < (game.Data.UnitObj(ThisAid).SupplyInReq * 0.66) Then
                    zoning = ThisAid
                End If
            End If
        End If
    End If
Next

' Starting at 100 means a leader is recorded only when some relation is strictly below 100.
' Otherwise the name stays empty, but advice 702 cannot fire then anyway because it needs a value
' below 60.
LowestRelation = 100
LowestRelationLeader = ""

' Scans this regime's zone-sponsor rows whose column 6 lies in 1 to 11, excluding 8. Column 20 is
' the relation and column 0 the leader id. Because the comparison is strict, a tie keeps the first
' leader found.
For ThisAid = 0 To game.Data.StringListObj(zsSLID).Length
    If CInt(Val(game.Data.StringListObj(zsSLID).Data(ThisAid, 5))) = RegimeId Then
        If CInt(Val(game.Data.StringListObj(zsSLID).Data(ThisAid, 6))) > 0 Then
            If CInt(Val(game.Data.StringListObj(zsSLID).Data(ThisAid, 6))) <= 11 Then
                If CInt(Val(game.Data.StringListObj(zsSLID).Data(ThisAid, 6))) <> 8 Then
                    LeaderId = Val(game.Data.StringListObj(zsSLID).Data(ThisAid, 0))
                    Relation = Val(game.Data.StringListObj(zsSLID).Data(ThisAid, 20))
                    If Relation < LowestRelation Then
                        LowestRelation = Relation
                        LowestRelationLeader = GetLeaderName(LeaderId, True)
                    End If
                End If
            End If
        End If
    End If
Next


' All regime-wide advice is spoken by the default advisor.
AIuseaid = DefaultAdvisorId
' Each id from 1 to MaxAdvice is tried with Danger cleared and empty text. Within a block, the
' main condition sets Danger and the round gates after it can only clear it, so the order of
' checks inside each block matters.
For ThisAid = 1 To MaxAdvice 'max advices
    Danger = 0

    AdviceTxt = ""
    AdviceTitle = ""
    AdviceRoot = 0
    AdviceLink = 0


    '54) tell player welcome
    If ThisAid = 54 Then
        ' The welcome appears only in round 1.
        If game.Data.Round = 1 Then
            Danger = 1
        End If
        If Danger = 1 Or Advice = True Then
            AdviceTitle = "Welcome in Command!"
            AdviceTxt += "Congratulations on your new position, sir! "
            AdviceTxt += "Take your time to learn the ropes. Don't forget to check the {x}Decision Tab in the top of the screen. "
            AdviceTxt += "Move some Units out and don't worry too much. Press the {x}End Turn Button once you have made some moves."

        End If
    End If

    '51) tell player to expand
    If ThisAid = 51 Then
        ' Fires when fewer than 25 hexes are held, from round 2 on.
        If HexesNow < 25 Then
            Danger = 1
        End If
        If game.Data.Round < 2 Then
            Danger = 0
        End If
        If Danger = 1 Or Advice = True Then
            AdviceTitle = "Goal: Expansion"
            AdviceTxt += "At start of turn we controlled " + HexesNow.ToString + " Hexes. "
            AdviceTxt += "If possible we need to expand this by moving our Units into the terrain of Regimes that we are at War with or with whom we have an {x}Unclear relation."
            AdviceTxt += "If this is not possible you might want to consider {x}Declaring War."
            ' AdviceRoot and AdviceLink travel as columns 2 and 3 of the advisor row. Advice that
            ' sets neither writes 0 for both.
            AdviceRoot = 451
        End If
    End If

    '501) tell player about a unit with low supply
    If ThisAid = 501 Then
        ' Starts armed and is disarmed when no low-supply unit was found, or in round 1. That
        ' keeps the unit lookup below from using zoning = -1.
        Danger = 1
        If zoning = -1 Then
            Danger = 0
        End If
        If game.Data.Round < 2 Then
            Danger = 0
        End If

        If Danger = 1 Or Advice = True Then
            AdviceTitle = "Problem: Unit with Low Supply"
            AdviceTxt += "One or more Units have Supply problems. Among them '" + game.Data.UnitObj(zoning).Name + ". "
            ' Column 1 of this id's trigger row picks the text. Below 1 gives the basic logistics
            ' hint; otherwise one of three construction hints is chosen at random. Next(0, 100)
            ' returns 0 to 99, so 0 to 33 (34 values) gives the supply base text, and 34 to 66 and
            ' 67 to 99 (33 values each) give the other two.
            triggerValue = Val(game.Data.StringListObj(AdviceTriggerPopupSLID).GetData(0, ThisAid, 1))
            If triggerValue < 1 Then
                AdviceTxt += "You should check the {x}Logistical Points in your Logistical Network and/or move the Unit back closer to a Road with Supply."
            Else
                tempValue = DrawMod.RandyNumber.Next(0, 100)
                If tempValue <= 33 Then
                    AdviceTxt += "Constructing a Supply Base on the road between your Truck/Rail Station and your Unit can help extend the range of the {x}Logistical Source."
                Else
                    If tempValue <= 66 Then
                        AdviceTxt += "Constructing a Truck Station in your City (or nationalizing the Private Transport Hub) can give you more {x}Logistical Points."
                    Else
                        AdviceTxt += "Constructing a Rail Station and building Railroads is maybe expensive but could help your {x}Logistical Points bridge very large distances."
                    End If
                End If
            End If
            AdviceRoot = 454
            AdviceLink = 455
        End If
    End If

    '701) tell player low credits
    If ThisAid = 701 Then
        ' Credits below 250, from round 3 on.
        If regimeCredits < 250 Then
            Danger = 1
        End If
        If game.Data.Round < 3 Then
            Danger = 0
        End If
        If Danger = 1 Or Advice = True Then
            AdviceTitle = "Problem: Low Treasury Level"
            AdviceTxt += "To get more Credits you could sell some {x}Items to the {x}Traders through the 'Trade' Order in the rightside window. "
        End If
    End If

    '502) tell player to increase soldier salry
    If ThisAid = 502 Then
        ' Soldier morale below 62, from round 6 on.
        If soldierMorale < 62 Then
            Danger = 1
        End If
        If game.Data.Round < 6 Then
            Danger = 0
        End If
        If Danger = 1 Or Advice = True Then
            AdviceTitle = "Problem: Soldier Morale"
            AdviceTxt += "To increase the Morale of your Soldiers you might want to increase their Salary. "
            AdviceTxt += "You can do this by calling your Secretary and requesting a 'Salaries' Decision."
        End If
    End If

    '702) tell player to consider to increase leader salary
    If ThisAid = 702 Then
        ' Uses the lowest leader relation found above, from round 9 on.
        If LowestRelation < 60 Then
            Danger = 1
        End If
        If game.Data.Round < 9 Then
            Danger = 0
        End If
        If Danger = 1 Or Advice = True Then
            AdviceTitle = "Problem: Low Leader Relation"
            AdviceTxt += "Your relation with " + LowestRelationLeader + " has dropped to " + LowestRelation.ToString + " points. You might want to increase his Salary. "
            AdviceTxt += "You can do this by calling your Secretary and requesting a 'Salaries' Decision."
        End If
    End If

    '53) tell player compliment
    If ThisAid = 53 Then
        ' Needs more than ten new hexes since the previous round's statistics, from round 3 on.
        ' Going from 20 to 31 fires and reports 11 more; going from 20 to 30 does not.
        If HexesPrevious + 10 < HexesNow Then
            Danger = 1
        End If
        If game.Data.Round < 3 Then
            Danger = 0
        End If
        If Danger = 1 Or Advice = True Then
            tempValue = HexesNow - HexesPrevious
            AdviceTitle = "Compliment: We are expanding!"
            AdviceTxt += "At start of turn we controlled " + HexesNow.ToString + " Hexes. That is " + tempValue.ToString + " more than previous turn. "
            AdviceTxt += "That is a good start. But just a start. Remember our final goal is to conquer the whole Planet."
        End If
    End If

    '52) tell player to expand with regulars
    If ThisAid = 52 Then
        ' Fires only when there are no green, regular, seasoned or veteran troops but some
        ' militia, at least 1000 recruits and the round is 2 or later. Each later condition can
        ' only clear Danger.
        If GreenTroops + RegularTroops + SeasonedTroops + VeteranTroops < 1 Then
            Danger = 1
        End If
        If Recruits < 1000 Then
            Danger = 0
        End If
        If game.Data.Round < 2 Then
            Danger = 0
        End If
        If RegularMilitia + SeasonedMilitia + VeteranMilitia < 1 Then
            Danger = 0
        End If

        If Danger = 1 Or Advice = True Then
            AdviceTitle = "Goal: Regular Troops"
            AdviceTxt += "At start of turn we had " + (RegularMilitia + SeasonedMilitia + VeteranMilitia).ToString + " {x}Militia Troops, but no {x}Regular Troops. "
            AdviceTxt += "It would be a good idea to use our " + Recruits.ToString + " Recruits at SHQ level to raise some Regular Troops {x}Formations."
            AdviceRoot = 452
        End If
    End If

    '55) tell player to raise multi-unit formations
    If ThisAid = 55 Then
        ' The reverse situation of 52: some regular troops exist, at least 1000 recruits, round 8
        ' or later, and no OHQ formation counted above.
        Danger = 1
        If GreenTroops + RegularTroops + SeasonedTroops + VeteranTroops < 1 Then
            Danger = 0
        End If
        If Recruits < 1000 Then
            Danger = 0
        End If
        If game.Data.Round < 8 Then
            Danger = 0
        End If
        If FormationCountTotal > 0 Then
            Danger = 0
        End If
        If Danger = 1 Or Advice = True Then
            AdviceTitle = "Goal: Multi-Unit Formation"
            AdviceTxt += "You have raised some {x}Regular Troops. But not yet any multi-unit {x}Formations. You can raise these through the 'Raise Formation' order. "
            AdviceTxt += "Just flag the 'With HQs' flag to select them. They'll come with their own OHQ that you can assign a Commander to."
            AdviceRoot = 452
        End If
    End If

    ' Ids without a matching block leave the text empty and add no row. Advisor row columns are
    ' the advice id, the speaking character, root, link, text and title, then empty fields.
    If AdviceTxt.Length > 1 Then


        game.Data.StringListObj(AdvisorSLID).AddRowWithData(ThisAid.ToString, AIuseaid.ToString, AdviceRoot.ToString, AdviceLink.ToString, AdviceTxt, AdviceTitle, "", "", "", "", "", _
                                                            "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
    End If
Next

'start of per SHQ advice
For ShqNr = 0 To ShadowStrategic.ShqList.Counter
    ' ShadowEconomic is set to Nothing at the end of every SHQ iteration, so from the second SHQ
    ' on a fresh instance is built here. It is then scoped to SHQ ShqNr in this order: SHQ groups,
    ' SHQ area, then the key variables for a human player, before its zone list and item figures
    ' are read.
    If IsNothing(ShadowEconomic) Then
        ShadowEconomic = New Shadow_Economic_AI(game.DC2AIObj, ShadowStrategic)
    End If
    ShadowEconomic.GetSHQgroupsAndStages()
    ShadowEconomic.ConfigureSHQarea(ShqNr)
    ShadowEconomic.SetKeyEconomicAIVariables("human", ShqNr)
    ' ShqList ids are historical-unit IDs. HQunitId is the historical index and hqId the map unit
    ' carrying it, whose name appears in the texts.
    HQunitId = game.HandyFunctionsObj.GetHistoricalUnitByID(ShadowStrategic.ShqList.Id(ShqNr))
    hqId = game.HandyFunctionsObj.GetUnitByHistorical(HQunitId)
    HQname = game.Data.UnitObj(hqId).Name

    ' The SHQ's own speaker is the character found with 4 and the SHQ's historical ID. A result
    ' below 1 falls back to the default advisor.
    AIuseaid = Helper_GetCharacterId(RegimeId, 4, game.Data.HistoricalUnitObj(game.Data.UnitObj(hqId).Historical).ID, 0, -1)
    If AIuseaid < 1 Then
        AIuseaid = DefaultAdvisorId
    End If

    ' SHQ advice is skipped entirely for an SHQ with no zones or with a current population below
    ' 100.
    If ShadowEconomic.zoneList.Counter > -1 And ShadowEconomic.VAR_CurrentPop >= 100 Then

        ' For every candidate id the zone checks run first, and the SHQ-level checks only run when
        ' no zone triggered. So one id yields at most one row per SHQ.
        For ThisAid = 1 To MaxAdvice
            Danger = 0
            AdviceTxt = ""
            AdviceTitle = ""
            AdviceRoot = 0
            AdviceLink = 0

            ' Zones are tried in list order, and the first zone that triggers ends the scan, so
            ' each zone advice names only one zone per SHQ.
            For ZoneNr = 0 To ShadowEconomic.zoneList.Counter
                Danger = 0
                AdviceTxt = ""
                AdviceTitle = ""
                AdviceRoot = 0
                AdviceLink = 0

                zoneid = ShadowEconomic.zoneList.Id(ZoneNr)
                ' Zone mood values are looked up by zone id in column 0 and key name in column 1,
                ' with the value in column 2.
                ZoneUnrest = Val(game.Data.StringListObj(ZoneMood1SLID).GetData2(0, zoneid, 1, "Unrest", 2))
                ZoneDanger = Val(game.Data.StringListObj(ZoneMood1SLID).GetData2(0, zoneid, 1, "Danger", 2))
                ZoneWorkerHappiness = Val(game.Data.StringListObj(ZoneMood1SLID).GetData2(0, zoneid, 1, "WorkerHapiness", 2))
                ZoneWorkers = Val(game.Data.StringListObj(ZoneMood1SLID).GetData2(0, zoneid, 1, "Worker", 2))


                ' Column 7 of the zone's governorship row is the text inserted as the zone's name
                ' in the advice.
                ypd = game.Data.StringListObj(GovSLID).GetData(0, zoneid, 7)
                ' Zone advice is spoken by the character found with 10 and the zone id, or by the
                ' default advisor.
                AIuseaid = Helper_GetCharacterId(RegimeId, 10, zoneid, 0, -1)

                If AIuseaid < 1 Then
                    AIuseaid = DefaultAdvisorId
                End If

                'zonemood start
                If ThisAid = 306 Then
                    ' Worker happiness below 80, from round 8 on, and only in zones with at least
                    ' 10 workers.
                    If ZoneWorkerHappiness < 80 Then
                        Danger = 1
                    End If
                    If game.Data.Round < 8 Then
                        Danger = 0
                    End If
                    If ZoneWorkers < 10 Then
                        Danger = 0
                    End If

                    If Danger = 1 Or Advice = True Then
                        AdviceTitle = "Advice: Increase Worker Happiness"
                        AdviceTxt += "Worker Happiness in " + ypd + " is at " + ZoneWorkerHappiness.ToString + " points. "
                        AdviceTxt += "You could increase it by increasing their salary. To do this you need to adjust the Zone Orders for the Zone. "
                        AdviceRoot = 456
                    End If
                End If

                If ThisAid = 307 Then
                    ' Unrest above 3, from round 8 on.
                    If ZoneUnrest > 3 Then
                        Danger = 1
                    End If
                    If game.Data.Round < 8 Then
                        Danger = 0
                    End If

                    If Danger = 1 Or Advice = True Then
                        AdviceTitle = "Advice: Reduce Unrest"
                        AdviceTxt += "Unrest in " + ypd + " is at " + ZoneUnrest.ToString + " points. "
                        AdviceTxt += "You could help decrease it by moving more Units into the {x}City of the Zone. "
                    End If
                End If

                If ThisAid = 308 Then
                    ' Unlike the others, this is gated to the start of the game: any Danger above
                    ' 0 counts, but only while Round is at most 1.
                    If ZoneDanger > 0 Then
                        Danger = 1
                    End If
                    If game.Data.Round > 1 Then
                        Danger = 0
                    End If

                    If Danger = 1 Or Advice = True Then
                        AdviceTitle = "Advice: Danger in Zone"
                        AdviceTxt += "{x}Danger in " + ypd + " is at " + ZoneDanger.ToString + " points. "
                        AdviceTxt += "This early in the game this probably means enemy Hexes/Units are too close to the {x}City. Try to conquer all Hexes close to your City. "
                        AdviceRoot = 451
                    End If
                End If


                ' Leaving the loop here keeps this zone's text and its speaker for the row written
                ' below.
                If Danger = 1 Then
                    Exit For
                End If
            Next

            ' No zone fired for this id. The SHQ's character is restored as speaker and the fields
            ' are cleared; without that, the last zone's character would voice SHQ advice.
            If Danger = 0 Then
                'zonemood end


                AIuseaid = Helper_GetCharacterId(RegimeId, 4, game.Data.HistoricalUnitObj(game.Data.UnitObj(hqId).Historical).ID, 0, -1)
                If AIuseaid < 1 Then
                    AIuseaid = DefaultAdvisorId
                End If

                Danger = 0
                AdviceTxt = ""
                AdviceTitle = ""
                AdviceRoot = 0
                AdviceLink = 0



                If ThisAid = 301 Then
                    ' These read the per-SHQ figures gathered by the shadow economic AI, indexed
                    ' by the item that the advice text names.
                    tempValue = ShadowEconomic.itemProductionPublic(2)
                    ' No public production of this item, from round 3 on.
                    If tempValue <= 0 Then
                        Danger = 1
                    End If
                    If game.Data.Round < 3 Then
                        Danger = 0
                    End If

                    If Danger = 1 Or Advice = True Then
                        AdviceTitle = "Advice: Metal Production"
                        AdviceTxt += "Metal is a key {x}Resource that you'll need for almost all {x}Production and {x}Construction. "
                        AdviceTxt += "The Zones of " + HQname + " do not have a {x}Public Asset yet that is producing Metal. "
                        AdviceTxt += "We could construct a Metal Mine if we have found Metal Deposits. Or if no Metal Deposits found we could construct {x}Recycling Asset on a Hex with Scavenge Points."
                        AdviceRoot = 450
                        AdviceLink = 449
                    End If
                End If

                If ThisAid = 304 Then
                    tempValue = ShadowEconomic.itemQty(10)
                    ' A stock of 120 or less counts as low, from round 4 on: 121 stays quiet and
                    ' 120 fires.
                    If tempValue <= 120 Then
                        Danger = 1
                    End If
                    If game.Data.Round < 4 Then
                        Danger = 0
                    End If

                    If Danger = 1 Or Advice = True Then
                        AdviceTitle = "Advice: Producing Ammo"
                        AdviceTxt += "We have relatively Low Ammunitions stored at " + HQname + ". "
                        AdviceTxt += "You can Produce more Ammo buy using the 'Workshop' Order in the rightside window. Keep in mind most Troops require Ammo to be delivered to keep fighting well. "
                    End If
                End If

                If ThisAid = 305 Then
                    tempValue = ShadowEconomic.itemQty(13)
                    If tempValue <= 0 Then
                        Danger = 1
                    End If
                    If game.Data.Round < 4 Then
                        Danger = 0
                    End If
                    ' A positive need with nothing in stock re-arms Danger after the round gate.
                    ' In that case the advice appears even before round 4 and adds the sentence
                    ' about a delayed construction.
                    If ShadowEconomic.itemNeed(13) > 0 And tempValue <= 0 Then
                        Danger = 1
                    End If

                    If Danger = 1 Or Advice = True Then
                        AdviceTitle = "Advice: No Machines"
                        AdviceTxt += "We have no Machines stored at " + HQname + ". "
                        If ShadowEconomic.itemNeed(13) > 0 And tempValue <= 0 Then
                            AdviceTxt += "I think this is causing the delay of the construction of an Asset. "
                        End If
                        AdviceTxt += "You can artisanally Produce more Machines buy using the 'Workshop' Order in the rightside window, or you could buy them from {x}Traders. "
                    End If
                End If

                If ThisAid = 303 Then
                    ' Same test as 301 with a later gate, so from round 7 on both 301 and 303 are
                    ' added for an SHQ still lacking that production.
                    tempValue = ShadowEconomic.itemProductionPublic(2)
                    If tempValue <= 0 Then
                        Danger = 1
                    End If
                    If game.Data.Round < 7 Then
                        Danger = 0
                    End If


                    If Danger = 1 Or Advice = True Then
                        AdviceTitle = "Advice: Metal Production"
                        AdviceTxt += "The Zones of " + HQname + " still don't have a {x}Public Asset that produces Metal. "
                        AdviceTxt += "If you did not find any Ruins or Metal Deposits you could consider Nationalizing a Scavenging {x}Private Asset. This will turn it into a {x}Recycling Asset."
                        AdviceRoot = 453
                    End If
                End If

                If ThisAid = 302 Then
                    tempValue = ShadowEconomic.itemProductionPublic(8)
                    tempValue2 = ShadowEconomic.itemProductionPublic(2)
                    ' Needs no public production of this item after round 8. It is suppressed
                    ' while the item tested by 301 has no public production, so it can only show
                    ' once that one is produced.
                    If tempValue <= 0 And game.Data.Round > 8 Then
                        Danger = 1
                    End If
                    If tempValue2 < 1 Then
                        Danger = 0
                    End If
                    If game.Data.Round < 4 Then
                        Danger = 0
                    End If

                    If Danger = 1 Or Advice = True Then
                        AdviceTitle = "Advice: IP Production"
                        AdviceTxt += "Industrial Points (IP) are a key Resource that you'll need for almost all production and construction. "
                        AdviceTxt += "The Zones of " + HQname + " do not have a {x}Public Asset yet that is producing IP. "
                        AdviceTxt += "It would be wise to increase our IP production. We could do that by constructing an {x}Industry Asset."
                        AdviceRoot = 450
                    End If
                End If

            End If
            ' Writes at most one row per id for this SHQ. Several SHQs can therefore yield rows
            ' with the same id, which the duplicate pass at the end reduces to one.
            If AdviceTxt.Length > 1 Then
                game.Data.StringListObj(AdvisorSLID).AddRowWithData(ThisAid.ToString, AIuseaid.ToString, AdviceRoot.ToString, AdviceLink.ToString, AdviceTxt, AdviceTitle, "", "", "", "", "", _
                                                                "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

        Next

    End If
    ' Discarded after each SHQ so the next iteration starts from a new instance.
    ShadowEconomic = Nothing

Next

' HQ-goal advice is spoken by the default advisor.
AIuseaid = DefaultAdvisorId

' Each goal row holds: column 0 the regime id, 1 the goal type, 2 and 3 a hex (type 91 reads
' column 2 as a regime id instead), 8 the faction the promise was made to (-1 for the population),
' 9 the goal state and 12 the profile name.
For i = 0 To game.Data.StringListObj(HqSLID).Length
    RegimeIdReal = Val(game.Data.StringListObj(HqSLID).Data(i, 0))
    hq = Val(game.Data.StringListObj(HqSLID).Data(i, 1))
    ProfileName = game.Data.StringListObj(HqSLID).Data(i, 12)
    HexX = Val(game.Data.StringListObj(HqSLID).Data(i, 2))
    HexY = Val(game.Data.StringListObj(HqSLID).Data(i, 3))
    GoalFaction = Val(game.Data.StringListObj(HqSLID).Data(i, 8))
    GoalState = Val(game.Data.StringListObj(HqSLID).Data(i, 9))
    GoalData = game.Data.StringListObj(HqSLID).Data(i, 12)


    ' Only this regime's goals whose state is 0 produce advice.
    If RegimeIdReal = RegimeId And GoalState = 0 Then

        StringId1 = 0

        AdviceTxt = ""
        AdviceTitle = ""
        AdviceRoot = 0
        AdviceLink = 0


        ' The opening sentence is written for every such goal, but a row is only added when the
        ' goal type below sets StringId1.
        If GoalFaction = -1 Then
            AdviceTxt += "Remember you made a promise to your subjects to do this. "
        Else
            AdviceTxt += "Remember you promised one of your Factions to do this. "
        End If


        ' Each handled goal type sets StringId1. It becomes the advice id in column 0 and the key
        ' for both the round trigger and the text choice.
        If hq = 1 Then 'increase profile
            StringId1 = 56
            AdviceTitle = "Goal: Increase " + ProfileName + " Profile"
            AdviceTxt += "Pay attention to Decisions. Often they'll impact your Profile. Choose the Decision that "
            AdviceTxt += "improves the right Profile to reach your goal."
        End If

        If hq = 2 Then 'conquer hex
            StringId1 = 57
            AdviceTitle = "Goal: Conquer City at Hex " + HexX.ToString + "," + HexY.ToString
            AdviceTxt += "Get your forces towards the border of the Regime that this City belongs to. "
            AdviceTxt += "If you have not done so yet, you should consider {x}Declaring War. After that attack their Units and advance on the City. "
        End If

        If hq = 3 Then 'hold hex
            StringId1 = 83
            AdviceTitle = "Goal: Hold at Hex " + HexX.ToString + "," + HexY.ToString
            AdviceTxt += "Make sure you have this Hex in supply. Any Road getting close to it? "
            AdviceTxt += "Also make sure you have enough Units on or near it to deter any hostiles to take it from you. "
        End If

        If hq = 11 Then 'get soldiers
            StringId1 = 58
            AdviceTitle = "Goal: Get more Soldiers"
            AdviceTxt += "Call you Zone Governors to discuss their Zone Orders and increase Recruitment of Recruits. "
            AdviceTxt += "Use the Raise Formation Order (simpelest if clicked the same Hex as your SHQ) to use those Recruits to raise on-map Units. "
        End If

        If hq = 12 Then 'get workers
            StringId1 = 59
            AdviceTitle = "Goal: Get more Workers"
            AdviceTxt += "Easiest way is to launch more construction projects by using the Construction Order. "
            AdviceTxt += "However you can also call your Governor to discuss Zone Orders and hire Workers upto a specified amount. "
        End If

        If hq = 21 Then 'get security assets
            StringId1 = 60
            AdviceTitle = "Goal: More Zone Security Points"
            ' As in advice 501, a trigger value below 1 selects the first wording and any other
            ' value selects the alternative.
            triggerValue = Val(game.Data.StringListObj(AdviceTriggerPopupSLID).GetData(0, StringId1, 1))
            If triggerValue < 1 Then
                AdviceTxt += "You should build the Barracks Asset using the Construct Order. However if you have not "
                AdviceTxt += "researched it yet, you'll first need to get an Economic Council to discover and research it."
            Else
                AdviceTxt += "You could wait for your Private Economy to construct an Asset like a Police Station, that produces Security Points, but since you "
                AdviceTxt += "cannot force this it might take some time for it to get constructed."
            End If
        End If

        If hq = 22 Then 'get health assets
            StringId1 = 61
            AdviceTitle = "Goal: More Zone Health Points"
            triggerValue = Val(game.Data.StringListObj(AdviceTriggerPopupSLID).GetData(0, StringId1, 1))
            If triggerValue < 1 Then
                AdviceTxt += "You should build the Hospital Asset using the Construct Order. However if you have not "
                AdviceTxt += "researched it yet, you'll first need to get an Economic Council to discover and research it."
            Else
                AdviceTxt += "You could wait for your Private Economy to construct an Asset like Sewers, that produces Health Points, but since you "
                AdviceTxt += "cannot force this it might take some time for it to get constructed."
            End If
        End If

        If hq = 23 Then 'get entertainment assets
            StringId1 = 62
            AdviceTitle = "Goal: More Zone Entertainment Points"
            triggerValue = Val(game.Data.StringListObj(AdviceTriggerPopupSLID).GetData(0, StringId1, 1))
            If triggerValue < 1 Then
                AdviceTxt += "You should build the Vidcom Station Asset using the Construct Order. However if you have not "
                AdviceTxt += "researched it yet, you'll first need to get an Economic Council to discover and research it."
            Else
                AdviceTxt += "You could wait for your Private Economy to construct an Asset like a Brothel or an Arena, that produces Entertainment Points, but since you "
                AdviceTxt += "cannot force this it might take some time for it to get constructed."
            End If
        End If

        If hq = 24 Then 'get education assets
            StringId1 = 63
            AdviceTitle = "Goal: More Zone Education Points"
            triggerValue = Val(game.Data.StringListObj(AdviceTriggerPopupSLID).GetData(0, StringId1, 1))
            If triggerValue < 1 Then
                AdviceTxt += "You should build the University Asset using the Construct Order. However if you have not "
                AdviceTxt += "researched it yet, you'll first need to get an Economic Council to discover and research it."
            Else
                AdviceTxt += "You could wait for your Private Economy to construct an Asset like a School or a Museum, that produces Education Points, but since you "
                AdviceTxt += "cannot force this it might take some time for it to get constructed."
            End If
        End If

        If hq = 25 Then 'get QOL from assets
            StringId1 = 64
            AdviceTitle = "Goal: More Zone Quality of Life (QOL)"
            triggerValue = Val(game.Data.StringListObj(AdviceTriggerPopupSLID).GetData(0, StringId1, 1))
            If triggerValue < 1 Then
                AdviceTxt += "Security Pts, Health Pts, Entertainment Pts and Education Pts will all increase Zone QOL level over time. "
                AdviceTxt += "Consider using the Construct order to build a Barracks, Hospital or University. However if you have not researched those yet, you'll first need to get an Economic Council to discover and research one of them."
            Else
                AdviceTxt += "You could call your Zone Governor to increase the budget to invest in the Private Economy. "
                AdviceTxt += "A lot of Private Assets that could get constructed will increase the QOL in their Zone. "
            End If
        End If

        If hq = 31 Then 'get offices
            StringId1 = 65
            AdviceTitle = "Goal: More Bureaucracy Assets"
            AdviceTxt += "You should consider using the Construct order to build (another) Offices Asset in one of your Cities. They produce Bureaucratic Points (BP) which can be used by your Organisations to do for example research. "
        End If

        If hq = 32 Then 'get mines
            StringId1 = 66
            AdviceTitle = "Goal: More Mining Assets"
            AdviceTxt += "You should consider using the Construct order to build a Mine of some type. If you do not have a Metal Mine yet you might want to prioritize that as it is a Resource you'll need a lot of. "
        End If

        If hq = 33 Then 'get industry assets
            StringId1 = 67
            AdviceTitle = "Goal: More Industry Assets"
            AdviceTxt += "You should consider using the Construct order to build an Industry Asset. Keep in mind this requires a lot of Items and you might want to do some Trading to buy Items you are short on. "
        End If

        If hq = 34 Then 'get private assets
            StringId1 = 68
            AdviceTitle = "Goal: More Private Assets"
            AdviceTxt += "You could call your Zone Governor to discuss Zone Orders. Then increase the budget to invest in the Private Economy. "
            AdviceTxt += "The Private Economy needs Private Credits to construct new Private Assets and you investing budget will help your Population construct Private Assets quicker. "
        End If

        If hq = 41 Then 'more soldier morale
            StringId1 = 69
            AdviceTitle = "Goal: higher soldier Morale"
            AdviceTxt += "You could try to win battles, but easier is to call your Secretary and discuss Salaries. Here increase the salary of your Soldiers. "
            AdviceTxt += "A higher Heart profile might help you as well to get soldiers' Morale up. "
        End If

        If hq = 42 Then 'population happiness
            StringId1 = 70
            AdviceTitle = "Goal: higher Population Happiness"
            AdviceTxt += "There is a number of things you can do. Most efficient is make sure Zone QOL levels are higher than Zone Civilisation levels. "
            AdviceTxt += "A higher Commerce profile might help you as well to get Population Happiness up. "
        End If

        If hq = 43 Then 'worker happiness
            StringId1 = 71
            AdviceTitle = "Goal: higher Worker Happiness"
            AdviceTxt += "You could call your Zone Governor to discuss Zone Orders. Then increase the Workers' salary. This is always appreciated. "
            AdviceTxt += "A higher Government profile might help you as well to get Workers Happiness up. "
        End If


        If hq = 51 Then 'get info from spies
            StringId1 = 72
            AdviceTitle = "Goal: Get Recon on more Hexes"
            AdviceTxt += "You could expand your empire, but you might not want to go to war... The easiest solution would be to go to Stratagems and find "
            AdviceTxt += "some Spies to send to neighbouring Zones. They will give you recon on more Hexes. "
        End If

        If hq = 52 Then 'get high vp
            StringId1 = 73
            AdviceTitle = "Goal: Get a higher Victory Score"
            AdviceTxt += "The best way to do this is to conquer a neighbouring Zone with a City. "
            AdviceTxt += "Identify a relatively weak neighbour and consider {x}Declaring War on it. And then... win that war! "
        End If

        If hq = 53 Then 'get more leaders
            StringId1 = 74
            AdviceTitle = "Goal: Get more Leaders"
            AdviceTxt += "The best way to do this is to go to Stratagems and find a Recruit Leader Stratagem. "
            AdviceTxt += "You can help these getting created by forming an Interior Council. Call your Secretary and discuss Organisations to do this. "
        End If

        If hq = 54 Then 'more peace
            StringId1 = 75
            AdviceTitle = "Goal: More peaceful relations with neighbours"
            AdviceTxt += "The best way to do this is to go to Stratagems and find the Propose Peace Stratagem in the Minor and Major categories. "
            AdviceTxt += "You can help these getting created by forming an Foreign Affairs Council. Call your Secretary and discuss Organisations to do this. "
        End If


        If hq = 55 Then 'more relations
            StringId1 = 76
            AdviceTitle = "Goal: Better relations with neighbours"
            AdviceTxt += "The best way to do this is to go to Stratagems and find the Gift Stratagem in the Major categories. (or the Propose Peace/Protection in the Minor category) "
            AdviceTxt += "You can help these getting created by forming an Foreign Affairs Council. Call your Secretary and discuss Organisations to do this. "
        End If


        If hq = 56 Then 'less losses
            StringId1 = 77
            AdviceTitle = "Goal: Reduce long term casualties"
            AdviceTxt += "The best way to do this is to avoid further casualties. However if you are in a shooting war that might be hard. "
            AdviceTxt += "What is possible is to try to get more expensive qualitative troops like tanks to the front as they have much more fighting power per soldier involved. Lose more materials and less lives! "
        End If

        If hq = 71 Then 'more BP
            StringId1 = 78
            AdviceTitle = "Goal: Produce more Bureaucratic Points (BP)"
            AdviceTxt += "You should consider using the Construct order to build (another) Offices Asset in one of your Cities. They produce Bureaucratic Points (BP). "
            AdviceTxt += "A higher Government profile might help you as well to your BP up by means of bonuses. "
        End If

        If hq = 81 Then 'get more tech level
            StringId1 = 79
            AdviceTitle = "Goal: Increase Tech Level"
            AdviceTxt += "You should consider creating a Military Research Council and an Economy Council if you haven't done so yet. "
            AdviceTxt += "Assign them plenty of BP Budget to be spent on Discovery and Research Tasks. If lacking BP use the Construct Order to build more Offices Assets. "
        End If

        If hq = 82 Then 'get more civicivlisation
            StringId1 = 80
            AdviceTitle = "Goal: Increase Civilisation Level"
            triggerValue = Val(game.Data.StringListObj(AdviceTriggerPopupSLID).GetData(0, StringId1, 1))
            If triggerValue < 1 Then
                AdviceTxt += "Security Pts, Health Pts, Entertainment Pts and Education Pts will all increase Zone QOL level over time. "
                AdviceTxt += "And it is Zone QOL that increases Civilisation Levels. "
            Else
                ' An even split: values 0 to 49 are half of the 100 that Next(0, 100) can return.
                If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                    AdviceTxt += "Consider using the Construct order to build a Barracks, Hospital or University. "
                    AdviceTxt += "However if you have not researched those yet, you'll first need to get an Economic Council to discover and research one of them. "
                Else
                    AdviceTxt += "You could call your Zone Governor to increase the budget to invest in the Private Economy. "
                    AdviceTxt += "A lot of Private Assets that could get constructed will increase the QOL in their Zone. And thus with time the Civilisation Level. "
                End If
            End If
        End If


        If hq = 83 Then 'increase admin level
            StringId1 = 81
            AdviceTitle = "Goal: Increase Admin Level"
            AdviceTxt += "You should consider creating more Councils and producing more Bureaucratic Points (BP). "
            AdviceTxt += "For getting more BP production use the Construct Order to build more Offices Assets. "
        End If

        If hq = 91 Then 'go to war
            ' Column 2 is read as a regime id here. If no regime matches, StringId1 stays 0 and no
            ' row is written. The id 81 is also used by the admin-level goal, so rows from both
            ' meet in the duplicate pass.
            haCount = game.HandyFunctionsObj.GetRegimeByID(HexX)
            If haCount > -1 Then
                StringId1 = 81
                AdviceTitle = "Goal: Go to War with " + game.Data.RegimeObj(haCount).Name
                AdviceTxt += "A promise is a promise... You should consider {x}Declaring War on them. "
            End If
        End If

        ' Goal types not handled above leave StringId1 at 0 and are skipped.
        If StringId1 > 0 Then

            game.Data.StringListObj(AdvisorSLID).AddRowWithData(StringId1.ToString, AIuseaid.ToString, AdviceRoot.ToString, AdviceLink.ToString, AdviceTxt, AdviceTitle, "", "", "", "", "", _
                                                                "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")


        End If
    End If

Next

' Both shadow AIs are released once all advice has been gathered.
ShadowEconomic = Nothing
ShadowStrategic = Nothing

' Walks backwards so a removal never shifts rows still to be visited. Column 1 of an id's trigger
' row is the earliest round it may show: with a value of 5, that id's rows are removed in rounds 1
' to 4 and kept from round 5.
For i = game.Data.StringListObj(AdvisorSLID).Length To 0 Step -1
    StringId1 = Val(game.Data.StringListObj(AdvisorSLID).Data(i, 0))
    triggerValue = Val(game.Data.StringListObj(AdviceTriggerPopupSLID).GetData(0, StringId1, 1))

    If triggerValue > game.Data.Round Then
        game.Data.StringListObj(AdvisorSLID).RemoveRow(i)
    End If
Next


' Reduces every advice id to a single row. The upper bound of a For loop is evaluated only once,
' so the inner check stops indexing past rows removed in earlier passes.
For AdvisorRow = 0 To game.Data.StringListObj(AdvisorSLID).Length
    If AdvisorRow <= game.Data.StringListObj(AdvisorSLID).Length Then
        StringId1 = Val(game.Data.StringListObj(AdvisorSLID).Data(AdvisorRow, 0))


        ME_list = New SimpleList
        ' The current row and every later row with the same id are entered with equal weight 100
        ' before one of them is picked at random.
        ME_list.Add(AdvisorRow, 100, 0, 0, 0, 0, 0, True, False)

        For ThisAid = AdvisorRow + 1 To game.Data.StringListObj(AdvisorSLID).Length
            tempValue = Val(game.Data.StringListObj(AdvisorSLID).Data(ThisAid, 0))
            If StringId1 = tempValue Then
                ME_list.Add(ThisAid, 100, 0, 0, 0, 0, 0, True, False)
            End If
        Next

        ' With more than one entry, one of them (possibly the current row) is removed and the
        ' index stepped back, so the same position is examined again. This repeats until one row
        ' with that id remains, so three rows for id 301 take two removals.
        If ME_list.Counter > 0 Then
            StringId1 = ME_list.GetRandomIdbasedOnWeight()
            ' GetRandomIdbasedOnWeight returns the stored Id, which here is a row index rather
            ' than an advice id.
            game.Data.StringListObj(AdvisorSLID).RemoveRow(StringId1)
            AdvisorRow -= 1
        End If

    End If
Next

' TempBlockAdvice is only set when the method reaches this point: True when no advice survived,
' False otherwise.
If game.Data.StringListObj(AdvisorSLID).Length > -1 Then
    game.EditObj.TempBlockAdvice = False
Else
    game.EditObj.TempBlockAdvice = True
End If

End Sub

End Class
