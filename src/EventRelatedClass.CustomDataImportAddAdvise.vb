' Stores one advice text as rows in the string list at slotDecisionAdvise, each holding the
' decision id, j plus one, a number, the text and thirdParty. Text with # is split into number and
' sentence pairs, giving one row per pair; otherwise the whole text goes under a1.
Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass
    Public Sub CustomDataImport_AddAdvise(ByVal slotDecisionAdvise As Integer, ByVal decisionId As Integer, ByVal j As Integer, ByVal a1 As Integer, ByVal s1 As String, ByVal thirdParty As Integer)
        Try
            If InStr(s1, "#") > 0 Then
                Dim a As Integer
                Dim s As String
                Dim B As Integer
                Dim words() As String = s1.Split(New Char() {"#"c}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length > 0 Then
                    ' Pieces alternate number then text, so "3#Go left#12#Wait" gives rows 3 "Go
                    ' left." and 12 "Wait."; an odd piece count makes words(a + 1) fail into the
                    ' Catch, keeping rows already added.
                    For a = 0 To words.Length - 1 Step 2
                        B = Val(words(a))
                        s = words(a + 1)
                        ' Val gives 0 for non-numeric pieces, so only numbers 1 to 19 with text
                        ' over two characters are kept.
                        If B > 0 And B < 20 And s.Length > 2 Then
                            If Right(s, 1) = "." Or Right(s, 1) = "?" Or Right(s, 1) = "!" Then
                                'already ends with a dot or question mark or exclamation mark so dont add a dot
                            Else
                                s = s & "."
                            End If
                            game.Data.StringListObj(slotDecisionAdvise).AddRowWithData(decisionId.ToString, (j + 1).ToString, B.ToString, s, thirdParty.ToString)
                        Else
                            MsgBox("ERROR", , "Story import #-coding problem in part " & a.ToString & " of advise: " & s1)
                        End If
                    Next a
                Else
                    ' Reached when s1 holds only # characters.
                    game.Data.StringListObj(slotDecisionAdvise).AddRowWithData(decisionId.ToString, (j + 1).ToString, a1.ToString, s1, thirdParty.ToString)
                End If
            Else
                'no #-coding
                game.Data.StringListObj(slotDecisionAdvise).AddRowWithData(decisionId.ToString, (j + 1).ToString, a1.ToString, s1, thirdParty.ToString)
            End If
        Catch ex As Exception
            MsgBox("ERROR", , "Story import #-coding problem in advise: " & s1)
        End Try
    End Sub
End Class
