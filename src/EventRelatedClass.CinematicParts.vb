Partial Public Class EventRelatedClass

    ' The cinematic parts add rows to the cinematics list (RuleVar 971) in the layout that
    ' Helper_AddCinematic uses: page id, render mode, file or text, kind (2 picture box, 7 text box
    ' with title in column 8 and text in column 9), x, y, w, h, then columns 8 to 10. Positions are
    ' relative to the centred 1024 x 768 area, so xLeft (xCalc) is the left screen edge, xRight
    ' (xCalc2) the right one and yTop (yCalc) the top one.

    ''' <summary>
    ''' A title bar across the top right of the screen: the bar picture and the title on it.
    ''' </summary>
    Public Sub Helper_AddCinematic_Part_TopTitleBar(ByVal id As Integer, ByVal cinemList As Integer, ByVal xRight As Integer, ByVal yTop As Integer, ByVal title As String)
        Dim newGfx As String = "0"
        If game.HandyFunctionsObj.useNewGfxVidcom("", game.Data.Turn) = True Then newGfx = "1"
        Dim barX As Integer = xRight - 900
        Dim barY As Integer = yTop + 30
        game.Data.StringListObj(cinemList).AddRowWithData(id.ToString, "", "shadow/complex1/titlebar.png", "2", barX.ToString, barY.ToString, 900.ToString, 80.ToString, "", "0", newGfx, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        game.Data.StringListObj(cinemList).AddRowWithData(id.ToString, "", "", "7", (barX + 40).ToString, (barY + 16).ToString, 820.ToString, 50.ToString, title, "", newGfx, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
    End Sub

    ''' <summary>
    ''' The paper band along the bottom of the screen that the text parts write on. extraHeight
    ''' makes it that much taller.
    ''' </summary>
    Public Sub Helper_AddCinematic_Part_PaperBottomBar(ByVal id As Integer, ByVal cinemList As Integer, ByVal xLeft As Integer, ByVal extraHeight As Integer)
        Dim newGfx As String = "0"
        If game.HandyFunctionsObj.useNewGfxVidcom("", game.Data.Turn) = True Then newGfx = "1"
        Dim barH As Integer = 260 + extraHeight
        Dim barY As Integer = 768 + CInt((game.ScreenHeight - 768) / 2) - barH
        game.Data.StringListObj(cinemList).AddRowWithData(id.ToString, "", "shadow/complex1/paperbar.png", "2", xLeft.ToString, barY.ToString, game.ScreenWidth.ToString, barH.ToString, "", "0", newGfx, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
    End Sub

    ''' <summary>
    ''' The text of the page in a 1280 wide box centred on the paper band.
    ''' </summary>
    Public Sub Helper_AddCinematic_Part_Text(ByVal id As Integer, ByVal cinemList As Integer, ByVal xLeft As Integer, ByVal texty As String)
        Dim newGfx As String = "0"
        If game.HandyFunctionsObj.useNewGfxVidcom("", game.Data.Turn) = True Then newGfx = "1"
        Dim boxX As Integer = xLeft + CInt((game.ScreenWidth - 1280) / 2)
        Dim boxY As Integer = 768 + CInt((game.ScreenHeight - 768) / 2) - 230
        game.Data.StringListObj(cinemList).AddRowWithData(id.ToString, "", "", "7", boxX.ToString, boxY.ToString, 1280.ToString, 200.ToString, "", texty, newGfx, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
    End Sub

    ''' <summary>
    ''' The text of the page beside a portrait on the paper band. The portrait is of narratorId when
    ''' one is given (above 0), else of leaderId; the leader's name heads the text. charList is the
    ''' character list (SE_Data 196).
    ''' </summary>
    Public Sub Helper_AddCinematic_Part_TextWithPortrait(ByVal id As Integer, ByVal cinemList As Integer, ByVal charList As Integer, ByVal texty As String, ByVal leaderId As Integer, ByVal narratorId As Integer)
        Dim newGfx As String = "0"
        Dim regimeList, traitList, visualList, portraitChar, charRegimeId, regimeSlot, leaderGroupId, leaderStatus As Integer
        Dim portraitFile, leaderName As String
        Dim xLeft As Integer = CInt((game.ScreenWidth - 1024) / 2) * -1
        Dim boxX As Integer = xLeft + CInt((game.ScreenWidth - 1280) / 2)
        Dim boxY As Integer = 768 + CInt((game.ScreenHeight - 768) / 2) - 230

        If game.HandyFunctionsObj.useNewGfxVidcom("", game.Data.Turn) = True Then newGfx = "1"
        portraitChar = leaderId
        If narratorId > 0 Then portraitChar = narratorId
        regimeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
        traitList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 306, 0, 0))
        visualList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 310, 0, 0))
        portraitFile = ""
        If portraitChar > 0 And charList > -1 And regimeList > -1 And traitList > -1 And visualList > -1 Then
            charRegimeId = CInt(Val(game.Data.StringListObj(charList).GetData(0, portraitChar, 5)))
            leaderStatus = CInt(Val(game.Data.StringListObj(charList).GetData(0, portraitChar, 15)))
            regimeSlot = CInt(Val(game.Data.StringListObj(regimeList).GetData(0, charRegimeId, 2)))
            leaderGroupId = CInt(Val(game.Data.StringListObj(traitList).GetData(0, regimeSlot, 1)))
            If leaderStatus = 1 Then
                portraitFile = game.Data.StringListObj(visualList).GetData(0, leaderGroupId, 4)
            Else
                portraitFile = game.Data.StringListObj(visualList).GetData(0, leaderGroupId, 5)
            End If
        End If
        leaderName = ""
        If leaderId > 0 Then leaderName = Helper_GetCharacterName(leaderId)

        If Len(portraitFile) > 0 Then
            game.Data.StringListObj(cinemList).AddRowWithData(id.ToString, "", portraitFile, "2", boxX.ToString, (boxY - 10).ToString, 160.ToString, 220.ToString, "", "0", newGfx, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            boxX += 180
        End If
        game.Data.StringListObj(cinemList).AddRowWithData(id.ToString, "", "", "7", boxX.ToString, boxY.ToString, (1280 - 180).ToString, 200.ToString, leaderName, texty, newGfx, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
    End Sub

End Class
