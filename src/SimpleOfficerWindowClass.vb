''' <summary>
''' The officer editor (SimpleOfficerScreenClass, screen 20, the whole screen): the historical unit
''' editor for the pool officers (Data.HistoricalUnitObj with Pool set; TempRegime is the regime
''' whose pool holds them), with their own values. Officers are added to the first regime's pool.
''' </summary>
Public Class SimpleOfficerWindowClass
    Inherits SimpleHisWindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame)
    End Sub

    ''' <summary>
    ''' True for the historical units this editor shows.
    ''' </summary>
    Protected Overrides Function Shown(ByVal his As Integer) As Boolean
        ' Indices outside the historical unit array are never shown. Valid ones are shown only
        ' with Pool set, so units outside any pool stay hidden here.
        If his < 0 Or his > game.Data.HistoricalUnitCounter Then Return False
        Return game.Data.HistoricalUnitObj(his).Pool
    End Function

    Protected Overrides Function ListName(ByVal his As Integer) As String
        ' A unit without a commander name is listed as its index and ?, e.g. 7. ?
        If IsNothing(game.Data.HistoricalUnitObj(his).CommanderName) Then Return Trim(Str(his)) & ". ?"
        Return Trim(Str(his)) & ". " & game.Data.HistoricalUnitObj(his).CommanderName
    End Function

    Protected Overrides Function FieldName(ByVal f As Integer) As String
        ' Fields 0 to 9 have names, and any other number gives the empty name.
        Select Case f
            Case 0 : Return "Name"
            Case 1 : Return "Description"
            Case 2 : Return "Picture file"
            Case 3 : Return "Regime pool"
            Case 4 : Return "People"
            Case 5 : Return "Experience"
            Case 6 : Return "Morale modifier"
            Case 7 : Return "Combat modifier"
            Case 8 : Return "Staff size"
            Case 9 : Return "Political points"
        End Select
        Return ""
    End Function

    Protected Overrides Function FieldValue(ByVal his As Integer, ByVal f As Integer) As String
        With game.Data.HistoricalUnitObj(his)
            Select Case f
                Case 0 : Return .CommanderName
                Case 1 : Return .Descript
                Case 2 : Return .CommanderFileName
                Case 3
                    ' A regime in 0 to RegimeCounter is shown as its number and name, and any
                    ' other value, such as -1, as the bare number. People are shown the same way.
                    If .TempRegime > -1 And .TempRegime <= game.Data.RegimeCounter Then Return Trim(Str(.TempRegime)) & " " & game.Data.RegimeObj(.TempRegime).Name
                    Return Trim(Str(.TempRegime))
                Case 4
                    If .People > -1 And .People <= game.Data.PeopleCounter Then Return Trim(Str(.People)) & " " & game.Data.PeopleObj(.People).Name
                    Return Trim(Str(.People))
                Case 5 : Return Trim(Str(.Xp))
                Case 6 : Return Trim(Str(.MoraleMod))
                Case 7 : Return Trim(Str(.CombatMod))
                Case 8 : Return Trim(Str(.StaffSize))
                Case 9 : Return Trim(Str(.PP))
            End Select
        End With
        Return ""
    End Function

    Protected Overrides Sub SetField(ByVal his As Integer, ByVal f As Integer, ByVal s As String)
        Dim v As Integer
        ' Val reads the leading number of the text and gives 0 when there is none. The text fields
        ' ignore v, and a numeric field given words becomes 0.
        v = CInt(Val(s))
        With game.Data.HistoricalUnitObj(his)
            Select Case f
                Case 0 : .CommanderName = s
                Case 1 : .Descript = s
                Case 2 : .CommanderFileName = s
                Case 3
                    ' Regime and people are stored only within -1 to their counter. An
                    ' out-of-range number leaves the old value.
                    If v >= -1 And v <= game.Data.RegimeCounter Then .TempRegime = v
                Case 4
                    If v >= -1 And v <= game.Data.PeopleCounter Then .People = v
                ' These numbers are stored without any range check.
                Case 5 : .Xp = v
                Case 6 : .MoraleMod = v
                Case 7 : .CombatMod = v
                Case 8 : .StaffSize = v
                Case 9 : .PP = v
            End Select
        End With
    End Sub

    Protected Overrides Function Title() As String
        Return "Officer Editor"
    End Function

    Protected Overrides Sub SetNew(ByVal his As Integer)
        ' Without Pool the new unit would fail Shown and be hidden at once. The regime is set only
        ' when at least one regime exists.
        game.Data.HistoricalUnitObj(his).Pool = True
        game.Data.HistoricalUnitObj(his).CommanderName = "New officer"
        If game.Data.RegimeCounter > -1 Then game.Data.HistoricalUnitObj(his).TempRegime = 0
    End Sub
End Class
