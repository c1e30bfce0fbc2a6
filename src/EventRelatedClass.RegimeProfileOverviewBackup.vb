' Builds a regime profile overview screen and computes a defense rating adjustment from character
' values. Helper_GetRatingDefense scans the current-characters stringlist for rows matching a
' profile field with value 11 or 12, compares the regime's stored score for that character title
' against 50, and returns the summed adjustment with explanation text. The overview sub resolves
' several stringlists and prints the speaking character's intro. For each rating label of type 3
' it then prints the label, its total, a change icon carrying the source notes, and any stored
' penalty text. Both use game.Data.Turn to pick the active regime.
Imports System.Math
Imports SharpDX
Imports ICSharpCode.SharpZipLib.Zip


Partial Public Class EventRelatedClass


  ''' <summary>
  ''' Returns a one-row list: its text has one line per adjustment and its number is their sum. If
  ''' nothing matches, it holds an empty string and 0.
  ''' </summary>
  Public Function Helper_GetRatingDefense(profileField As String) As SimpleStringList
    'Returns:           0 - Profile value for defense which is affected by some value

    Dim i, profile_val, cValue As Integer
    Dim cTitle, cIdent As String
    Dim penaltyStr, penaltyTitle As String
    Dim penalty As Integer
    Dim r_id As Integer
    Dim stlCurChars As Integer

    Dim stlCurSkills As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))
    stlCurChars = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 256, 0, 0))
    penalty = 0
    Dim output As New SimpleStringList
    r_id = game.Data.RegimeObj(game.Data.Turn).id
    penaltyStr = ""

    '*** Goes through each character from CurChars
    For i = 0 To game.Data.StringListObj(stlCurChars).Length
      ' Column 0 is the character title, column 1 the ident compared with profileField, and column
      ' 2 the numeric value. Val turns non-numeric text into 0, so such rows never pass the >= 11
      ' test.
      cTitle = game.Data.StringListObj(stlCurChars).Data(i, 0)
      cIdent = game.Data.StringListObj(stlCurChars).Data(i, 1)
      cValue = Val(game.Data.StringListObj(stlCurChars).Data(i, 2))

      ' The ident match ignores case. Values above 12 still pass this test but add nothing,
      ' because only 11 and 12 have branches below.
      If LCase(cIdent) = LCase(profileField) And cValue >= 11 Then 'Good/bad attitude/charisma
        ' The score is looked up by regime id in column 0 and character title in column 1, and
        ' read from column 2.
        profile_val = Val(game.Data.StringListObj(stlCurSkills).GetData2(0, r_id, 1, cTitle, 2))

        'Check to see if the skill is below 50 for good skills or above 50 for bad
        Dim vari As Integer = 0
        If cValue = 11 And profile_val < 50 Then 'Low good skills maximum cap
          ' Half the shortfall below 50, rounded to even when stored as Integer. Profile 30 gives
          ' 10, 45 gives 2.5 rounded to 2, and 43 gives 3.5 rounded to 4.
          vari = (50 - profile_val) / 2
          penaltyTitle = "low " & cTitle
          penalty += vari
        ElseIf cValue = 12 And profile_val > 50 Then 'High bad skills maximum cap
          ' Half the excess above 50 with the same rounding: profile 71 gives 10.5 rounded to 10.
          vari = (profile_val - 50) / 2
          penaltyTitle = "hight " & cTitle
          penalty += vari
        End If
        ' vari stays 0 when neither branch applies or the half-difference rounds to 0 (profile 49
        ' gives 0.5 rounded to 0), so no text line is added.
        If vari > 0 Then
          ' The newline only separates entries, so there is no leading or trailing blank line.
          If penaltyStr.Length > 0 Then penaltyStr &= vbNewLine
          penaltyStr &= "Maximum points of " & cIdent & " have been increased with " & "+" & vari.ToString & " due to " & penaltyTitle & "."
        End If
      End If
    Next

    ' The explanation text goes in the text slot and the summed penalty in the first numeric slot.
    output.Add(penaltyStr, penalty, 0, 0, 0, 0, 0, True, False)

    Return output
  End Function


  Public Sub ExecHardcodedStory_Secretary_RegimeProfileOverview_Backup(storyId As Integer, instance1id As Integer, instance2id As Integer)  'Secretary_RegimeProfileOverview
    'DESC: Overview of our profile.

    Dim EO_db As String = "SE_Data"
    Dim c_id, pic As Integer
    Dim e As Integer
    Dim diff As Integer
    Dim penalty, penaltyTotal As Integer
    Dim s As String
    Dim sourceTitle As String
    Dim penaltyStr As String
    Dim rcID As Integer
    Dim cID As String
    Dim vl As Integer
    Dim pcName As String
    Dim notes As SimpleList
    Dim talkerTitle, talkerName, talkerSurname, talkerJobTitle As String

    Dim id_cparam As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
    ' The regime whose turn it is; every lookup below is keyed by this id.
    Dim r_id As Integer = game.Data.RegimeObj(game.Data.Turn).id

    Dim stlProfileCategory As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EO_db, 191, 0, 0))
    Dim stlCharacter As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EO_db, 196, 0, 0))
    Dim stlLabels As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EO_db, 204, 0, 0))
    Dim stlProfileTotalsHistory As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EO_db, 210, 0, 0))
    Dim stlProfileTotals As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EO_db, 255, 0, 0))
    Dim stlProfileTotalsPenaltyHistory As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EO_db, 184, 0, 0))
    Dim stlProfileTopCandidates As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EO_db, 185, 0, 0))
    Dim stlProfileTotalsPenaltyHistoryBreakdown As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EO_db, 189, 0, 0))
    Dim stlPersonalOpinion As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EO_db, 188, 0, 0))
    Dim stlSource As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(EO_db, 257, 0, 0)) 'This is for source related stringlists
    Dim stlRatingLabels As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(EO_db, 291, 0, 0))

    ' The returned character id is the row key for the title and name lookups that follow.
    c_id = Helper_GetCharacterId(r_id, 8, 0, 0, -1)
    notes = New SimpleList

    ' Get talker details
    talkerTitle = game.Data.StringListObj(stlCharacter).GetData(0, c_id, 2)
    talkerName = game.Data.StringListObj(stlCharacter).GetData(0, c_id, 3)
    talkerSurname = game.Data.StringListObj(stlCharacter).GetData(0, c_id, 4)
    talkerJobTitle = Helper_GetCharacterJobTitle(c_id, False, False)

    ' Text intro
    s = "Regime profile overview"
    Helper_TextIntro(s, 0, -1, 0)

    Dim talkerFullName As String = talkerName & " " & talkerSurname
    ' Text body
    Dim stepY As Integer = 100

    s = "Sir," & vbCrLf & vbCrLf
    s &= "Here is an overview of our profile."
    ' The body text starts 100 pixels down. Each later section moves stepY further down.
    IO_AddText(s, 0, stepY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


    ' Attitude Ratings
    stepY += 80
    pcName = "" ' Reset var
    talkerTitle = "" ' Reset var
    talkerName = "" ' Reset var
    Dim foundPenaltyRows As Integer = 0

    ' Only label rows with 3 in column 1 are listed. Each listed row adds 20 pixels of height.
    For e = 0 To game.Data.StringListObj(stlRatingLabels).Length ' Go through all rows in this category
      If CInt(Val(game.Data.StringListObj(stlRatingLabels).Data(e, 1))) = 3 Then
        cID = game.Data.StringListObj(stlRatingLabels).Data(e, 0)
        penaltyStr = game.Data.StringListObj(stlRatingLabels).Data(e, 3)
        penaltyTotal = Val(game.Data.StringListObj(stlRatingLabels).Data(e, 4))
        ' The shown total comes from the same list Helper_GetRatingDefense reads, keyed by regime
        ' and label.
        vl = Val(game.Data.StringListObj(stlProfileTotalsHistory).GetData2(0, r_id, 1, cID, 2))

        ' Attitude Ratings LABEL
        foundPenaltyRows += +1
        IO_AddText(cID, 0, stepY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(vl.ToString, 400, stepY, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        ' DESCRIPTION - REASON FOR ACTION
        sourceTitle = ""
        ' Gathers every source note for this regime and label, joined by newlines, and passes them
        ' with the icon.
        For rcID = 0 To game.Data.StringListObj(stlSource).Length ' Go through all rows in this category
          If CInt(Val(game.Data.StringListObj(stlSource).Data(rcID, 0))) = r_id AndAlso game.Data.StringListObj(stlSource).Data(rcID, 1) = cID Then
            If sourceTitle.Length > 0 Then sourceTitle &= vbNewLine
            sourceTitle &= game.Data.StringListObj(stlSource).Data(rcID, 3)
          End If
        Next

        ' Get penalty value
        penalty = Val(game.Data.StringListObj(stlProfileTotals).GetData2(0, r_id, 1, cID, 2))
        ' The sign of the difference chooses the icon. With vl 60 and penalty 65, diff is -5, so
        ' the first picture is drawn with "5" beside it. Equal values draw the third picture with
        ' no number.
        diff = vl - penalty
        If diff < 0 Then
          pic = game.Data.FindEventPic("", 9, "SE_Present")
          IO_AddEventPic(450, stepY + 5, 15, 15, pic, sourceTitle, -1)
          IO_AddText(Abs(diff).ToString, 465, stepY + 7, 100, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        ElseIf diff > 0 Then
          pic = game.Data.FindEventPic("", 8, "SE_Present")
          IO_AddEventPic(450, stepY + 5, 15, 15, pic, sourceTitle, -1)
          IO_AddText(Abs(diff).ToString, 465, stepY + 7, 100, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        Else
          pic = game.Data.FindEventPic("", 11, "SE_Present")
          IO_AddEventPic(450, stepY + 5, 15, 15, pic, sourceTitle, -1)
        End If

        ' REASON FOR PENALTY - continue action
        If penaltyTotal > 0 And penaltyStr.Length > 0 Then
          ' Penalty text is shown only when the label row has both a non-empty reason and a
          ' positive amount.
          s = penaltyStr & " +" & penaltyTotal.ToString
          IO_AddText(s.ToString, 520, stepY + 7, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        End If

        ' Advances only for listed rows, so skipped labels leave no gaps.
        stepY += 20
      End If
    Next

    ' Text extro
    stepY += 20
    ' The closing text is placed 20 pixels below the last rating row.
    s = Helper_TextExtro(0, -1)
    IO_AddText(s, 0, stepY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

  End Sub
End Class
