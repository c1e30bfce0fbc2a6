' Builds an on-screen report of one regime's technology state and renders it through the IO_
' drawing helpers. The target regime comes from instance1id, or from the regime whose turn it is,
' and an apology page ends the call if that regime cannot be found. After an optional symbol stamp
' and a leader-voiced introduction, rows of a story string list are sorted into up to four headed
' sections. The section for each row depends on its type column and on the regime's progress value
' in the tech list. Every line is placed at a running y offset, so the order of the IO_ calls sets
' the layout, and each listed row carries a click area that opens a SE_Present event with its
' TECHID.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns nothing directly; the only result besides the drawn page is se1_ExecReturnValue,
    ''' which is set to 0 before any early exit.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_OtherRegimeTechnology(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim tN As String 'techName
        Dim techID As Integer 'the id of the tech
        Dim charID As Integer
        Dim teamID As Integer
        Dim regimeID As Integer
        Dim EventID As Integer
        Dim pText As String
        Dim xOffset As Integer
        Dim yOffset As Integer
        Dim iconnr As Integer
        Dim partnr As Integer
        Dim headline As String
        Dim spionageScore As Integer
        Dim reportQual As Integer
        Dim tech0Rnd As Integer
        Dim tech1Rnd As Integer
        Dim tech2Rnd As Integer
        Dim techAIAssign As Integer
        Dim secondList388Id As Integer
        Dim spionageMapId As Integer
        Dim techReport2 As Integer
        Dim Study As Integer
        Dim StudyPlus As Integer
        Dim EventText As String
        Dim ToRegNr As Integer
        Dim FromRegNr As Integer
        Dim StartY As Integer
        Dim [Type] As Integer
        Dim ToRegTechLevel As Integer
        Dim ListPic As Integer
        Dim pic As Integer
        Dim leaderListId As Integer
        Dim techNameListId As Integer

        Dim LibNameData As String = "SE_Data"
        ' Each CheckStringlistID call maps a list number inside the SE_Data library to a game-wide
        ' id, and GetStringListByID turns that id into the index used with game.Data.StringListObj
        ' below.
        Dim list144Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 144, 0, 0))
        game.EditObj.se1_ExecReturnValue = 0
        Dim techListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 187, 0, 0))
        Dim list388Id As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(LibNameData, 388, 0, 0))
        Dim storyListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 190, 0, 0))
        Dim list297Id As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(LibNameData, 297, 0, 0))
        Dim techLevelListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 143, 0, 0))
        Dim list123Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 123, 0, 0))
        Dim list160Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 160, 0, 0))
        Dim list157Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 157, 0, 0))
        Dim list210Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 210, 0, 0))
        Dim list196Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 196, 0, 0))
        Dim list148Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 148, 0, 0))
        Dim list275Id As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(LibNameData, 275, 0, 0))
        Dim list202Id As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(LibNameData, 202, 0, 0))
        Dim ioListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        '-=ins1id=-  RegimeID
        'ins2id isn't used
        regimeID = instance1id
        ' A non-positive instance1id means the report describes the regime whose turn it is.
        If (instance1id < 1) Then
            regimeID = game.Data.RegimeObj(game.Data.Turn).id
        End If
        ' teamID is a RegimeObj index rather than an id, and -1 means no regime has this id; the
        ' rest of the method indexes RegimeObj with it.
        teamID = game.HandyFunctionsObj.GetRegimeByID(regimeID)
        If (teamID = -1) Then
            ' Clearing first leaves the apology as the only content on the page.
            IO_AddClear()
            pText = "Sir," & vbNewLine & vbNewLine & "This Regime seems to exist no longer... our apologies."
            IO_AddText(pText, 0, 50, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Exit Sub
        End If

        '-=rnd0=-  the regime number of the regime the report describes
        tech0Rnd = teamID
        '-=rnd1=-  RegimeID of our Regime
        tech1Rnd = game.Data.RegimeObj(game.Data.Turn).id

        techAIAssign = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        secondList388Id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 388, 0, 0))
        'we need the spionage map for this to calculate the spionage score
        spionageMapId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 275, 0, 0))
        ' The recon value is keyed by the viewing regime's id and the described regime's id; Val
        ' then CInt turns a non-numeric entry into 0.
        spionageScore = CInt(Val(game.Data.StringListObj(spionageMapId).GetData3(0, tech1Rnd, 1, game.Data.RegimeObj(tech0Rnd).id, 2, "recon", 3)))
        'if the FoW is turned off, then we can have the full score independent of the spionage spy network quality
        If (game.Data.FOWOn = False) Then
            spionageScore = 999
        End If
        'same if we look at our own regime
        If (regimeID = game.Data.RegimeObj(game.Data.Turn).id) Then
            spionageScore = 999
        End If

        reportQual = CInt(Val(game.Data.StringListObj(techLevelListId).GetData(0, game.Data.RegimeObj(tech0Rnd).id, 1)))
        '-=rnd2=-  RegimeID of the regime the report describes
        tech2Rnd = game.Data.RegimeObj(tech0Rnd).id
        pText = game.Data.RegimeObj(tech0Rnd).Name
        ToRegNr = -1

        '- Draw the symbol as a stamp if the symbol is a real symbol
        IO_AddClear()
        ' InStr returns 0 when "trans." is absent, so the stamp is drawn only for symbol sprites
        ' without that substring. The symbol is inset 40 on each side of the stamp (510+40=550,
        ' and (240-160)/2=40), which centres it.
        If InStr(game.Data.RegimeObj(tech0Rnd).SymbolSpriteName, "trans.") < 1 Then
            '                 X    Y    W    H
            IO_AddTemporaryPic(510, 0, 240, 240, "shadow/interface/stamp1.png", Color.FromArgb(58, 0, 0, 0), 15)
            IO_AddTemporaryPic(550, 40, 160, 160, game.Data.RegimeObj(tech0Rnd).SymbolSpriteName, Color.FromArgb(58, 0, 0, 0), 15)
        End If

        '-=headline=-
        headline = pText & " Tech Report"
        ' The leader is looked up among rows whose column 1 is 30 and column 2 is this regime id,
        ' and column 0 is returned; a result below 1 triggers a second lookup with 32 in column 1.
        leaderListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibNameData, 184, 0, 0))
        charID = CInt(Val(game.Data.StringListObj(leaderListId).GetData2(1, 30, 2, regimeID, 0)))
        If charID < 1 Then
            charID = CInt(Val(game.Data.StringListObj(leaderListId).GetData2(1, 32, 2, regimeID, 0)))
        End If

        ' With a character, the intro is drawn with that character; because ToRegNr was set to -1
        ' above, the ElseIf branch runs whenever charID is below 1.
        If charID > 0 Then
            ToRegNr = Helper_GetCharacterId(regimeID, 5, charID, -1, -1)
            StartY = Helper_TextIntro(headline, 1, charID, 1)
        ElseIf ToRegNr < 1 Then
            StartY = Helper_TextIntro(headline, 0, -1, 1)
            ToRegNr = Helper_GetCharacterId(regimeID, 8, 0, 0, -1)
        End If
        partnr = ToRegNr
        pic = 0

        '-=paragraph=-

        '---introduction---
        xOffset = pic
        ' StartY is where Helper_TextIntro left off. The floor of 30 plus the 20 added next means
        ' a short intro still puts the body text at y 50 or lower.
        yOffset = Math.Max(StartY, 30)

        yOffset = yOffset + 20
        pText = "Sir," & vbNewLine & vbNewLine
        If regimeID = game.Data.RegimeObj(game.Data.Turn).id Then
            pText = pText & "Here we provide you with some complementary info on our own regime as well."
        Else
            pText = pText & "Spies and scientists have supplied us with some intell on Tech levels inside this regime."
        End If

        ' Adding the returned height makes the next block start right below the wrapped text,
        ' whatever its line count.
        yOffset = yOffset + IO_AddTextAndReturnHeight(pText, xOffset, yOffset, 800, IO_ColNr.Black, IO_FontNr.Regular)
        yOffset = yOffset + 10

        'first we show the tech fields already researched (Binary and Linear);
        'then those known but research in progress
        'and finally the fields known but never researched by that regime

        For Study = 1 To 4
            ' A fresh list on each pass means each section sorts and draws only its own rows.
            Dim list As New SimpleList
            ' Story-list columns used are 0 event id, 1 display text, 2 type and 3 tech id.
            For StudyPlus = 0 To game.Data.StringListObj(storyListId).Length
                EventID = CInt(Val(game.Data.StringListObj(storyListId).Data(StudyPlus, 0)))
                EventText = game.Data.StringListObj(storyListId).Data(StudyPlus, 1)
                [Type] = CInt(Val(game.Data.StringListObj(storyListId).Data(StudyPlus, 2)))
                techID = CInt(Val(game.Data.StringListObj(storyListId).Data(StudyPlus, 3)))

                tN = ""
                ' The value in column 2 of the tech list for this event and regime is forced to -1
                ' when FindRow2 finds no row, so a missing row is kept apart from a stored 0. For
                ' example, 100 with type 1 goes to pass 1, 40 with type 1 goes to pass 3, and 0
                ' with type 2 goes to pass 4; -1 matches none of passes 1 to 4.
                techReport2 = CInt(Val(game.Data.StringListObj(techListId).GetData2(0, EventID, 1, regimeID, 2)))
                If (game.Data.StringListObj(techListId).FindRow2(0, EventID, 1, regimeID) = -1) Then
                    techReport2 = -1
                End If

                If (techID > 0) Then

                    If (Study = 1) And (techReport2 >= 100) And ([Type] = 1) Then
                        ' The story-list row index is stored as the list Id so the drawing loop
                        ' can reread that row after sorting.
                        list.Add(StudyPlus, techID, 0, 0, 0, 0, 0, True, False)
                    End If
                    If (Study = 2) And (techReport2 > 0) And ([Type] = 2) Then
                        list.Add(StudyPlus, techID, 0, 0, 0, 0, 0, True, False)
                    End If
                    If (Study = 3) And (techReport2 >= 0) And (techReport2 < 100) And ([Type] = 1) Then
                        list.Add(StudyPlus, techID, 0, 0, 0, 0, 0, True, False)
                    End If
                    If (Study = 4) And (techReport2 = 0) And ([Type] = 2) Then
                        list.Add(StudyPlus, techID, 0, 0, 0, 0, 0, True, False)
                    End If
                    If (Study = 5) And (techReport2 < 0) And ([Type] = 1) Then
                        list.Add(StudyPlus, techID, 0, 0, 0, 0, 0, True, False)
                    End If
                    If (Study = 6) And (techReport2 < 0) And ([Type] = 2) Then
                        list.Add(StudyPlus, techID, 0, 0, 0, 0, 0, True, False)
                    End If
                Else
                    If Study = 7 Then list.Add(StudyPlus, techID, 0, 0, 0, 0, 0, True, False)
                End If
            Next StudyPlus

            ' Counter is -1 for an empty list, so a section's heading and spacing appear only when
            ' at least one row matched. Each heading adds 15 before it and 35 after it.
            If list.Counter > -1 Then
                yOffset = yOffset + 15
                If Study = 1 Then
                    IO_AddText("Researched Binary Tech Fields", 0, yOffset, 800, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                    yOffset = yOffset + 35
                End If

                If Study = 2 Then
                    IO_AddText("Researched Linear Tech Fields", 0, yOffset, 800, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                    yOffset = yOffset + 35
                End If
                If Study = 3 Then
                    IO_AddText("Known and Research-in-Progress Binary Tech Fields", 0, yOffset, 800, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                    yOffset = yOffset + 35
                End If

                If Study = 4 Then
                    IO_AddText("Known, but not researched, Linear Tech Fields", 0, yOffset, 800, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                    yOffset = yOffset + 35
                End If
                list.Sort()
                iconnr = -1
                ' ListPic is the SE_Present event that every row's click area triggers, passing
                ' the row's EventID under the key TECHID.
                ListPic = CheckGetEventByLib("SE_Present", 560, 0, 0)

                For StudyPlus = 0 To list.Counter
                    EventID = CInt(Val(game.Data.StringListObj(storyListId).Data(list.Id(StudyPlus), 0)))
                    EventText = game.Data.StringListObj(storyListId).Data(list.Id(StudyPlus), 1)
                    techID = CInt(Val(game.Data.StringListObj(storyListId).Data(list.Id(StudyPlus), 3)))
                    tN = ""
                    If techID > 0 Then
                        tN = game.Data.StringListObj(techNameListId).GetData(0, techID, 1)
                    End If
                    ' techReport2 now holds the tech-list row index instead of the value, so
                    ' FromRegNr can read column 2 straight from that row.
                    ToRegTechLevel = CInt(Val(game.Data.StringListObj(techListId).GetData2(0, EventID, 1, regimeID, 2)))
                    techReport2 = game.Data.StringListObj(techListId).FindRow2(0, EventID, 1, regimeID)
                    If (techReport2 = -1) Then
                        ToRegTechLevel = -1
                    End If

                    ' Passes 1 to 3 print the value with a percent sign at x 350 and lay a 600 by
                    ' 15 click area over the row; each row advances the layout by 20.
                    If (Study >= 1 And Study <= 3) And (ToRegTechLevel > -1) Then
                        FromRegNr = CInt(Val(game.Data.StringListObj(techListId).Data(techReport2, 2)))

                        IO_AddText(EventText, 0, yOffset, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        IO_AddText(FromRegNr.ToString & "%", 350, yOffset, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        IO_AddEventPic(0, yOffset, 600, 15, -1, "Click for detailed information", ListPic, "TECHID", EventID, 0)
                        yOffset = yOffset + 20
                    End If

                    ' Pass 4 rows have a stored value of 0, so only the name and the click area
                    ' are shown.
                    If (Study >= 4 And Study <= 6) Then
                        IO_AddText(EventText, 0, yOffset, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        IO_AddEventPic(0, yOffset, 600, 15, -1, "Click for detailed information", ListPic, "TECHID", EventID, 0)
                        yOffset = yOffset + 20
                    End If

                    If Study = 7 Then

                        IO_AddText(EventText, 0, yOffset, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        If techReport2 > -1 Then
                            FromRegNr = CInt(Val(game.Data.StringListObj(techListId).Data(techReport2, 2)))

                            IO_AddText(FromRegNr.ToString, 350, yOffset, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            IO_AddEventPic(0, yOffset, 600, 15, -1, "Click for detailed information", ListPic, "TECHID", EventID, 0)
                        End If
                        yOffset = yOffset + 20
                    End If

                Next StudyPlus
            End If
        Next Study

    End Sub

End Class
