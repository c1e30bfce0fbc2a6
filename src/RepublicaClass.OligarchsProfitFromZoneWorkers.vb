' Splits a budget of 1000 points among the oligarchs who profit from the workers of one zone. It
' first walks the zone's facilities and sums their worker points twice: once over every facility,
' and once over type-5 facilities that have construction points. The ratio of these two sums
' decides how much of the budget the oligarch looked up for the zone receives. What is left is
' spread over the owners of the zone entries listed under the given regime id, in order and by
' weight. The result is a SimpleList of oligarch ids with their point weights.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic


Partial Public Class RepublicaClass

    Public Function GetOligarchsThatProfitFromZoneWorkers(ByVal zoneId As Integer, ByVal regId As Integer) As SimpleList
        Dim point As Integer
        Dim pos As String  'always SE_Data first
        pos = "SE_Data"

        Dim totPoints As Integer
        Dim oligarchWorkerSupply As SimpleList
        Dim regsEff As SimpleList
        Dim pos2 As String
        pos2 = "SE_Politics"

        Dim totRegWeight As Integer

        Dim posStrListId_SE_workerEffSM As Integer
        Dim posStrListId3 As Integer
        Dim posStrListId As Integer
        Dim posStrListId_zones As Integer
        Dim posStrListId_regs As Integer

        Dim totPoints2 As Integer
        Dim i As Integer

        ' All string list ids are resolved once, before any rows are read. The single
        ' SE_workerEffSM list later serves both the zone-owner read and the region-owner read.
        Dim posStrListId_SE_workerEas As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(pos, 196, 0, 0))
        posStrListId_SE_workerEffSM = posStrListId_SE_workerEas

        Dim posStrListId2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(pos, 123, 0, 0))
        posStrListId3 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(pos, 160, 0, 0))
        posStrListId_zones = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(pos, 184, 0, 0))
        posStrListId_regs = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(pos, 185, 0, 0))
        posStrListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))

        Dim posStrListId_zoneFacilities As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(pos, 148, 0, 0))
        Dim posStrListId_buildings As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(pos, 144, 0, 0))
        Dim posStrListId_buildingConstrProj As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(pos, 147, 0, 0))
        Dim posStrListId_buildingWorkAssignment As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(pos, 145, 0, 0))
        Dim posStrListId_buildingBoardMeetings As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(pos, 146, 0, 0))

        oligarchWorkerSupply = New SimpleList

        Dim facilitiesLength As Integer
        Dim facilityId As Integer
        Dim buildingType As Integer
        Dim bpPoints As Integer

        Dim efficiencyFactor As Single
        Dim sameRegion As Boolean
        Dim zonePointsTot As Integer
        Dim regionPointsTot As Integer

        Dim zoneWorkerType As Integer = Val(game.Data.StringListObj(posStrListId3).GetData2(0, zoneId, 1, "worker", 2))

        Dim zoneWeight As Integer
        Dim zoneId3 As Integer
        Dim regionId As Integer
        Dim regionWeight As Integer

        Dim zoneOligLord As Integer
        Dim zoneWeightTot As Single

        Dim tempRegionProfEffOS As Single
        Dim regionOwnerLordId As Integer

        'tot eff factor
        totPoints = 0
        totPoints2 = 0
        For i = 0 To game.Data.StringListObj(posStrListId_zoneFacilities).Length
            ' Column 0 of each facility row holds a zone id, despite the variable's name. Only
            ' rows for the requested zone add points.
            facilitiesLength = Val(game.Data.StringListObj(posStrListId_zoneFacilities).Data(i, 0))
            If facilitiesLength = zoneId Then
                facilityId = Val(game.Data.StringListObj(posStrListId_zoneFacilities).Data(i, 1))
                buildingType = Val(game.Data.StringListObj(posStrListId_buildings).GetData(0, facilityId, 27))
                bpPoints = Val(game.Data.StringListObj(posStrListId_buildingConstrProj).GetData3(0, facilityId, 1, 1, 2, "bp", 0))
                ' sameRegion only records whether this facility's points were already counted
                ' above. It keeps the block below from counting them a second time.
                sameRegion = False
                If bpPoints > 0 AndAlso buildingType = 5 Then 'zone facility is a building
                    zonePointsTot = Val(game.Data.StringListObj(posStrListId_buildingWorkAssignment).GetData3(0, facilityId, 1, 3, 2, "workerPoints", 3))
                    regionPointsTot = Val(game.Data.StringListObj(posStrListId_buildingBoardMeetings).GetData3(0, facilityId, 2, 3, 3, "workerPoints", 4))
                    ' A qualifying facility adds its positive points to both totals. Because of
                    ' this, totPoints never exceeds totPoints2.
                    If zonePointsTot > 0 Or regionPointsTot > 0 Then
                        If zonePointsTot > 0 Then
                            totPoints += zonePointsTot
                            sameRegion = True
                            totPoints2 += zonePointsTot
                        End If
                        If regionPointsTot > 0 Then
                            totPoints += regionPointsTot
                            sameRegion = True
                            totPoints2 += regionPointsTot
                        End If
                    End If
                End If  'BP>0& type=5
                'purely from the perspective of the zone (ie not using polition titles)
                If sameRegion = False Then
                    ' This block runs when the facility failed the bp and type test, or when both
                    ' of its point values were zero. In the second case the re-read adds nothing.
                    ' Points added here go into totPoints2 only.
                    zonePointsTot = Val(game.Data.StringListObj(posStrListId_buildingWorkAssignment).GetData3(0, facilityId, 1, 3, 2, "workerPoints", 3))
                    regionPointsTot = Val(game.Data.StringListObj(posStrListId_buildingBoardMeetings).GetData3(0, facilityId, 2, 3, 3, "workerPoints", 4))
                    If zonePointsTot > 0 Or regionPointsTot > 0 Then
                        If zonePointsTot > 0 Then
                            totPoints2 += zonePointsTot
                            sameRegion = True
                        End If
                        If regionPointsTot > 0 Then
                            totPoints2 += regionPointsTot
                            sameRegion = True
                        End If
                    End If
                End If  'samereg=false
            End If
        Next

        'zone part
        If totPoints2 > 0 Then
            ' Example: qualifying facilities supplying 30 points out of 40 in total give a factor
            ' of 0.75. The zone's oligarch then gets 25% of the budget.
            efficiencyFactor = totPoints / totPoints2
        Else
            ' With no worker points at all, the factor is 0 and the zone's oligarch takes the
            ' whole 1000. That leaves nothing for the region part.
            efficiencyFactor = 0
        End If
        zoneWeightTot = 1 - efficiencyFactor
        point = 1000
        zoneOligLord = Val(game.Data.StringListObj(posStrListId_SE_workerEffSM).GetData2(6, 10, 7, zoneId, 0))
        ' Assigning the Single product to an Integer rounds it. A weight of 0.25 gives 250 and
        ' drops point to 750, which is the pool the region part divides.
        zoneWeight = (point * zoneWeightTot)
        point -= zoneWeight
        oligarchWorkerSupply.Add(zoneOligLord, zoneWeight, 0, 0, 0, 0, 0, True, False) 'oligarch that owns the zone in zone

        'region part
        regsEff = New SimpleList
        ' Gathers the zone entries of the requested regime, using column 0 as the zone id and
        ' column 3 as the weight.
        For i = 0 To game.Data.StringListObj(posStrListId_zones).Length
            zoneId3 = Val(game.Data.StringListObj(posStrListId_zones).Data(i, 0))
            regionId = Val(game.Data.StringListObj(posStrListId_zones).Data(i, 2)) 'regime id the entry belongs to
            regionWeight = Val(game.Data.StringListObj(posStrListId_zones).Data(i, 3))
            ' Entries of another regime, or with zero or negative weight, are left out and get no
            ' share.
            If regionId = regId And regionWeight > 0 Then regsEff.Add(zoneId3, regionWeight, 0, 0, 0, 0, 0, True, False) 'this region
        Next
        ' totRegWeight is the sum of the kept positive weights. Each entry's share is measured
        ' against it.
        totRegWeight = regsEff.totalWeight()

        For i = 0 To regsEff.Counter
            ' The share is a fraction of the summed weights. It is applied to point after earlier
            ' entries have already been taken out of it.
            tempRegionProfEffOS = (regsEff.Weight(i) / totRegWeight)
            regionOwnerLordId = Val(game.Data.StringListObj(posStrListId_SE_workerEffSM).GetData2(6, 5, 7, regsEff.Id(i), 0))    'oligarch that owns region
            ' Ceiling rounds each share up. Example with 750 left and two equal weights: the first
            ' entry gets ceil(0.5*750)=375, leaving 375. The second gets ceil(0.5*375)=188,
            ' leaving 187.
            zoneWeight = Math.Ceiling(tempRegionProfEffOS * point)
            point -= zoneWeight
            oligarchWorkerSupply.Add(regionOwnerLordId, zoneWeight, 0, 0, 0, 0, 0, True, False)
        Next

        ' The weights added to the list sum to 1000 minus whatever is still left in point.
        Return oligarchWorkerSupply
    End Function

End Class
