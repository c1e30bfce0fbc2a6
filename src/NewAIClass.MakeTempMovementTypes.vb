' Computes movement data for units that have no predefined type. MakeTempMovementTypes walks every
' unit and calls MakeTempMovementType for each one whose PreDef is -1. That call writes
' TempTheater, TempType and TempTypeRoad onto the unit from its navy, air and land checks and its
' lowest speeds. When tlog is set, each unit's results are then logged.
Imports ICSharpCode.SharpZipLib.Zip
Imports irrKlang
Imports System.Security.Cryptography
Imports System.Net.Http
Imports System.Web
Imports Newtonsoft.Json
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing

Partial Public Class NewAIClass

    Public Sub MakeTempMovementTypes(ByVal tlog As Boolean)
        Dim teststring As String
        Dim i As Integer

        If tlog = True Then AddLog("MAKETEMPMOVEMENTTYPES")

    	If tlog = True Then AddLog("")
        ' The loop is inclusive, so UnitCounter is taken as the last valid unit index.
        For i = 0 To game.data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
				MakeTempMovementType(i)
				If tlog = True Then
					teststring = Trim(Str(i)) + ", " + game.data.UnitObj(i).Name
					If game.data.UnitObj(i).TempType > -1 Then
						' TempType is used directly as an index into TempString.
						teststring = teststring + "TempType = " + game.data.TempString(game.data.UnitObj(i).TempType)
					Else
						teststring = teststring + "TempType = -1 "
					End If
					If game.Data.UnitObj(i).TempTypeRoad > -1 Then
						teststring = teststring + ", TempTypeRoad = " + game.data.TempString(game.data.UnitObj(i).TempTypeRoad)
					Else
						teststring = teststring + ", TempTypeRoad = -1 "
					End If
					teststring = teststring + " TempTheater = " + Trim(Str(game.data.UnitObj(i).TempTheater))
					AddLog(teststring)
				End If
			End If
        Next
    End Sub



    Public Sub MakeTempMovementType(ByVal unr As Integer)
        Dim tempspeed As Integer
        Dim tempspeedroad As Integer
        Dim ttheater As Integer

        ' Repeats the caller's PreDef test, so predefined units are also left unchanged when this
        ' is called directly.
        If game.data.UnitObj(unr).PreDef > -1 Then Exit Sub

        ' Navy is tested first, then air, then land, so a unit passing several tests takes the
        ' first match; navy and land gives 1.
        If game.HandyFunctionsObj.HasUnitNavySF(unr) = True Then
            ttheater = 1
        ElseIf game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = True Then
            ttheater = 2
        ElseIf game.HandyFunctionsObj.HasUnitlandSF(unr) = True Then
            ttheater = 0
        Else
            ttheater = -1
        End If
        If game.data.unitobj(unr).IsHQ = True Then ttheater = ttheater
        ' With no match the theater falls back to land (0), so TempTheater always ends as 0, 1 or
        ' 2.
        If ttheater = -1 Then ttheater = 0

        tempspeed = game.HandyFunctionsObj.GetLowestSpeed(unr, -1, False, -1)
        ' A -1 result from the speed lookup is stored as 0, so TempType is never negative.
        If tempspeed = -1 Then tempspeed = 0
        game.data.UnitObj(unr).TempType = tempspeed
        tempspeedroad = game.HandyFunctionsObj.GetLowestSpeedOnRoad(unr, -1)
        If tempspeedroad = -1 Then tempspeedroad = 0

        game.data.UnitObj(unr).TempTypeRoad = tempspeedroad
        game.data.UnitObj(unr).TempTheater = ttheater

    End Sub
End Class
