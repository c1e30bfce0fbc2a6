' Flips a unit between headquarters and ordinary unit for its regime, then renames it from one of
' the regime's two running counters, turned into an ordinal and followed by the regime's unit or
' HQ name. When the unit stops being an HQ, every unit pointing to it as its HQ is set to -1. The
' result is always OK.
Partial Public Class ProcessingClass

    Public Function DoMakeHQ(ByVal unr As Integer) As OrderResult
        Dim k As Integer
        Dim para As Integer
        Dim txt As String

        para = game.Data.UnitObj(unr).Regime

        DoMakeHQ = New OrderResult
        DoMakeHQ.OK = True

        'Change functioning
        game.Data.UnitObj(unr).IsHQ = Not game.Data.UnitObj(unr).IsHQ

        'Change name
        If game.Data.UnitObj(unr).IsHQ = False Then
            'Make no HQ
            game.Data.RegimeObj(para).UnitNumber += 1
            ' The counter is incremented before use and never decremented, so toggling back gives
            ' a new number, not the old one.
            txt = Trim(Str(game.Data.RegimeObj(para).UnitNumber))
            If game.Data.RegimeObj(para).UnitNumber Mod 10 = 1 And game.Data.RegimeObj(para).UnitNumber Mod 100 <> 11 Then txt += "st"
            If game.Data.RegimeObj(para).UnitNumber Mod 10 = 2 And game.Data.RegimeObj(para).UnitNumber Mod 100 <> 12 Then txt += "nd"
            If game.Data.RegimeObj(para).UnitNumber Mod 10 = 3 And game.Data.RegimeObj(para).UnitNumber Mod 100 <> 13 Then txt += "rd"
            ' "th" covers endings 4-9 and 0 plus the teens the lines above skip; e.g. 112 has Mod
            ' 10 = 2 but Mod 100 = 12, giving "112th", while 22 gets "22nd".
            If game.Data.RegimeObj(para).UnitNumber > 2 And (game.Data.RegimeObj(para).UnitNumber Mod 10 > 3 Or game.Data.RegimeObj(para).UnitNumber Mod 10 = 0 Or (game.Data.RegimeObj(para).UnitNumber Mod 100 >= 11 And game.Data.RegimeObj(para).UnitNumber Mod 100 <= 13)) Then txt += "th"
            txt += " " & game.Data.RegimeObj(para).UnitName
            game.Data.UnitObj(unr).Name = txt

            ' The loop bound is inclusive, so every unit index up to UnitCounter is checked.
            For k = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(k).HQ = unr Then
                    game.Data.UnitObj(k).HQ = -1
                End If
            Next
        Else
            'Make an HQ
            game.Data.RegimeObj(para).HQNumber += 1
            ' Same ordinal scheme as above, using the separate HQ counter and HQ name.
            txt = Trim(Str(game.Data.RegimeObj(para).HQNumber))
            If game.Data.RegimeObj(para).HQNumber Mod 10 = 1 And game.Data.RegimeObj(para).HQNumber Mod 100 <> 11 Then txt += "st"
            If game.Data.RegimeObj(para).HQNumber Mod 10 = 2 And game.Data.RegimeObj(para).HQNumber Mod 100 <> 12 Then txt += "nd"
            If game.Data.RegimeObj(para).HQNumber Mod 10 = 3 And game.Data.RegimeObj(para).HQNumber Mod 100 <> 13 Then txt += "rd"
            If game.Data.RegimeObj(para).HQNumber > 2 And (game.Data.RegimeObj(para).HQNumber Mod 10 > 3 Or game.Data.RegimeObj(para).HQNumber Mod 10 = 0 Or (game.Data.RegimeObj(para).HQNumber Mod 100 >= 11 And game.Data.RegimeObj(para).HQNumber Mod 100 <= 13)) Then txt += "th"
            txt += " " & game.Data.RegimeObj(para).HQName
            game.Data.UnitObj(unr).Name = txt
        End If

    End Function

End Class
