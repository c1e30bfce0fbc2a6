' Compares the nation's recorded size from the previous round with its average size over the
' rounds before that, and returns the ratio as a percentage. It reads rows of the SE_Data string
' list logged on the current turn. It returns 100 when there is no usable data.
Partial Public Class Shadow_Economic_AI
    Function GetWarSuccesPercentage() As Integer
        Dim StringListMarker As Integer
        StringListMarker = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 292, 0, 0))
        Dim Increment As Integer
        Dim RoundID As Integer
        Dim NationSize As Integer
        Dim CurrentNationSize As Integer = 100
        Dim AverageMarker As Integer
        Dim Total As Integer
        ' Only rows for the current turn tagged National and SizeHex count. Column 3 holds the
        ' round and column 4 the size.
        For Increment = 0 To data.StringListObj(StringListMarker).Length
            If CInt(Val(data.StringListObj(StringListMarker).Data(Increment, 1))) = data.Turn Then
                If data.StringListObj(StringListMarker).Data(Increment, 0) = "National" Then
                    If data.StringListObj(StringListMarker).Data(Increment, 2) = "SizeHex" Then
                        RoundID = CInt(Val(data.StringListObj(StringListMarker).Data(Increment, 3)))
                        NationSize = CInt(Val(data.StringListObj(StringListMarker).Data(Increment, 4)))
                        ' If several rows give the previous round, the last one wins. With no such
                        ' row the size stays 100.
                        If RoundID = data.Round - 1 Then
                            CurrentNationSize = NationSize
                        End If
                        ' This window runs from Round-10 to Round-2 inclusive, so at most nine
                        ' rounds. It leaves out the previous round.
                        If RoundID < data.Round - 1 And RoundID >= data.Round - 10 Then
                            Total += NationSize
                            AverageMarker += 1
                        End If
                    End If
                End If
            End If
        Next
        If AverageMarker > 0 Then
            Total = CInt(Total / AverageMarker)
        Else
            ' With no history the baseline is 100, so the result depends only on the current size.
            Total = 100
        End If
        If CurrentNationSize < 1 Then
            Return 100
        Else
            ' For example, an average of 80 and a current size of 40 give 200.
            GetWarSuccesPercentage = CInt((100 * Total) / CurrentNationSize)
        End If
        ' The ratio assigned above is what the function returns.
        Return GetWarSuccesPercentage
    End Function
End Class
