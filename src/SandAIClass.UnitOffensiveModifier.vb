' Gives the fraction of a unit's subformation quantity held by types with a positive AI role score
' at index 10, returned as a Single.
Imports System.IO.Compression
Imports System.Security.Permissions
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams
Imports System.Runtime.Serialization.Formatters.Binary
Imports Newtonsoft.Json

Partial Public Class SandAIClass


	Function UnitOffensiveModifier(ByVal unr As Integer) As Single
		Dim incr As Integer
		Dim sfty As Integer
		Dim sf As Integer
		Dim totalqty As Integer
		Dim offensiveqty As Integer
		Dim offensivestrength As Single
		With ai.game
			totalqty = 0
			offensiveqty = 0
			For incr = 0 To .Data.UnitObj(unr).SFCount
				sf = .Data.UnitObj(unr).SFList(incr)
				sfty = .Data.SFObj(sf).Type
				' Every subformation adds to the total, but only those whose type scores above
				' zero at index 10 also add to the numerator.
				If .Data.SFTypeObj(sfty).AIRoleScore(10) > 0 Then
					totalqty += .Data.SFObj(sf).Qty
					offensiveqty += .Data.SFObj(sf).Qty
				Else
					totalqty += .Data.SFObj(sf).Qty
				End If
			Next
			' With Integer operands, / yields a Double, so 3 of 12 gives 0.25; if both counts are
			' zero the result is NaN rather than an error.
			offensivestrength = CSng(offensiveqty / totalqty)
		End With
		Return offensivestrength

	End Function

End Class
