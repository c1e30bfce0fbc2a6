' Builds a popup for moving troops and items between SHQ units and the player's zones. The
' selected hex's zone row supplies a garrison location, whose HQ becomes the source SHQ and is
' stored as a hidden form value. The form then lists one target button per qualifying SHQ of the
' current regime, a pair of direction buttons per owned, garrisoned zone, and a Cancel button.
' Every button uses the same event, looked up once, and differs only by its key and id value.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Partial Public Class EventRelatedClass

    Public Sub Hardcoded_Gui_Transfer_Popup(feedback As Integer)

        'The GUI for moving units and items between SHQs

        'Launched from the Zone Display of the palace. In Move Units/Items mode, when the player clicks on a zone

        Dim MapTextCode As String = "SE_Data"
        Dim RegimeLoop, ZoneLoop, ZoneOwner, ZoneGarrison As Integer
        Dim ZoneLoc As Integer
        Dim ButtonCode, EventCode As Integer
        Dim IOId As Integer
        Dim tText, tExtra As String
        Dim LocId As Integer

        Dim TradeIOId As Integer = Me.CheckStringlistID("SE_IO", 158, 0, 0)
        Dim PresentIOId As Integer = Me.CheckStringlistID("SE_Present", 165, 0, 0)
        Dim PresentListId As Integer = Me.game.HandyFunctionsObj.GetStringListByID(PresentIOId)
        ' Zone data list; the code reads column 0 as the zone's IO id, 6 as the garrison location
        ' id, 7 as the display name and 8 as the owning regime id.
        Dim DataListId As Integer = Me.game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(MapTextCode, 123, 0, 0))
        Dim ResistInflListId As Integer = Me.game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(MapTextCode, 160, 0, 0))

        With Me.game

            Dim RegimeId As Integer = .Data.RegimeObj(.Data.Turn).id

            ' Set before any form content is added; the form is cleared and then laid out top to
            ' bottom, with Y growing after each row.
            Me.SetUDSKey("POPUP", 1)
            Me.SetUDSKey("BACKUPSKIP", 1)

            'Clear the form
            Me.IO_AddClear()

            'Get the maploc of the selected zone
            ZoneLoc = CheckLibVarHex(.SelectX, .SelectY, MapTextCode, "Zones")

            ' A garrison of -1 leaves ZoneOwner at -1, so the title loses its unit name and
            ' SOURCESHQ is stored as -1.
            ZoneGarrison = Val(.Data.StringListObj(DataListId).GetData(0, ZoneLoc, 6))
            ZoneOwner = -1
            If ZoneGarrison > -1 Then
                LocId = Me.game.HandyFunctionsObj.GetLocationByID(ZoneGarrison)
                ZoneLoop = .Data.LocObj(LocId).HQ
                ZoneOwner = ZoneLoop
            End If
            Me.IO_AddHidden("SOURCESHQ", ZoneOwner)

            Dim X As Integer = 50
            Dim Y As Integer = 50
            Dim Size As Integer = 1000

            If ZoneOwner > -1 Then
                tText = "TRANSFER TROOPS & ITEMS FROM " & .Data.UnitObj(ZoneOwner).Name.ToUpper
            Else
                tText = "TRANSFER TROOPS & ITEMS"
            End If
            Me.IO_AddText(tText, X - 5, Y, Size, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
            Y += 35

            ' One event serves every button on the form, including Cancel.
            EventCode = CheckGetEventByLib("SE_Present", 590, 0, 0)
            ' With Y starting at 50, the header moves it to 85 and this to 105, so the first SHQ
            ' row sits at 105 and each later row 45 below.
            Y += 20
            tText = ""

            'Need to add units that are being presented
            Dim Me2 As New SimpleList
            With .Data
                For RegimeLoop = 0 To .UnitCounter
                    ' A unit qualifies only if it belongs to the turn's regime, has PreDef -1, is
                    ' an HQ, and has a historical unit of SHQ type whose variable 1 is not -1. Me2
                    ' stores the unit index.
                    If .UnitObj(RegimeLoop).Regime = .Turn AndAlso .UnitObj(RegimeLoop).PreDef = -1 Then
                        If .UnitObj(RegimeLoop).IsHQ = True Then
                            LocId = .UnitObj(RegimeLoop).Historical
                            If LocId > -1 Then
                                ZoneLoop = .HistoricalUnitObj(LocId).GiveHisVarValue(1)
                                If ZoneLoop > -1 Then
                                    If .HistoricalUnitObj(LocId).Type = tHistUnitType.SHQ Then
                                        'This unit could be presented
                                        Me2.Add(RegimeLoop, 1, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next RegimeLoop
            End With

            For RegimeLoop = 0 To Me2.Counter

                ZoneLoop = Me2.Id(RegimeLoop)

                tText = .Data.UnitObj(ZoneLoop).Name

                Dim s2 As String = ""
                ButtonCode = 0
                'Find out if the target SHQ is the source SHQ
                If ZoneLoop = ZoneOwner Then
                    ButtonCode = 1
                    s2 = "Is already the source SHQ of the planned Transfer operation."
                End If

                'Build the SHQ button
                Me.IO_AddButton("TARGET SHQ", X, Y, 180, "TARGETSHQ", ZoneLoop, ButtonCode, s2, EventCode, 0)

                Me.IO_AddText(tText, 190 + X, Y - 4, Size, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)

                Y += 45

            Next RegimeLoop

            Y += 35

            tText = "TRANSFER ITEMS FROM OR TO ZONES"
            Me.IO_AddText(tText, X - 5, Y, Size, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
            Y += 35

            Y += 20

            'Gather all zones that belong to the player
            With .Data
                ' The bound is inclusive, so rows 0 through Length are read.
                For ZoneLoop = 0 To Me.game.Data.StringListObj(DataListId).Length
                    ZoneOwner = Val(.StringListObj(DataListId).Data(ZoneLoop, 8))
                    ' Ownership is matched against the regime's id, not the turn index that the
                    ' SHQ loop above compares with.
                    If ZoneOwner = RegimeId Then
                        ZoneGarrison = Val(.StringListObj(DataListId).Data(ZoneLoop, 6))
                        IOId = CInt(Val(.StringListObj(DataListId).Data(ZoneLoop, 0)))
                        ' This requires a garrison above 0 that also resolves to an existing
                        ' location, which is stricter than the -1 test used for the source zone.
                        If ZoneGarrison > 0 And Me.game.HandyFunctionsObj.GetLocationByID(ZoneGarrison) > -1 Then
                            tText = .StringListObj(DataListId).Data(ZoneLoop, 7)

                            tExtra = ""
                            ButtonCode = 0

                            ' Both buttons carry the zone's IO id; the key alone tells the
                            ' direction, with SHQ > ZONE on the left and ZONE > SHQ beside it.
                            Me.IO_AddButton("ZONE > SHQ", X + 190, Y, 180, "FROMZONE", IOId, ButtonCode, "Transfer Items from this Zone to your SHQ", EventCode, 0)
                            Me.IO_AddButton("SHQ > ZONE", X + 0, Y, 180, "TOZONE", IOId, ButtonCode, "Transfer Items from your SHQ to the Zone", EventCode, 0)

                            Me.IO_AddText(tText, X + 400, Y - 4, Size, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)

                            Y += 45

                        End If
                    End If

                Next ZoneLoop

            End With

            Y += 15
            ' Cancel goes 15 below the last row and sends key QUIT with value 1 to the shared
            ' event.
            Me.IO_AddButton("Cancel", X, Y, 120, "QUIT", 1, 0, "Abort transfer", EventCode, 0)

        End With


    End Sub

End Class
