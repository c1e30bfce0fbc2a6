' Creates a unit on a map hex for a regime and returns the new unit's index in an OrderResult. In
' round 0 the hex's owning regime replaces the passed one, and the call fails if neither gives a
' regime. After round 0 the regime pays a resource cost that depends on whether the unit is an HQ,
' unless one of two rules exempts AI regimes. The unit gets default standing-order values and an
' ordinal name from a per-regime counter. An HQ may also get a historical record and a recruited
' officer.
Option Strict Off
Option Explicit On

Partial Public Class ProcessingClass

#Region "Add Unit"
    'add new unit
    Function NewUnit(x As Integer, y As Integer, map As Integer, hq As Boolean, regime As Integer, Optional ByVal WithoutOfficerPlease As Boolean = False) As OrderResult
        Dim result As New OrderResult()
        Dim n As String

        If game.Data.Round = 0 Then
            If game.Data.MapObj(map).HexObj(x, y).Regime > -1 Then
                regime = game.Data.MapObj(map).HexObj(x, y).Regime
            Else
                ' The call returns before any unit is added, so no counter or resource changes
                ' when it fails.
                If regime = -1 Then
                    result.OK = False
                    Return result
                End If
            End If
        End If

        Dim nUnit As Integer = game.Data.AddUnit(x, y, map)

        game.Data.UnitObj(nUnit).Regime = regime

        ' The cost is skipped for an AI regime when RuleVar(863) or RuleVar(914) equals 1.
        If game.Data.Round <> 0 AndAlso Not (game.Data.RegimeObj(regime).AI And game.Data.RuleVar(863) = 1) AndAlso Not (game.Data.RegimeObj(regime).AI And game.Data.RuleVar(914) = 1) Then
            If hq = False Then
                ' Regular units cost RuleVar(46) and HQs cost RuleVar(47).
                game.Data.RegimeObj(regime).ResPts = game.Data.RegimeObj(regime).ResPts - game.Data.RuleVar(46)
            End If
            If hq = True Then
                game.Data.RegimeObj(regime).ResPts = game.Data.RegimeObj(regime).ResPts - game.Data.RuleVar(47)
            End If
        End If

        game.Data.UnitObj(nUnit).IsHQ = hq

        game.Data.UnitObj(nUnit).LastSupplyPercent = -1

        game.Data.UnitObj(nUnit).SODefendPercent = 50
        game.Data.UnitObj(nUnit).SOSupReqPercent = 100
        game.Data.UnitObj(nUnit).SOReplacementPercent = 100
        game.Data.UnitObj(nUnit).SOInterceptRdnStop = 100
        ' Supply use is turned on only when RuleVar(434) is positive.
        If game.Data.RuleVar(434) > 0 Then
            game.Data.UnitObj(nUnit).SupplyConsume = 100
        Else
            game.Data.UnitObj(nUnit).SupplyConsume = 0
        End If

        If hq = False Then
            ' The counter goes up before naming, so the regime's first unit is called "1st".
            game.Data.RegimeObj(regime).UnitNumber = game.Data.RegimeObj(regime).UnitNumber + 1
            n = Trim(Str(game.Data.RegimeObj(regime).UnitNumber))
            ' For 21, the last digit is 1 and the last two digits are 21, not 11, so the name gets
            ' "st". For 111, the last two digits are 11, so it gets "th".
            If ((game.Data.RegimeObj(regime).UnitNumber + 10) Mod 10 = 1) And ((game.Data.RegimeObj(regime).UnitNumber + 100) Mod 100 <> 11) Then
                n = n & "st"
            Else
                If ((game.Data.RegimeObj(regime).UnitNumber + 10) Mod 10 = 2) And ((game.Data.RegimeObj(regime).UnitNumber + 100) Mod 100 <> 12) Then
                    n = n & "nd"
                Else
                    If ((game.Data.RegimeObj(regime).UnitNumber + 10) Mod 10 = 3) And ((game.Data.RegimeObj(regime).UnitNumber + 100) Mod 100 <> 13) Then
                        n = n & "rd"
                    Else
                        n = n & "th"
                    End If
                End If
            End If
            n = n & " " & game.Data.RegimeObj(regime).UnitName
            game.Data.UnitObj(nUnit).Name = n
        Else
            ' HQs use their own counter and HQName, so their numbering is separate from regular
            ' units.
            game.Data.RegimeObj(regime).HQNumber = game.Data.RegimeObj(regime).HQNumber + 1
            n = Trim(Str(game.Data.RegimeObj(regime).HQNumber))
            If ((game.Data.RegimeObj(regime).HQNumber + 10) Mod 10 = 1) And ((game.Data.RegimeObj(regime).HQNumber + 100) Mod 100 <> 11) Then
                n = n & "st"
            Else
                If ((game.Data.RegimeObj(regime).HQNumber + 10) Mod 10 = 2) And ((game.Data.RegimeObj(regime).HQNumber + 100) Mod 100 <> 12) Then
                    n = n & "nd"
                Else
                    If ((game.Data.RegimeObj(regime).HQNumber + 10) Mod 10 = 3) And ((game.Data.RegimeObj(regime).HQNumber + 100) Mod 100 <> 13) Then
                        n = n & "rd"
                    Else
                        n = n & "th"
                    End If
                End If
            End If
            n = n & " " & game.Data.RegimeObj(regime).HQName
            game.Data.UnitObj(nUnit).Name = n
            If game.Data.RuleVar(343) = 1 And WithoutOfficerPlease = False And game.Data.RegimeObj(regime).OfficerPool > -1 Then
                game.Data.AddHistoricalUnit()
                ' This link relies on AddHistoricalUnit leaving the new record's index in
                ' HistoricalUnitCounter.
                game.Data.UnitObj(nUnit).Historical = game.Data.HistoricalUnitCounter
                ' TempRegime is set before RecruitOfficer runs on the same record.
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempRegime = regime
                game.ProcessingObj.RecruitOfficer(regime, False, game.Data.HistoricalUnitCounter, -1)
            End If
        End If

        result.OK = True
        ' Callers read the new unit's index from Data.
        result.Data = nUnit
        Return result
    End Function
#End Region

End Class
