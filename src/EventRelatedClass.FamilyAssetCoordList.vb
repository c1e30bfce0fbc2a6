' Collects the map coordinates of assets in zone hed.zoneId that match the requested asset-type
' row forFamilyId. That row's settings decide whether assets of a related family also count. Each
' asset row is placed in the zone by its stored zone column or, failing that, by its coordinates
' in the hed.zones grid. Matches go into a new CoordList with a third value of 0.
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Web.UI.WebControls
Imports irrKlang
Imports System.Drawing.Text

Partial Public Class EventRelatedClass
    Public Function Helper_MakeCoordListFamilyAssetPresent(ByRef hed As HelperEconomyData, ByVal forFamilyId As Integer) As CoordList
        Dim ret As New CoordList
        Dim buildingId As Integer
        Dim zoneId As Integer = hed.zoneId
        ' Columns 3, 4 and 5 of the forFamilyId row in the asset-type table select the matching
        ' mode, and Val turns a non-numeric cell into 0.
        Dim kind As Integer = Val(game.data.StringListObj(hed.slotAssetTypes).GetData(0, forFamilyId, 3))
        Dim contig As Integer = Val(game.data.StringListObj(hed.slotAssetTypes).GetData(0, forFamilyId, 5))
        Dim assetType As Integer
        Dim assetFamily As Integer
        Dim permX As Integer
        Dim permY As Integer
        Dim forAssetTypeId As Integer = -1

        forAssetTypeId = Val(game.data.StringListObj(hed.slotAssetTypes).GetData(0, forFamilyId, 4)) 'specific asset type id


        ' Family matching stays on only when kind is 1, or kind is 2 with contig 0; for example,
        ' kind 2 with contig 1 sets forAssetTypeId to -1, so only exact column-14 matches count.
        If kind = 1 Then
        Else
            If contig = 0 And kind = 2 Then
                buildingId = buildingId
            Else
                forAssetTypeId = -1
            End If
        End If

        For i = 0 To game.data.StringListObj(hed.slotAssets).Length
            ' Column 0 of an asset row holds its zone id, and column 1 holds the building id that
            ' indexes the asset-type table.
            If CInt(Val(game.data.StringListObj(hed.slotAssets).Data(i, 0))) = zoneId Then
                buildingId = Val(game.data.StringListObj(hed.slotAssets).Data(i, 1))
                assetType = Val(game.data.StringListObj(hed.slotAssetTypes).GetData(0, buildingId, 14))


                assetFamily = Val(game.data.StringListObj(hed.slotAssetTypes).GetData(0, buildingId, 4))
                If assetType = forFamilyId Then

                    permX = Val(game.data.StringListObj(hed.slotAssets).Data(i, 3))
                    permY = Val(game.data.StringListObj(hed.slotAssets).Data(i, 4))
                    ret.addCoord(permX, permY, 0)
                Else
                    ' Requiring a positive value keeps a disabled (-1) or zero family from
                    ' matching.
                    If (assetFamily = forAssetTypeId) And forAssetTypeId > 0 Then

                        permX = Val(game.data.StringListObj(hed.slotAssets).Data(i, 3))
                        permY = Val(game.data.StringListObj(hed.slotAssets).Data(i, 4))
                        ret.addCoord(permX, permY, 0)
                    End If
                End If
            Else
                ' Assets with a different zone column are still included when the zone grid places
                ' their coordinates in this zone; negative coordinates are skipped before the grid
                ' is read.
                If Not IsNothing(hed.zones) Then
                    permX = Val(game.data.StringListObj(hed.slotAssets).Data(i, 3))
                    permY = Val(game.data.StringListObj(hed.slotAssets).Data(i, 4))
                    If permX > -1 And permY > -1 Then
                        If hed.zones.Value(permX, permY) = zoneId Then
                            buildingId = Val(game.data.StringListObj(hed.slotAssets).Data(i, 1))
                            assetType = Val(game.data.StringListObj(hed.slotAssetTypes).GetData(0, buildingId, 14))

                            assetFamily = Val(game.data.StringListObj(hed.slotAssetTypes).GetData(0, buildingId, 4))
                            If assetFamily = 2 And forAssetTypeId = 2 Then
                                buildingId = buildingId
                            End If
                            If assetType = forFamilyId Then

                                ret.addCoord(permX, permY, 0)
                            Else
                                If (assetFamily = forAssetTypeId) And forAssetTypeId > 0 Then

                                    ret.addCoord(permX, permY, 0)
                                End If
                            End If
                        End If
                    End If
                End If

            End If
        Next

        Return ret
    End Function

End Class
