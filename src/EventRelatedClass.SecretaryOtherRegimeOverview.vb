' Builds the secretary's overview page for one regime, either the player's own or another, as a
' single long procedure that draws onto a cleared page. It resolves the regime to a slot and stops
' with an apology when no slot is found. Otherwise it reads relation, diplomacy, vote and profile
' values from many string lists keyed by regime ids. A recon level, forced to 999 when fog of war
' is off or the regime is the player's own, decides how much of each section appears and what is
' replaced by "Unknown". Sections are drawn top to bottom by moving a shared yy cursor, with
' baseY2 marking the top of each block so side columns can restart there, and a raw data dump is
' appended last in debug mode.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' instance1id picks the regime to describe, and any value below 1 means the regime whose turn
    ''' it is. Results go only to the IO page and to se1_ExecReturnValue, which stays 0 on every
    ''' path.
    ''' </summary>
    Sub ExecHardcodedStory_Secretary_OtherRegimeOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        'Parameters
        'instance1id: regime id of regime whose details we look at


        Dim SE_DataName As String = "SE_Data"
        Dim stringlistID, x, z As Integer
        ' Every list handle is obtained in two steps: CheckStringlistID turns a library name and
        ' number into an id, and GetStringListByID turns that id into the index used with
        ' game.Data.StringListObj.
        stringlistID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 144, 0, 0))
        ' Set before the early return for a vanished regime, so that path also leaves 0.
        game.EditObj.se1_ExecReturnValue = 0

        Dim culturesList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(SE_DataName, 388, 0, 0))
        Dim regimeCulture As Integer
        regimeCulture = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 190, 0, 0))

        Dim culturespyList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 306, 0, 0))
        Dim culture2stateList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(SE_DataName, 310, 0, 0))
        Dim pactList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(SE_DataName, 297, 0, 0))
        Dim cultureinfoList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 308, 0, 0))
        Dim dipList2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 143, 0, 0))
        Dim regimeinfoList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 123, 0, 0))
        Dim professionList2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 160, 0, 0))
        Dim militaryList2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 157, 0, 0))
        Dim graphRegList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 210, 0, 0))
        Dim characterRegimeList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 196, 0, 0))
        Dim cultureRegList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 387, 0, 0))
        Dim genelist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 148, 0, 0))
        Dim UnitDefList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 200, 0, 0))
        Dim UnitTypeList As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(SE_DataName, 406, 0, 0))
        Dim recon As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(SE_DataName, 275, 0, 0))
        Dim regimeprofileList As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(SE_DataName, 202, 0, 0))
        Dim pagecode, currentregimeid, characterId As Integer


        pagecode = CheckStringlistID("SE_IO", 158, 0, 0)


        ' currentregimeid holds the regime id, not the slot, and is the key for almost every
        ' lookup below. isOwnRegime changes the layout: "You" as leader, no mood rows, stats kept
        ' in the left column, and the peace and unclear minor lists built only for it.
        currentregimeid = instance1id
        Dim isOwnRegime As Boolean = False
        If (instance1id < 1) Then
            currentregimeid = game.Data.RegimeObj(game.Data.Turn).id
            isOwnRegime = True
        End If

        ' GetRegimeByID maps an id to its slot in RegimeObj. -1 means no regime has that id, which
        ' the next branch reports as a regime that no longer exists.
        Dim regSlot As Integer = game.HandyFunctionsObj.GetRegimeByID(currentregimeid)

        Dim xx, yy As Integer
        ' Nothing else is drawn in this case. The page is cleared first so no earlier content
        ' remains under the apology.
        If (regSlot = -1) Then
            IO_AddClear()
            xx = 0
            yy = 50
            Dim deadText As String
            deadText = "Sir," & vbCrLf & vbCrLf & "This Regime seems to exist no longer... our apologies."
            IO_AddText(deadText, xx, yy, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Exit Sub
        End If


        Dim targetregimeid As Integer
        ' Despite its name, targetregimeid is a slot index into RegimeObj with the same value as
        ' regSlot, while targetregId further down holds the actual id.
        targetregimeid = regSlot


        Dim playerid As Integer
        ' playerid is the id of the regime whose turn it is. When instance1id is below 1 it equals
        ' currentregimeid.
        playerid = game.Data.RegimeObj(game.Data.Turn).id


        Dim pageStringlist, regId As Integer

        ' pageStringlist and cultureregsl resolve the same list numbers as characterRegimeList and
        ' culturesList above, so reads through either name hit the same data.
        pageStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim cultureregsl As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 388, 0, 0))


        ' relationStringlist resolves the same list number as recon, so the recon level and the
        ' relation keys below come from one list.
        Dim relationStringlist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 275, 0, 0))


        Dim maxLevel As Integer
        Dim info As Double
        Dim productivity, i, j As Integer

        ' Recon level of the player on this regime: the row with the player id, the target id and
        ' the key "recon" in its first three columns, value taken from column 3. Every gate below
        ' compares against it, with thresholds 1, 2, 3, 4, 5, 6, 10, 12, 30 and 50.
        maxLevel = Val(game.Data.StringListObj(relationStringlist).GetData3(0, playerid, 1, game.Data.RegimeObj(targetregimeid).id, 2, "recon", 3))
        ' With fog of war off, 999 clears every threshold, so all sections show fully and spy
        ' counts are exact.
        If (game.Data.FOWOn = False) Then
            maxLevel = 999
        End If
        ' Compared by id, so this also applies when instance1id names the player's own regime
        ' explicitly, although isOwnRegime then stays False and the page keeps the layout used for
        ' other regimes.
        If (currentregimeid = game.Data.RegimeObj(game.Data.Turn).id) Then
            maxLevel = 999
        End If


        Dim regSize As Integer
        Dim editPops As String
        ' regSize comes from column 1 of dipList2 for this regime. The code reads 1 as a major
        ' regime and 2 as a minor one, handles 4 separately in the mood logic, and requires
        ' exactly 1 for most sections.
        regSize = Val(game.Data.StringListObj(dipList2).GetData(0, game.Data.RegimeObj(targetregimeid).id, 1))


        Dim targetregId, leaderId, applysig As Integer


        targetregId = game.Data.RegimeObj(targetregimeid).id
        Dim targetRegimeName As String
        targetRegimeName = game.Data.RegimeObj(targetregimeid).Name
        ' applysig starts at -1, so the fallback branch further down always draws the intro when
        ' no speaking character was found.
        applysig = -1
        Dim myRegMode_ As String


        Dim regRel As Integer
        ' Relation values are read in two directions. Rows keyed player then target (relation,
        ' diprel, diptrade, dipres, dippact) give the player's side, while aiIntention, dipClear,
        ' aiStoryMode, aiLove and aiHatred come from rows keyed target then player.
        regRel = Val(game.Data.StringListObj(recon).GetData3(0, playerid, 1, currentregimeid, 2, "relation", 3))
        Dim popularity As Integer
        popularity = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "popularity", 2))

        Dim word As Integer = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "word", 2))

        Dim aiIntention As Integer = Val(game.Data.StringListObj(recon).GetData3(0, currentregimeid, 1, playerid, 2, "aiIntention", 3))
        Dim dipRel, dipTrade, dipRes, dipPact As Integer
        dipRel = Val(game.Data.StringListObj(recon).GetData3(0, playerid, 1, currentregimeid, 2, "diprel", 3))
        dipTrade = Val(game.Data.StringListObj(recon).GetData3(0, playerid, 1, currentregimeid, 2, "diptrade", 3))
        dipRes = Val(game.Data.StringListObj(recon).GetData3(0, playerid, 1, currentregimeid, 2, "dipres", 3))
        dipPact = Val(game.Data.StringListObj(recon).GetData3(0, playerid, 1, currentregimeid, 2, "dippact", 3))
        Dim diplo_Tariff, diplo_TariffX As Integer
        ' Tariffs come from pactList rows with the player id in column 0 and the target id in
        ' column 1. Column 2 is shown as the tariff on imports from them and column 3 as the
        ' tariff on exports to them.
        diplo_Tariff = Val(game.Data.StringListObj(pactList).GetData2(0, playerid, 1, currentregimeid, 2))
        diplo_TariffX = Val(game.Data.StringListObj(pactList).GetData2(0, playerid, 1, currentregimeid, 3))

        ' A positive master or protector id turns the intro sentence into vassal or protectorate
        ' wording. The slots are resolved here but are only used when the matching id is positive.
        Dim protectorId As Integer = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "protector", 2))
        Dim masterId As Integer = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "master", 2))

        Dim masterRegId As Integer = game.HandyFunctionsObj.GetRegimeByID(masterId)
        Dim protectorRegId As Integer = game.HandyFunctionsObj.GetRegimeByID(protectorId)

        Dim diplo_Clear As Integer = Val(game.Data.StringListObj(recon).GetData3(0, currentregimeid, 1, playerid, 2, "dipClear", 3))
        Dim aiStoryMode As Integer = Val(game.Data.StringListObj(recon).GetData3(0, currentregimeid, 1, playerid, 2, "aiStoryMode", 3))
        Dim aiLove As Integer = Val(game.Data.StringListObj(recon).GetData3(0, currentregimeid, 1, playerid, 2, "aiLove", 3))
        Dim aiHatred As Integer = Val(game.Data.StringListObj(recon).GetData3(0, currentregimeid, 1, playerid, 2, "aiHatred", 3))


        Dim voteSystem, votePop, voteWorker, voteSoldier, voteLeader, voteLast, votePeriod As Integer

        voteSystem = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "voteSystem", 2))
        votePop = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "votePop", 2))
        voteWorker = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "voteWorker", 2))
        voteSoldier = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "voteSoldier", 2))
        voteLeader = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "voteLeader", 2))
        voteLast = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "voteLast", 2))
        votePeriod = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "votePeriod", 2))


        Dim indexSenate, indexParliament, obedience, intendedRegimeLeaderMode, intendedRegimeDes As Integer

        ' FindRow2 returns a row index, or -1 when no row of culturesList pairs this regime with
        ' the given fixed code. Only whether such a row exists matters, and that becomes the three
        ' show flags below. obedience is later reused as a ranking score.
        indexParliament = Val(game.Data.StringListObj(culturesList).FindRow2(1, 11, 0, currentregimeid))
        indexSenate = Val(game.Data.StringListObj(culturesList).FindRow2(1, 28, 0, currentregimeid))
        obedience = Val(game.Data.StringListObj(culturesList).FindRow2(1, 29, 0, currentregimeid))
        Dim showParliament, showSenate, showBolitic As Boolean
        ' More than one flag can be set. The intro prints a line for each one, while the
        ' political-system heading further down keeps the last one set, so Politburo wins over
        ' Senate and Senate over Parliament.
        If (indexParliament > -1) Then showParliament = True
        If (indexSenate > -1) Then showSenate = True
        If (obedience > -1) Then showBolitic = True

        Dim colX As Integer

        ' Everything drawn after this call lands on the freshly cleared page, so it must come
        ' before any IO_Add call.
        IO_AddClear()


        ' InStr is 1-based and returns 0 when "trans." is absent, so the stamp and the regime
        ' symbol are drawn only for symbols without that text in their sprite name.
        If (InStr(game.Data.RegimeObj(targetregimeid).SymbolSpriteName, "trans.") < 1) Then
            IO_AddTemporaryPic(510, 0, 240, 240, "shadow/interface/stamp1.png", Color.FromArgb(58, 0, 0, 0), 15)
            IO_AddTemporaryPic(550, 40, 160, 160, game.Data.RegimeObj(targetregimeid).SymbolSpriteName, Color.FromArgb(58, 0, 0, 0), 15)
        End If


        Dim headline As String
        headline = targetRegimeName & " Overview"


        Dim locationCharacterRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 184, 0, 0))
        ' The speaking character is the column-0 value of the locationCharacterRegime row with 30
        ' in column 1 and this regime in column 2. If that gives nothing positive, the row with 32
        ' in column 1 is tried.
        characterId = Val(game.Data.StringListObj(locationCharacterRegime).GetData2(1, 30, 2, currentregimeid, 0))
        If (characterId < 1) Then characterId = Val(game.Data.StringListObj(locationCharacterRegime).GetData2(1, 32, 2, currentregimeid, 0))


        ' Helper_TextIntro draws the headline, receiving the character id when one was found or -1
        ' otherwise. It returns the y position where body text starts.
        If (characterId > 0) Then
            applysig = Helper_GetCharacterId(currentregimeid, 5, characterId, -1, -1)
            yy = Helper_TextIntro(headline, 1, characterId, 1)
        Else
            If (applysig < 1) Then
                yy = Helper_TextIntro(headline, 0, -1, 1)
                applysig = Helper_GetCharacterId(currentregimeid, 8, 0, 0, -1)
            End If
        End If

        '…………………Left Column…………………
        colX = 0
        xx = colX
        ' Keeps the body at y 30 or lower on the page even if the intro returns a smaller value,
        ' then leaves a 20-pixel gap.
        yy = Math.Max(yy, 30)


        yy += 20

        Dim text As String = "Sir," & vbCrLf & vbCrLf
        Dim regType As String

        Dim regType_f As String
        ' Label priority is master, then protector, then size, so a vassal that also has a
        ' protector is described only as a vassal.
        If (masterId > 0) Then
            regType_f = game.Data.RegimeObj(masterRegId).Name & " Vassal"
        ElseIf (protectorId > 0) Then
            regType_f = game.Data.RegimeObj(protectorRegId).Name & " Protecorate"
        ElseIf (regSize = 1) Then
            regType_f = "Major Regime"
        ElseIf (regSize = 2) Then
            regType_f = "Minor Regime"
        End If
        Dim genreligion, culture As Integer
        Dim culturetext As String


        ' Only sizes up to 2 get the type sentence. Larger sizes go straight to culture and player
        ' type.
        If (regSize <= 2) Then text = text & targetRegimeName & " is a " & regType_f & ". " & vbCrLf

        Dim culture2 As Integer = 0
        Dim genreligion2 As Integer = 0

        ' Culture details need recon 2. The culture id in column 2 of dipList2 leads to a value in
        ' culturespyList, which names a culture type in culture2stateList; for example a stored
        ' "abc" becomes "Its culture type is Abc. ". A value below 1 drops the sentence.
        ' genreligion and culture keep these values for the alien block and stay 0 when recon is
        ' below 2.
        If (maxLevel >= 2) Then
            culture2 = Val(game.Data.StringListObj(dipList2).GetData(0, currentregimeid, 2))
            genreligion2 = Val(game.Data.StringListObj(culturespyList).GetData(0, culture2, 1))
            culturetext = game.Data.StringListObj(culture2stateList).GetData(0, genreligion2, 1)
            If culturetext.Length >= 2 Then culturetext = Left(culturetext, 1).ToUpper & Mid(culturetext, 2)
            culturetext = "Its culture type is " & culturetext & ". "
            genreligion = genreligion2
            culture = culture2
            If (genreligion2 < 1) Then
                culturetext = ""
            End If
            text = text & culturetext
        End If
        If (game.Data.RegimeObj(regSlot).AI = True) Then
            text = text & "It is played by an AI."
        Else
            text = text & "It is played by a Human Player."
        End If

        ' Political lines appear only for majors while politics is enabled. The system name comes
        ' from republicaObj by regime id, followed by one line per set show flag.
        If (Helper_PolticsEnabled() = True And regSize = 1) Then
            Dim tmpGovName As String = republicaObj.Helper_GetSystemName(targetregId)
            text = text & vbCrLf & "Its political system is: '" & tmpGovName & "'. "
            If (showParliament = True) Then
                text = text & vbCrLf & "Its political body is 'Parliament'."
            End If
            If (showSenate = True) Then
                text = text & vbCrLf & "Its political body is 'Senate'."
            End If
            If (showBolitic = True) Then
                text = text & vbCrLf & "Its political body is 'Politburo'."
            End If
        End If


        ' The returned height advances the cursor. Every multi-line block uses this pattern so
        ' that following text never overlaps wrapped lines.
        yy += IO_AddTextAndReturnHeight(text, xx, yy, 800, IO_ColNr.Black, IO_FontNr.Regular)

        Dim baseY2 As Integer

        ' The key-information block needs recon 1. baseY2 records its top so the stats column and
        ' the next section are placed relative to it, not to wherever the left column ended.
        If (maxLevel >= 1) Then
            yy += 10
            yy += IO_AddTextAndReturnHeight("Key Information", xx, yy, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            yy += 10
            baseY2 = yy
            text = ""

            Dim regMode As String = "UNKNOWN"
            Dim regMode2 As Integer = 1
            ' RegimeRel of the turn regime toward this slot: 1 is treated as peace, and the AI
            ' story mode refines it to allies, friends, cold, blackmail or hostile, with any other
            ' mode keeping "PEACE". When not at peace, a minor shows WAR only if dipClear is 1,
            ' size 4 always shows UNCLEAR, and every other case shows WAR.
            If (game.Data.RegimeObj(game.Data.Turn).RegimeRel(regSlot) = 1) Then
                regMode = "PEACE"
                regMode2 = 1
                If (aiStoryMode = 1) Then regMode = "ALLIES"

                If (aiStoryMode = 2) Then regMode = "FRIENDS"
                If (aiStoryMode = 3) Then regMode = "COLD" : regMode2 = 3
                If (aiStoryMode = 4) Then regMode = "BLACKMAIL" : regMode2 = 3
                If (aiStoryMode = 5) Then regMode = "HOSTILE" : regMode2 = 2
            ElseIf (regSize = 2) Then
                If (diplo_Clear = 1) Then regMode = "WAR" : regMode2 = 2 Else regMode = "UNCLEAR" : regMode2 = 2
            ElseIf (regSize = 4) Then
                regMode = "UNCLEAR" : regMode2 = 2
            Else
                regMode = "WAR" : regMode2 = 2
            End If

            ' The leader is identified only from recon 2. A leaderId of -1 gives the "Unknown
            ' Leader" label and the grey placeholder instead of a portrait.
            If (maxLevel >= 2) Then
                leaderId = game.EventRelatedObj.Helper_GetCharacterId(currentregimeid, 11, currentregimeid, 0, -1)
            Else
                leaderId = -1
            End If

            Dim leaderName As String = ""
            Dim leaderFirstName, leaderLastName As String
            myRegMode_ = ""
            If (leaderId > 0) Then
                ' For a known leader, the name comes from columns 3 and 4 of characterRegimeList.
                ' Column 10 of dipList2 for this regime supplies a prefix whose first letter is
                ' capitalised when it has at least two characters, so "abc" with "First Last"
                ' gives "Abc First Last".
                intendedRegimeLeaderMode = Val(game.Data.StringListObj(characterRegimeList).GetData(0, leaderId, 12))
                regType_f = game.Data.StringListObj(characterRegimeList).GetData(0, leaderId, 2)
                leaderFirstName = game.Data.StringListObj(characterRegimeList).GetData(0, leaderId, 3)
                leaderLastName = game.Data.StringListObj(characterRegimeList).GetData(0, leaderId, 4)
                editPops = game.Data.StringListObj(dipList2).GetData(0, currentregimeid, 10)
                If (editPops.Length >= 2) Then editPops = Left(editPops, 1).ToUpper & Mid(editPops, 2)
                myRegMode_ = editPops
                leaderName = leaderFirstName & " " & leaderLastName
            End If

            If (leaderId = -1) Then
                leaderName = "Unknown Leader"
            End If

            ' myRegMode_ was emptied at the start of this block, so only a found leader can
            ' receive the prefix.
            If (myRegMode_.Length > 0) Then leaderName = myRegMode_ & " " & leaderName

            ' Both portrait calls show the leader to the turn regime. Only with super-admin rights
            ' does the portrait carry the "CHARID" parameter and a command code from the
            ' SE_Present library; the normal call passes an empty parameter and -1 as the command.
            If (leaderId > 0) Then
                If (game.SuperAdminRights = True) Then
                    Dim cmdcode As Integer = game.EventRelatedObj.CheckGetEventByLib("SE_Present", 531, 0, 0)
                    Helper_AddPortraitUdsCode(leaderId, 0 + xx, yy, 100, 140, game.Data.RegimeObj(game.Data.Turn).id, 0, "CHARID", leaderId, cmdcode, False, leaderName, "", -9999, 0)
                Else
                    Helper_AddPortraitUdsCode(leaderId, 0 + xx, yy, 100, 140, game.Data.RegimeObj(game.Data.Turn).id, 0, "", 0, -1, False, leaderName, "", -9999, 0)
                End If
            Else
                ' The placeholder has the same 100 by 140 size as the portrait, so the text column
                ' lines up the same way with or without a picture.
                IO_AddTemporaryPic(0 + xx, yy, 100, 140, "shadow/random/whiteblock4.png", Color.FromArgb(150, 155, 155, 155), 0)
            End If


            ' Text starts 140 pixels right of the portrait's left edge, which leaves 40 pixels
            ' after the 100-wide picture.
            xx += 140

            IO_AddText("Leader:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            ' For the own regime the name is replaced by "You" and drawn 60 pixels closer to its
            ' label than for other regimes.
            If (isOwnRegime = True) Then
                leaderName = "You"
            End If
            If (isOwnRegime = True) Then
                IO_AddText(leaderName, xx + 140, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Else
                IO_AddText(leaderName, xx + 200, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If

            ' Mood and relation rows exist only for other regimes. The two 20-pixel steps leave a
            ' blank line under the leader.
            If (isOwnRegime = False) Then
                yy += 20

                yy += 20
                ' Title-cases the mood, so "BLACKMAIL" becomes "Blackmail".
                regMode = Left(regMode, 1).ToUpper & Mid(regMode, 2).ToLower
                IO_AddText("Mood:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(regMode, xx + 200, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 20
                text = regRel.ToString
                IO_AddText("Relation:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 200, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If


            ' Desired relation is aiIntention plus noise that shrinks as recon rises. The seed is
            ' GameID times the regime id, so a regime shows the same value each time the page
            ' opens in one game. Next excludes its upper bound: recon 10 draws 10 to 89, an offset
            ' of -40 to +39; recon 40 draws 40 to 59; from recon 50 the only value is 50, so
            ' aiIntention shows exactly. The result is clamped to 0–100.
            If (maxLevel >= 10 And regSize = 1 And isOwnRegime = False) Then
                Dim ran As New System.Random(game.Data.GameID * currentregimeid)
                info = ran.Next(Math.Min(50, maxLevel), Math.Max(51, 100 - maxLevel))
                intendedRegimeDes = aiIntention - 50 + info
                If (intendedRegimeDes > 100) Then intendedRegimeDes = 100
                If (intendedRegimeDes < 0) Then intendedRegimeDes = 0
                yy += 20
                text = intendedRegimeDes.ToString
                IO_AddText("Desired Relation:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 200, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If

            ' The alien block applies only to minor regimes whose culture-type value lies between
            ' 121 and 129. genreligion is set only from recon 2, so below that level the block
            ' never appears.
            If regSize = 2 And genreligion >= 121 And genreligion <= 129 Then
                Dim techlvl, alienspec, theirenglish, intelligence, complexity, sensitivity, aggression, forsale, growth As Integer
                techlvl = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "alienTech", 2))
                ' Our alienspeak reads the row keyed player then regime. Their English swaps
                ' columns 0 and 1 in the lookup, so it reads the row keyed regime then player
                ' under the same "language" key.
                alienspec = Val(game.Data.StringListObj(relationStringlist).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, currentregimeid, 2, "language", 3))
                theirenglish = Val(game.Data.StringListObj(relationStringlist).GetData3(1, game.Data.RegimeObj(game.Data.Turn).id, 0, currentregimeid, 2, "language", 3))
                intelligence = Val(game.Data.StringListObj(cultureinfoList).GetData2(0, culture, 1, "alienIQ", 2))
                complexity = Val(game.Data.StringListObj(cultureinfoList).GetData2(0, culture, 1, "alienComplexity", 2))
                sensitivity = Val(game.Data.StringListObj(cultureinfoList).GetData2(0, culture, 1, "alienSense", 2))
                aggression = Val(game.Data.StringListObj(cultureinfoList).GetData2(0, culture, 1, "alienAggression", 2))
                forsale = Val(game.Data.StringListObj(cultureinfoList).GetData2(0, culture, 1, "alienForSale", 2))
                growth = Val(game.Data.StringListObj(cultureinfoList).GetData2(0, culture, 1, "alienGrowth", 2))

                yy += 20
                ' Tech labels cover values up to 3, with 0 and below reading "Low".
                If techlvl <= 0 Then text = "Low"
                If techlvl = 1 Then text = "Improvised rifles"
                If techlvl = 2 Then text = "Good quality weapons"
                If techlvl = 3 Then text = "Impressive weaponry"

                If (maxLevel < 1) Then text = "Unknown"
                IO_AddText("Tech level:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 200, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 20
                ' Language levels run from gestures at 0 or below to fluent at 4 or more. Their
                ' English has no recon gate, unlike the rows around it.
                If alienspec <= 0 Then text = "Gestures"
                If alienspec = 1 Then text = "Basic words"
                If alienspec = 2 Then text = "Reasonable level"
                If alienspec = 3 Then text = "Almost fluent"
                If alienspec > 3 Then text = "Fluent"
                If (maxLevel < 1) Then text = "Unknown"
                IO_AddText("Our Alienspeak:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 200, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 20
                If theirenglish <= 0 Then text = "Gestures"
                If theirenglish = 1 Then text = "Basic words"
                If theirenglish = 2 Then text = "Reasonable level"
                If theirenglish = 3 Then text = "Almost fluent"
                If theirenglish > 3 Then text = "Fluent"
                IO_AddText("Their English lvl:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 200, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                yy += 20
                ' Each culture trait has its own recon gate: complexity 3, sensitivity 4,
                ' intelligence and aggression 5, mercenary interest 12. Below its gate a row reads
                ' "Unknown".
                text = intelligence.ToString
                If (maxLevel < 5) Then text = "Unknown"
                IO_AddText("Intelligence", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 200, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 20
                text = complexity.ToString
                If (maxLevel < 3) Then text = "Unknown"
                IO_AddText("Lang.Complexity:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 200, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 20
                text = sensitivity.ToString
                If (maxLevel < 4) Then text = "Unknown"
                IO_AddText("Sensitivy:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 200, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 20
                text = aggression.ToString
                If (maxLevel < 5) Then text = "Unknown"
                IO_AddText("Aggression:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 200, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 20
                text = forsale.ToString
                If (maxLevel < 12) Then text = "Unknown"
                IO_AddText("Merc Interest:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 200, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                ' Pushes the block bottom down 120 pixels so the following sections start below
                ' these extra rows.
                baseY2 += 120
            End If

            ' The stats column restarts near the top of the key-information block instead of below
            ' the leader rows.
            yy = baseY2 + 20

            If regSize = 1 Then
                ' For other regimes the stats form a second column 350 pixels to the right. For
                ' the own regime, which has no mood rows, they stay under the leader and start 20
                ' pixels higher.
                If (isOwnRegime = False) Then xx += 350 Else yy -= 20
                yy += 20
                Dim techLevel, techLevelFrac, civLevel, civLevelFrac, adminLevel, adminLevelFrac As Integer
                techLevel = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "techLevel", 2))
                techLevelFrac = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "techLevelFraction", 2))
                text = techLevel.ToString
                ' Levels show the whole part plus a two-digit fraction clamped to 99: level 3 with
                ' fraction 5 gives "3.05", with 42 gives "3.42", and with 150 gives "3.99".
                If techLevelFrac > 99 Then techLevelFrac = 99
                If (techLevelFrac < 10) Then text = text & ".0" & techLevelFrac.ToString
                If (techLevelFrac >= 10) Then text = text & "." & techLevelFrac.ToString
                If (maxLevel < 3) Then text = "Unknown"
                IO_AddText("Tech Level:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 155, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 20
                civLevel = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "cultureLevel", 2))
                civLevelFrac = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "cultureLevelFraction", 2))
                text = civLevel.ToString
                If civLevelFrac > 99 Then civLevelFrac = 99
                If (civLevelFrac < 10) Then text = text & ".0" & civLevelFrac.ToString
                If (civLevelFrac >= 10) Then text = text & "." & civLevelFrac.ToString
                If (maxLevel < 3) Then text = "Unknown"
                IO_AddText("Civ Level:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 155, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 20
                adminLevel = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "adminLevel", 2))
                adminLevelFrac = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "adminLevelFraction", 2))
                text = adminLevel.ToString
                If adminLevelFrac > 99 Then adminLevelFrac = 99
                If (adminLevelFrac < 10) Then text = text & ".0" & adminLevelFrac.ToString
                If (adminLevelFrac >= 10) Then text = text & "." & adminLevelFrac.ToString
                If (maxLevel < 3) Then text = "Unknown"
                IO_AddText("Admin Level:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 155, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 20
                text = popularity.ToString
                If (maxLevel < 3) Then text = "Unknown"
                IO_AddText("Popularity:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 155, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 20
                text = word.ToString
                If (maxLevel < 3) Then text = "Unknown"
                IO_AddText("Word Score:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                IO_AddText(text, xx + 155, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                If (game.EventRelatedObj.Helper_PolticsEnabled() = True) Then
                    yy += 20
                    Dim tmpVirtus As Integer = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "virtus", 2))
                    ' Virtus is stored in tenths and shown rounded to one decimal, so 157 becomes
                    ' 15.7. The apparatchik score below uses the same scale.
                    text = Math.Round(tmpVirtus / 10, 1).ToString
                    If (maxLevel < 3) Then text = "Unknown"
                    IO_AddText("Virtus Score:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    IO_AddText(text, xx + 155, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    yy += 20
                    tmpVirtus = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, "apparatchik", 2))
                    text = Math.Round(tmpVirtus / 10, 1).ToString
                    If (maxLevel < 3) Then text = "Unknown"
                    IO_AddText("Apparatchik Score:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    IO_AddText(text, xx + 155, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    ' For the own regime these rows sit in the left column, so the block bottom
                    ' moves down 40 pixels to cover the two extra rows.
                    If (isOwnRegime = True) Then baseY2 += 40
                    If (isOwnRegime = False) Then
                        yy += 20
                        ' Stolen-tech points are read for the turn regime against this one, and a
                        ' negative value is shown as 0.
                        Dim stindex As Integer = Val(game.Data.StringListObj(relationStringlist).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, currentregimeid, 2, "stealTechPoints", 3))
                        If stindex < 0 Then stindex = 0
                        text = stindex.ToString
                        IO_AddText("Steal Tech Pts:", xx, yy, 200, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                        IO_AddText(text, xx + 155, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    End If
                End If
            End If


            ' The next section starts a fixed 140 pixels below the block's top, back at the left
            ' margin.
            yy = baseY2 + 140
            xx = colX
        End If

        ' Deal levels are shown only for another major regime with recon 1. Levels 1 to 3 get a
        ' name; any other value shows only its number.
        If (maxLevel >= 1 And regSize = 1 And isOwnRegime = False) Then
            yy += 10
            yy += IO_AddTextAndReturnHeight("Interactions, Pacts and Deals", xx, yy, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            yy += 10
            baseY2 = yy

            ' Prints the recon level itself, which reads "Level 999" when fog of war is off.
            text = "Level " & maxLevel.ToString
            IO_AddText("Recon Level:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            IO_AddText(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            yy += 20
            text = diplo_Tariff.ToString & "%"
            IO_AddText("Tariff on imports from them:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            IO_AddText(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            yy += 20
            text = diplo_TariffX.ToString & "%"
            IO_AddText("Tariff on exports to them:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            IO_AddText(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


            yy += 20
            text = "Level " & dipRel.ToString
            If dipRel = 1 Then text &= ", Open Line of Communication"
            If dipRel = 2 Then text &= ", Embassies in eachothers Capital"
            If dipRel = 3 Then text &= ", Embassies + Cultural Exchange"
            IO_AddText("Communication Level:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            IO_AddText(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            yy += 20
            text = "Level " & dipRes.ToString
            If dipRes = 1 Then text &= ", Scientific Cooperation"
            If dipRes = 2 Then text &= ", Scientific Exchange"
            If dipRes = 3 Then text &= ", Scientific Joint Effort"
            IO_AddText("Research Deal Level:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            IO_AddText(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            yy += 20
            text = "Level " & dipPact.ToString
            If dipPact = 1 Then text &= ", Non-Agression Pact"
            If dipPact = 2 Then text &= ", Friendship Pact"
            If dipPact = 3 Then text &= ", Victory Pact"
            IO_AddText("Military Pact Level:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            IO_AddText(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            yy += 20
            text = "Level " & dipTrade.ToString
            If dipTrade = 1 Then text &= ", Trade Deal"
            If dipTrade = 2 Then text &= ", Free Trade Deal"
            If dipTrade = 3 Then text &= ", Free Movement Deal"
            IO_AddText("Trade Deal Level:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            IO_AddText(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            yy += 20
        End If

        ' Gives the same heading to every size above 1. A major regime has it only from the block
        ' above, which needs recon 1 and a regime other than the player's own.
        If (regSize > 1) Then
            yy += 10
            yy += IO_AddTextAndReturnHeight("Interactions, Pacts and Deals", xx, yy, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            yy += 10
            baseY2 = yy
        End If

        Dim otherRegSize, otherRecon As Integer

        ' The peace list is built only for the own regime with recon 5, and other regimes always
        ' see "Unknown". Names are joined with commas, or "None" is shown when nothing qualifies.
        If regSize = 1 Then
            yy += 5
            IO_AddText("At peace with Minors:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            If (maxLevel >= 5 And regSize = 1 And isOwnRegime = True) Then
                text = ""
                For i = 2 To game.Data.RegimeCounter
                    ' Scans slots 2 to RegimeCounter, skipping this regime's slot. Because this
                    ' branch runs only for the own regime, the isOwnRegime term lets sleeping
                    ' regimes through as well.
                    If (i <> regSlot) And (game.Data.RegimeObj(i).Sleep = False Or isOwnRegime = True Or DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True) Then
                        ' A regime qualifies when it is at peace with this one, not hidden, of
                        ' size above 1, and this regime has positive recon on it.
                        If (game.Data.RegimeObj(regSlot).RegimeRel(i) = 1) And (game.Data.RegimeObj(i).hideFromList = False) Then
                            otherRegSize = Val(game.Data.StringListObj(dipList2).GetData(0, game.Data.RegimeObj(i).id, 1))
                            If otherRegSize > 1 Then
                                otherRecon = Val(game.Data.StringListObj(recon).GetData3(0, currentregimeid, 1, game.Data.RegimeObj(i).id, 2, "recon", 3))
                                If (otherRecon > 0) Then
                                    If (text.Length > 0) Then text &= ", "
                                    text &= game.Data.RegimeObj(i).Name
                                End If
                            End If
                        End If
                    End If
                Next i
                If text = "" Then text = "None"
                yy += IO_AddTextAndReturnHeight(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular)
            Else
                text = "Unknown"
                yy += IO_AddText(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 5
            End If
            yy += 20

        End If

        If regSize = 1 Then
            yy += 5
            IO_AddText("At war with Minors:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            ' The war list needs recon 5 for any regime. For another regime, every visible minor
            ' at war with it appears regardless of dipClear or recon. For the own regime, only
            ' minors with dipClear above 0 and positive recon appear, and the rest go to the
            ' unclear list below.
            If (maxLevel >= 5 And regSize = 1) Then
                text = ""
                For i = 2 To game.Data.RegimeCounter
                    If (i <> regSlot) And (game.Data.RegimeObj(i).Sleep = False Or isOwnRegime = True Or DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True) Then
                        If (game.Data.RegimeObj(regSlot).RegimeRel(i) = 0) And (game.Data.RegimeObj(i).hideFromList = False) Then
                            otherRegSize = Val(game.Data.StringListObj(dipList2).GetData(0, game.Data.RegimeObj(i).id, 1))
                            If otherRegSize > 1 Then
                                ' diplo_Clear is overwritten per minor here. Its earlier value was
                                ' only needed for the mood already computed.
                                diplo_Clear = Val(game.Data.StringListObj(recon).GetData3(0, currentregimeid, 1, game.Data.RegimeObj(i).id, 2, "dipClear", 3))
                                otherRecon = Val(game.Data.StringListObj(recon).GetData3(0, currentregimeid, 1, game.Data.RegimeObj(i).id, 2, "recon", 3))
                                If (diplo_Clear > 0 And otherRecon > 0) Or (isOwnRegime = False) Then
                                    If (text.Length > 0) Then text &= ", "
                                    text &= game.Data.RegimeObj(i).Name
                                End If
                            End If
                        End If
                    End If
                Next i
                If text = "" Then text = "None"
                yy += IO_AddTextAndReturnHeight(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular)

            Else
                text = "Unknown"
                yy += IO_AddText(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 5
            End If

            yy += 20

        End If
        ' The unclear list, built only for the own regime, takes minors at war (relation 0) whose
        ' dipClear is below 1 but on which this regime has recon. This is the complement of the
        ' own regime's war filter.
        If regSize = 1 And isOwnRegime = True Then
            yy += 5
            IO_AddText("Unclear with Minors:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            If (maxLevel >= 5 And regSize = 1) Then
                text = ""
                For i = 2 To game.Data.RegimeCounter
                    If (i <> regSlot) And (game.Data.RegimeObj(i).Sleep = False Or isOwnRegime = True Or DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True) Then
                        If (game.Data.RegimeObj(regSlot).RegimeRel(i) = 0) And (game.Data.RegimeObj(i).hideFromList = False) Then
                            otherRegSize = Val(game.Data.StringListObj(dipList2).GetData(0, game.Data.RegimeObj(i).id, 1))
                            If otherRegSize > 1 Then
                                diplo_Clear = Val(game.Data.StringListObj(recon).GetData3(0, currentregimeid, 1, game.Data.RegimeObj(i).id, 2, "dipClear", 3))
                                otherRecon = Val(game.Data.StringListObj(recon).GetData3(0, currentregimeid, 1, game.Data.RegimeObj(i).id, 2, "recon", 3))
                                If (diplo_Clear < 1 And otherRecon > 0) Then
                                    If (text.Length > 0) Then text &= ", "
                                    text &= game.Data.RegimeObj(i).Name
                                End If
                            End If
                        End If
                    End If
                Next i
                If text = "" Then text = "None"
                yy += IO_AddTextAndReturnHeight(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular)
            Else
                text = "Unknown"
                yy += IO_AddText(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 5
            End If

            yy += 20

        End If
        Dim pacts As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_DataName, 288, 0, 0))
        ' With recon 5 on a major, every other major gets one line. Values are read with the other
        ' major first and this regime second, which overwrites the player-side dipRel, dipTrade,
        ' dipRes, dipPact and regRel that the deals block has already printed.
        If (maxLevel >= 5 And regSize = 1) Then
            For i = 2 To game.Data.RegimeCounter
                otherRegSize = Val(game.Data.StringListObj(dipList2).GetData(0, game.Data.RegimeObj(i).id, 1))
                If otherRegSize = 1 And regSlot <> i Then
                    dipRel = Val(game.Data.StringListObj(recon).GetData3(0, game.Data.RegimeObj(i).id, 1, currentregimeid, 2, "diprel", 3))
                    dipTrade = Val(game.Data.StringListObj(recon).GetData3(0, game.Data.RegimeObj(i).id, 1, currentregimeid, 2, "diptrade", 3))
                    dipRes = Val(game.Data.StringListObj(recon).GetData3(0, game.Data.RegimeObj(i).id, 1, currentregimeid, 2, "dipres", 3))
                    dipPact = Val(game.Data.StringListObj(recon).GetData3(0, game.Data.RegimeObj(i).id, 1, currentregimeid, 2, "dippact", 3))
                    regRel = Val(game.Data.StringListObj(recon).GetData3(0, game.Data.RegimeObj(i).id, 1, currentregimeid, 2, "relation", 3))
                    IO_AddText("Rel. with " & game.Data.RegimeObj(i).Name & ":", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    text = ""
                    ' RegimeRel 0 from this regime toward the other means war. Any other value
                    ' means peace, with the military pact named when its level is 1 to 3.
                    If (game.Data.RegimeObj(regSlot).RegimeRel(i) = 0) Then
                        text = "War"
                    Else
                        text = "Peace"
                        If (dipPact = 1) Then text &= " and Non-Aggr. Pact"
                        If (dipPact = 2) Then text &= " and Friendship pact"
                        If (dipPact = 3) Then text &= " and Victory pact"
                    End If
                    text &= " (rel=" & regRel.ToString

                    ' From recon 10 the line adds communication, trade and science levels, plus a
                    ' spy estimate when spies are found.
                    If (maxLevel >= 10) Then
                        text &= ", com=" & dipRel.ToString & ", trade=" & dipTrade.ToString & ", sci=" & dipRes.ToString
                    End If


                    'display spies
                    If (maxLevel >= 10) Then
                        Dim numSpies As Integer = 0
                        Dim spyRegimeId As Integer
                        ' Spies come from pacts rows whose column 0 is this regime and column 2 is
                        ' "spies" in any case. Column 1 is a key into regimeinfoList whose column
                        ' 8 must equal the other major's id, and column 3 holds the count added.
                        For x = 0 To game.Data.StringListObj(pacts).Length
                            If Val(game.Data.StringListObj(pacts).Data(x, 0)) = currentregimeid Then
                                If game.Data.StringListObj(pacts).Data(x, 2).ToLower = "spies" Then
                                    regId = Val(game.Data.StringListObj(pacts).Data(x, 1))
                                    If (regId > 0) Then
                                        spyRegimeId = Val(game.Data.StringListObj(regimeinfoList).GetData(0, regId, 8))
                                        If (spyRegimeId = game.Data.RegimeObj(i).id) Then
                                            numSpies = numSpies + CInt(Val(game.Data.StringListObj(pacts).Data(x, 3)))
                                        End If
                                    End If

                                End If
                            End If
                        Next x

                        ' Precision depends on recon. From 50 the exact count is shown. From 30 a
                        ' band of width 2: 7 spies gives Ceiling(3.5) = 4 and "6-8". Below 30 a
                        ' band of width 5: 7 gives Ceiling(1.4) = 2 and "5-10".
                        If (numSpies > 0) Then
                            If maxLevel >= 50 Then
                                text = text & ", spies=" & numSpies.ToString
                            ElseIf maxLevel >= 30 Then
                                numSpies = System.Math.Ceiling(numSpies / 2)
                                text = text & ", spies=" & ((numSpies - 1) * 2).ToString & "-" & (numSpies * 2).ToString
                            Else
                                numSpies = System.Math.Ceiling(numSpies / 5)
                                text = text & ", spies=" & ((numSpies - 1) * 5).ToString & "-" & (numSpies * 5).ToString
                            End If

                        End If
                    End If



                    text &= ")"
                    ' A wider 650-pixel box, since these lines carry several values.
                    yy += IO_AddText(text, xx + 300, yy, 650, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    yy += 20
                End If

            Next i
        Else

            ' Shown for minors and for majors under recon 5. No war list is computed in that case.
            IO_AddText("At war with:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            text = "Unknown"
            yy += IO_AddText(text, xx + 300, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            yy += 20
        End If
        yy += 5


        ' Heading for majors from recon 3. The last show flag set decides the body name, falling
        ' back to "Unclear Political System".
        If regSize = 1 And maxLevel >= 3 Then
            regType = "Unclear Political System"
            If (showParliament = True) Then regType = "Parliament"
            If (showSenate = True) Then regType = "Senate"
            If (showBolitic = True) Then regType = "Politburo"
            text = game.Data.RegimeObj(targetregimeid).Name & " " & regType
            If maxLevel < 3 Then text = "Unknown Political System"
            xx = colX
            yy += 10
            yy += IO_AddTextAndReturnHeight(text, xx, yy, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            yy += 10
            baseY2 = yy

            ' Party details need recon 4. Below that, a single hint line replaces them.
            If (maxLevel >= 4) Then

                ' Guards the reads of column 13 from dipList2 below on the width of the list.
                If (game.Data.StringListObj(dipList2).Width >= 13) Then
                    Dim rankList As New SimpleList

                    Dim topMinistriesId As Integer = Val(game.Data.StringListObj(dipList2).GetData(0, currentregimeid, 13)) 'topMinistriesId
                    Dim id, popVote, topMiniCharid, supportVote As Integer
                    ' Every UnitDefList row whose column 3 is this regime becomes an entry scored
                    ' by its vote in column 11, plus 1000 when its column 12 equals
                    ' topMinistriesId. The bonus lifts that entry above any entry scoring under
                    ' 1000; with votes 40 and 35 where the second matches, the scores are 40 and
                    ' 1035.
                    For z = 0 To game.Data.StringListObj(UnitDefList).Length
                        If (Val(game.Data.StringListObj(UnitDefList).Data(z, 3)) = currentregimeid) Then
                            ' The id from column 0 is the key for every later GetData read of this
                            ' entry.
                            id = Val(game.Data.StringListObj(UnitDefList).Data(z, 0))
                            topMiniCharid = Val(game.Data.StringListObj(UnitDefList).Data(z, 12))
                            popVote = Val(game.Data.StringListObj(UnitDefList).Data(z, 11))
                            obedience = popVote
                            If (topMiniCharid = topMinistriesId) Then obedience += 1000
                            rankList.Add(id, obedience, 0, 0, 0, 0, 0, True, False)
                        End If
                    Next z
                    rankList.ReverseSort()

                    Dim yy_f As Integer = yy


                    Dim tmpVote As Integer = 0
                    Dim charid, color, provId As Integer
                    Dim facText, charName, propsText As String
                    Dim voting As Integer

                    ' Only the first three entries are drawn, side by side at colX, 270 and 540,
                    ' each starting at baseY2. yy_f keeps the lowest bottom reached so the section
                    ' continues below the tallest column.
                    For x = 0 To rankList.Counter
                        yy = baseY2
                        If (x = 1) Then xx = 270
                        If (x = 2) Then xx = 540
                        If x <= 2 Then
                            charid = rankList.Id(x)
                            ' Column 12 serves twice: for ranking against topMiniCharid above, and
                            ' here as the key for the type name shown from recon 6.
                            color = Val(game.Data.StringListObj(UnitDefList).GetData(0, charid, 12))
                            voting = Val(game.Data.StringListObj(UnitDefList).GetData(0, charid, 11))
                            supportVote = Val(game.Data.StringListObj(UnitDefList).GetData(0, charid, 13))

                            facText = game.Data.StringListObj(UnitDefList).GetData(0, charid, 4)
                            charName = game.Data.StringListObj(UnitDefList).GetData(0, charid, 10)

                            provId = Val(game.Data.StringListObj(UnitDefList).GetData(0, charid, 6))

                            IO_AddText(charName.ToUpper, xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                            yy += 24
                            IO_AddText(facText, xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                            yy += 20

                            ' From recon 6, an entry with a positive column 6 shows that
                            ' character's portrait and name from characterRegimeList.
                            If (maxLevel >= 6 And provId > 0) Then
                                yy += 5
                                text = game.Data.StringListObj(characterRegimeList).GetData(0, provId, 3) & " " & game.Data.StringListObj(characterRegimeList).GetData(0, provId, 4)
                                Helper_AddPortraitUdsCode(provId, xx, yy, 80, 112, game.Data.RegimeObj(game.Data.Turn).id, 0, "", 0, -1, False, text, "", -9999, 0)
                                yy += 117

                                IO_AddText("Leader:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                                IO_AddText(text, xx + 80, yy, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                                yy += 20
                            End If

                            IO_AddText("Vote:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                            ' Vote shares are capped so the displayed total never passes 100. With
                            ' stored votes 60, 50 and 20, the columns show 60, 40 and 0.
                            If (voting + tmpVote > 100) Then
                                voting = 100 - tmpVote
                                If (voting < 0) Then voting = 0
                            End If
                            tmpVote += voting
                            IO_AddText(voting.ToString & "%", xx + 80, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            yy += 20


                            If (maxLevel >= 6) Then
                                If (supportVote > 0) Then
                                    IO_AddText("Support:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                                    IO_AddText(supportVote.ToString & "%", xx + 80, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                                    yy += 20
                                End If


                                ' The type name comes from column 3 of the UnitTypeList row found
                                ' by searching column 1 for this key.
                                If (color > 0) Then
                                    propsText = game.Data.StringListObj(UnitTypeList).GetData(1, color, 3)
                                    IO_AddText("Type:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                                    IO_AddText(propsText, xx + 80, yy, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                                    yy += 20
                                End If


                                IO_AddText("Profile:", xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)


                                ' Rows of regimeprofileList with this entry's id in column 0 give
                                ' a label in column 1 and a rating in column 2. The variables
                                ' color and text are reused to hold them.
                                For i = 0 To game.Data.StringListObj(regimeprofileList).Length
                                    If Val(game.Data.StringListObj(regimeprofileList).Data(i, 0)) = charid Then
                                        color = Val(game.Data.StringListObj(regimeprofileList).Data(i, 2))
                                        text = game.Data.StringListObj(regimeprofileList).Data(i, 1) & " "

                                        ' Ratings 1 to 6 map to --- through +++. A rating of 0 or
                                        ' less hides the row.
                                        If color = 1 Then text &= "---"
                                        If color = 2 Then text &= "--"
                                        If color = 3 Then text &= "-"
                                        If color = 4 Then text &= "+"
                                        If color = 5 Then text &= "++"
                                        If color = 6 Then text &= "+++"
                                        If color > 0 Then
                                            IO_AddText(text, xx + 80, yy, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                                            yy += 20
                                        End If

                                    End If
                                Next i

                            End If

                        End If
                        If yy > yy_f Then yy_f = yy

                    Next x
                    yy = yy_f

                End If
            Else
                text = "We need 4 Recon to have more information."
                IO_AddText(text, xx, yy, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yy += 20

            End If
        End If


        ' Feats need recon 5 on a major regime. They are laid out as a 3 by 3 grid of themes, one
        ' row per j and one column per i at x 0, 270 and 540. Each cell shows the theme's score
        ' from graphRegList, then the matching feats of this regime.
        If (maxLevel >= 5 And regSize = 1) Then
            xx = colX
            yy += 10
            yy += IO_AddTextAndReturnHeight("Regime Profile and Regime Feats", xx, yy, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            yy += 10
            baseY2 = yy
            Dim charName, propsText As String

            'header
            For j = 1 To 3
                Dim yy_theme As Integer
                yy_theme = yy
                baseY2 = yy
                For i = 1 To 3
                    yy = baseY2
                    editPops = ""
                    If j = 1 Then
                        If (i = 1) Then editPops = "democracy"
                        If (i = 2) Then editPops = "autocracy"
                        If (i = 3) Then editPops = "meritocracy"

                    End If
                    If j = 2 Then
                        If (i = 1) Then editPops = "enforcement"
                        If (i = 2) Then editPops = "commerce"
                        If (i = 3) Then editPops = "government"

                    End If

                    If j = 3 Then
                        If (i = 1) Then editPops = "fist"
                        If (i = 2) Then editPops = "mind"
                        If (i = 3) Then editPops = "heart"

                    End If

                    If (i = 1) Then xx = 0
                    If (i = 2) Then xx = 270
                    If (i = 3) Then xx = 540


                    ' regRel is reused to hold the theme score read under the lower-case theme
                    ' key.
                    regRel = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, editPops, 2))

                    editPops = editPops.ToUpper
                    IO_AddText(editPops & ":" & regRel.ToString, xx, yy, 300, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    yy += 20


                    ' Rows of cultureregsl with this regime in column 0 name a feat key in column
                    ' 1. That key's cultureRegList row gives the name in column 3, the theme in
                    ' column 5, and in column 1 a flag that must be 1 for the feat to be listed.
                    ' The theme comparison ignores case because editPops was upper-cased for the
                    ' heading.
                    For x = 0 To game.Data.StringListObj(cultureregsl).Length

                        If Val(game.Data.StringListObj(cultureregsl).Data(x, 0)) = currentregimeid Then
                            regRel = Val(game.Data.StringListObj(cultureregsl).Data(x, 1))
                            charName = game.Data.StringListObj(cultureRegList).GetData(0, regRel, 3)
                            propsText = game.Data.StringListObj(cultureRegList).GetData(0, regRel, 5)
                            If (LCase(propsText) = LCase(editPops)) Then
                                productivity = Val(game.Data.StringListObj(graphRegList).GetData2(0, currentregimeid, 1, propsText, 2))
                                regRel = Val(game.Data.StringListObj(cultureRegList).GetData(0, regRel, 1))
                                If (regRel = 1) Then
                                    text = "• {regimefeat}" & charName
                                    IO_AddText(text, xx, yy, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                                    yy += 20
                                End If

                            End If

                        End If

                    Next x
                    ' yy_theme keeps the tallest cell of the row, and the next row starts 12
                    ' pixels below it.
                    If yy > yy_theme Then yy_theme = yy

                Next i
                yy = yy_theme
                yy += 12

            Next j

        End If


        ' Debug mode appends raw data. It shows the slot's sleep and version fields, the id and
        ' slot again, and every spies or counterspies entry with a positive count held by this
        ' regime. It also lists recon rows in both directions between the turn regime and this
        ' one, and the graphRegList keys of the regime whose turn it is.
        If Helper_IsDebug() = True Then
            xx = colX
            text = ""
            text &= "Sleeping = " & game.Data.RegimeObj(regSlot).Sleep.ToString & vbCrLf
            text &= "Version = " & game.Data.RegimeObj(regSlot).Version.ToString & vbCrLf
            text &= "LastVersion = " & game.Data.RegimeObj(regSlot).LastVersion.ToString & vbCrLf

            text &= "LastSubVersion = " & game.Data.RegimeObj(regSlot).subVersion.ToString & vbCrLf

            text &= "REGID = " & currentregimeid.ToString & vbCrLf
            text &= "REG_SLOT = " & game.HandyFunctionsObj.GetRegimeByID(currentregimeid).ToString & vbCrLf

            For x = 0 To game.Data.StringListObj(pacts).Length
                If Val(game.Data.StringListObj(pacts).Data(x, 0)) = currentregimeid Then
                    If Val(game.Data.StringListObj(pacts).Data(x, 3)) > 0 And (game.Data.StringListObj(pacts).Data(x, 2).ToLower = "spies" Or game.Data.StringListObj(pacts).Data(x, 2).ToLower = "counterspies") Then
                        text = text & "RegZone" & game.Data.StringListObj(pacts).Data(x, 1) & "." & game.Data.StringListObj(pacts).Data(x, 2) & "=" & game.Data.StringListObj(pacts).Data(x, 3) & vbCrLf
                    End If
                End If
            Next x

            For x = 0 To game.Data.StringListObj(recon).Length
                If Val(game.Data.StringListObj(recon).Data(x, 0)) = game.Data.RegimeObj(game.Data.Turn).id Then
                    If Val(game.Data.StringListObj(recon).Data(x, 1)) = game.Data.RegimeObj(regSlot).id Then
                        text = text & "we RegReg" & game.Data.StringListObj(recon).Data(x, 1) & "-" & game.Data.StringListObj(recon).Data(x, 2) & "=" & game.Data.StringListObj(recon).Data(x, 3) & vbCrLf
                    End If
                End If
            Next x

            For x = 0 To game.Data.StringListObj(recon).Length
                If Val(game.Data.StringListObj(recon).Data(x, 1)) = game.Data.RegimeObj(game.Data.Turn).id Then
                    If Val(game.Data.StringListObj(recon).Data(x, 0)) = game.Data.RegimeObj(regSlot).id Then
                        text = text & "them RegReg" & game.Data.StringListObj(recon).Data(x, 1) & "-" & game.Data.StringListObj(recon).Data(x, 2) & "=" & game.Data.StringListObj(recon).Data(x, 3) & vbCrLf
                    End If
                End If
            Next x

            For x = 0 To game.Data.StringListObj(graphRegList).Length
                If Val(game.Data.StringListObj(graphRegList).Data(x, 0)) = game.Data.RegimeObj(game.Data.Turn).id Then
                    text = text & "RegKey" & game.Data.StringListObj(graphRegList).Data(x, 1) & "=" & game.Data.StringListObj(graphRegList).Data(x, 2) & vbCrLf
                End If
            Next x


            ' Leaves 40 pixels between the dump and the last section.
            yy += 40
            yy += IO_AddTextAndReturnHeight(text, xx, yy, 800, IO_ColNr.Black, IO_FontNr.Regular)

        End If


    End Sub


End Class
