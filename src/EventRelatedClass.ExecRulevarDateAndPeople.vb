Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Exec 31: sets rule variable nr to value. A datastring holding a number overrides value, so a
    ''' script can set fractions (RuleVar is a Single).
    ''' </summary>
    Public Sub ExecSetRulevar(ByVal nr As Integer, ByVal value As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If nr < 0 Or nr > game.Data.RuleVar.GetUpperBound(0) Then Exit Sub
        If Len(Trim(datastring)) > 0 AndAlso IsNumeric(Trim(datastring)) Then
            game.Data.RuleVar(nr) = CSng(Val(Trim(datastring)))
        Else
            game.Data.RuleVar(nr) = value
        End If
    End Sub

    ''' <summary>
    ''' Exec 153: sets the start date to day/month/year (ExecChangeDate2 shifts it instead). A value
    ''' of 0 or below keeps that part of the current date; the day is clamped to the month's length.
    ''' </summary>
    Public Sub ExecChangeDate(ByVal tday As Integer, ByVal tmonth As Integer, ByVal tyear As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim d, m, y As Integer
        d = game.Data.StartData.Day
        m = game.Data.StartData.Month
        y = game.Data.StartData.Year
        If tyear > 0 Then y = tyear
        If tmonth > 0 Then m = Math.Min(12, tmonth)
        If tday > 0 Then d = tday
        If y > 9999 Then y = 9999
        If d > Date.DaysInMonth(y, m) Then d = Date.DaysInMonth(y, m)
        game.Data.StartData = New Date(y, m, d)
    End Sub

    ''' <summary>
    ''' Exec 32: gives the location on hex x,y of the event map people ppl. With unitsToo = 1 the
    ''' troops of the units standing on that hex become ppl as well.
    ''' </summary>
    Public Sub ExecChangePeople(ByVal x As Integer, ByVal y As Integer, ByVal ppl As Integer, ByVal unitsToo As Integer, ByVal datastring As String)
        Dim tmap, loc, a, b, unr As Integer
        tmap = game.EditObj.EventMap
        If ppl < 0 Or ppl > game.Data.PeopleCounter Then Exit Sub
        If x < 0 Or y < 0 Then Exit Sub
        If x > game.Data.MapObj(tmap).MapWidth Or y > game.Data.MapObj(tmap).MapHeight Then Exit Sub
        loc = game.Data.MapObj(tmap).HexObj(x, y).Location
        If loc > -1 Then game.Data.LocObj(loc).People = ppl
        If unitsToo = 1 Then
            For a = 0 To game.Data.MapObj(tmap).HexObj(x, y).UnitCounter
                unr = game.Data.MapObj(tmap).HexObj(x, y).UnitList(a)
                For b = 0 To game.Data.UnitObj(unr).SFCount
                    game.Data.SFObj(game.Data.UnitObj(unr).SFList(b)).People = ppl
                Next
            Next
        End If
    End Sub

End Class
