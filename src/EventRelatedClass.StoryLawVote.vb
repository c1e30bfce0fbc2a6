' Builds the event window for the current regime's pending law vote. It reads the vote record
' (law, enact or retract type, initiating faction, forced-vote bonus, follow-up law) from the
' faction wealth stringlist and works out which institution is voting. It then writes the title,
' law text and cost, up to two faction-leader quotes, a per-faction vote table with a predicted
' outcome, and a column of choice buttons. Layout runs top to bottom through bottom_x, which every
' block advances by the height it adds, while window_x keeps its default of zero. Faction scores
' are sign-flipped on retract votes, so positive always means support for the motion on the table.
' When politics is enabled, a computer character's weight and compuLevel decide which influence
' buttons get flagged.
Option Strict Off
Option Explicit On

Imports WindowsApplication1.DrawMod
Imports System.Web
Imports System.Net.Http
Imports SharpDX
Imports SharpDX.IO
Imports SharpDX.Direct3D
Imports ICSharpCode.SharpZipLib.Zip
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Partial Public Class EventRelatedClass


    'SECTION EVENT TEXT
    Public Sub ExecHardcodedStory_LawVote(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim dataLib As String = "SE_Data"
        Dim politicsLib As String = "SE_Politics"
        Dim historyLibID As Integer
        Dim lawInfoEventID As Integer
        Dim RowCounter As Integer
        Dim loopCounter As Integer
        Dim regimeid As Integer
        Dim initiativeid As Integer
        Dim paramID As Integer
        Dim parstring1 As Integer
        Dim strnr As Integer
        Dim popeventid As Integer
        Dim faschview As String
        Dim rowid As Integer
        Dim rowid2 As Integer
        Dim rowid3 As Integer
        Dim CalcVar As Integer
        Dim lawid As String
        Dim effortcost As String
        Dim feffort As Integer
        Dim leaderid1 As Integer
        Dim textstring As String
        Dim eventid As Integer
        Dim vidname As String
        Dim showDecisionMsg As Boolean
        Dim textcolor As Integer
        Dim activeVoteID As Integer
        Dim popheader As String
        Dim popYourEventText As String
        Dim window_x As Integer
        Dim bottom_x As Integer
        Dim maxHeight As Integer
        Dim survey As Integer
        Dim survey2 As Integer
        Dim survey3 As Integer
        Dim quoteOffsetX As Integer
        Dim lineStep As Integer
        Dim popyourventpicdecsecondary As Integer
        Dim popyourEventpicdecmain As Integer
        Dim popyourEventpicdecminor As Integer
        Dim storystringID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' regimeid and yourRegimeId (set below) both hold the id of the regime whose turn it is,
        ' so lookups keyed by either refer to the same regime.
        regimeid = game.Data.RegimeObj(game.Data.Turn).id

        Dim initiativeName As String
        Dim votedLaw_ID As Integer
        Dim myStringListIDLeader As Integer
        Dim myStringListIDFaction As Integer
        Dim myStringListIDMilitary As Integer
        Dim myStringListIDState As Integer
        Dim myStringListIDWorldEvent As Integer
        Dim myStringListIDMinistry As Integer
        Dim myStringListIDPersonnality As Integer
        Dim myStringListIDThought As Integer
        Dim myStringListIDEconomy As Integer
        Dim myStringListIDDiplomacy As Integer
        Dim myStringListAdvisors As Integer
        Dim myStringListFactionWealth As Integer
        Dim myStringListOrganisation As Integer
        Dim myStringListPolitics As Integer
        Dim myStringListActiveVotes As Integer
        Dim myStringListMoves As Integer
        Dim myStringListLawGraph As Integer
        Dim myStringListLawGraph2 As Integer
        Dim sliderNext2ReactionStringListID As Integer
        Dim profileStringListID As Integer
        Dim factionStringListID As Integer
        Dim votedIdeology As Integer
        Dim loyaltybonus As Integer
        Dim yourRegimeId As Integer
        Dim smartFactionID As Integer
        Dim initiativeName2 As String
        Dim candLeaderids As SimpleList
        Dim lawText As String
        Dim candidateQuote As String
        Dim candidateQuotePicture As Integer
        Dim LawDesc As String
        Dim dictatorLawBP As Integer
        Dim candidateCharacterid As Integer
        Dim faschlist As SimpleList
        Dim myRow As Integer
        Dim myVoteLawBPCost As Integer
        Dim factionIDText As String
        Dim validEffort As String
        Dim lawCostUnit As Integer
        Dim lawCostPerc As Integer

        'STRINGLIST GETTERS
        myStringListIDLeader = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 191, 0, 0))
        myStringListIDFaction = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 196, 0, 0))
        myStringListActiveVotes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 204, 0, 0))
        myStringListIDLeader = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 191, 0, 0))
        myStringListIDWorldEvent = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        sliderNext2ReactionStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 148, 0, 0))
        myStringListIDMilitary = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 144, 0, 0))
        myStringListIDState = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 184, 0, 0))
        myStringListIDMinistry = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 185, 0, 0))
        myStringListIDDiplomacy = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 189, 0, 0))
        myStringListIDEconomy = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 188, 0, 0))
        myStringListIDPersonnality = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 186, 0, 0))
        myStringListAdvisors = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 190, 0, 0))
        myStringListIDThought = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 187, 0, 0))
        factionStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 200, 0, 0))
        ' These lookups go through DrawMod.TGame rather than game but follow the same
        ' library-plus-number pattern to produce stringlist indices.
        myStringListMoves = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 143, 0, 0))
        myStringListFactionWealth = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 210, 0, 0))
        myStringListOrganisation = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 306, 0, 0))
        myStringListLawGraph = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(politicsLib, 572, 0, 0))
        myStringListLawGraph2 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(politicsLib, 573, 0, 0))

        candLeaderids = New SimpleList
        leaderid1 = Helper_GetCharacterId(regimeid, 8, 0, 0, -1)
        showDecisionMsg = False
        yourRegimeId = game.Data.RegimeObj(game.Data.Turn).id

        Dim playerIsRuler As Boolean
        Dim playerIsSenate As Boolean
        Dim playerIsPolitburo As Boolean

        ' The vote record is read by regime id and key and passed through Val, so a blank or
        ' non-numeric entry becomes 0. For example, with no stored voteType, activeVoteID is 0,
        ' the title stays "Law Vote" and neither enact nor retract wording is added.
        votedLaw_ID = CInt(Val(game.Data.StringListObj(myStringListFactionWealth).GetData2(0, yourRegimeId, 1, "voteLaw", 2)))
        activeVoteID = CInt(Val(game.Data.StringListObj(myStringListFactionWealth).GetData2(0, yourRegimeId, 1, "voteType", 2)))
        ' votedIdeology is later used as a law graph row, naming the law that a retract would make
        ' room for; loyaltybonus is added to faction scores on retract votes.
        votedIdeology = CInt(Val(game.Data.StringListObj(myStringListFactionWealth).GetData2(0, yourRegimeId, 1, "voteOtherLaw", 2)))
        initiativeid = CInt(Val(game.Data.StringListObj(myStringListFactionWealth).GetData2(0, yourRegimeId, 1, "voteInitiative", 2)))
        loyaltybonus = CInt(Val(game.Data.StringListObj(myStringListFactionWealth).GetData2(0, yourRegimeId, 1, "voteForced", 2)))

        myStringListPolitics = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataLib, 388, 0, 0))

        ' FindRow2 returns -1 when no row matches, which is why the three flags below test for
        ' greater than -1.
        myRow = CInt(Val(game.Data.StringListObj(myStringListPolitics).FindRow2(1, 11, 0, yourRegimeId)))
        Dim myGreenPartyRow As Integer = CInt(Val(game.Data.StringListObj(myStringListPolitics).FindRow2(1, 28, 0, yourRegimeId)))
        Dim myStateDefenseRow As Integer = CInt(Val(game.Data.StringListObj(myStringListPolitics).FindRow2(1, 29, 0, yourRegimeId)))

        If myRow > -1 Then playerIsRuler = True
        If myGreenPartyRow > -1 Then playerIsSenate = True
        If myStateDefenseRow > -1 Then playerIsPolitburo = True

        textstring = ""

        Dim institutionName As String = ""

        ' Later assignments win, so Politburo overrides Senate, which overrides Parliament; with
        ' no matching row institutionName stays empty.
        If playerIsRuler = True Then institutionName = "Parliament"
        If playerIsSenate = True Then institutionName = "Senate"
        If playerIsPolitburo = True Then institutionName = "Politburo"

        'LAW TO VOTE ON
        initiativeName = game.Data.StringListObj(myStringListLawGraph).GetData(0, votedLaw_ID, 2)
        ' The initiating faction's name comes from column 4 of the faction list; with no
        ' initiative the preamble uses the shorter wording.
        If initiativeid > 0 Then initiativeName2 = game.Data.StringListObj(factionStringListID).GetData(0, initiativeid, 4) Else initiativeName2 = ""
        validEffort = game.Data.StringListObj(myStringListLawGraph).GetData(0, votedLaw_ID, 7) 'the law can involve any ideology
        ' The filter is only passed on when it is longer than one character, so an empty or
        ' single-character entry is ignored.
        Dim validEffortFilter As String = game.Data.StringListObj(myStringListLawGraph).GetData(0, votedLaw_ID, 8) 'but maybe we can filter

        'VOTE RESULT CALCULATION
        Dim playerInfluencePlus As Boolean = False
        Dim playerInfluenceMinus As Boolean = False
        Dim malusMod As Integer = 0

        ' The sign of the computer character's weight decides which side is blocked. A negative
        ' weight blocks favour on an enact vote and against otherwise. A positive weight blocks
        ' favour on a retract vote (type 2 and up) and against otherwise. Zero or no result
        ' blocks nothing.
        If Helper_PolticsEnabled() Then

            ' Only an id above zero counts as a computer character; otherwise both influence flags
            ' stay False and no button is blocked by the computer.
            Dim compuCandID As Integer = republicaObj.Helper_GetCharacterIdForCompu(yourRegimeId)
            If compuCandID > 0 Then
                ' malusMod sets how many buttons on the blocked side are flagged: 1 flags only the
                ' strongest, 2 also the strong one, 3 all three. For example, with
                ' playerInfluencePlus and malusMod 2, COMMAND FAVORABLE VOTE and INFLUENCE
                ' STRONGLY IN FAVOR are flagged but INFLUENCE IN FAVOR is not.
                malusMod = CInt(Val(game.Data.StringListObj(myStringListFactionWealth).GetData2(0, regimeid, 1, "compuLevel", 2)))

                Dim myStringList As New SimpleStringList
                Dim myIDList As New SimpleList

                ' A single candidate with weight 100 is passed together with the effort key, and
                ' the filter when present, so only entry 0 of the returned list is consulted.
                myIDList.Add(compuCandID, 100, 0, 0, 0, 0, 0, True, False)
                myStringList.Add(validEffort, 6, 0, 0, 0, 0, 0, True, False)
                If validEffortFilter.Length > 1 Then myStringList.Add(validEffortFilter, 6, 0, 0, 0, 0, 0, True, False)

                Dim myBestFaction As SimpleList = Helper_GetRawRelationalChangeOfDecision(myIDList, myStringList, "")
                If myBestFaction.Counter > -1 Then
                    If myBestFaction.Weight(0) < 0 Then
                        If activeVoteID = 1 Then playerInfluencePlus = True Else playerInfluenceMinus = True
                    ElseIf myBestFaction.Weight(0) > 0 Then
                        If activeVoteID >= 2 Then playerInfluencePlus = True Else playerInfluenceMinus = True
                    End If

                End If
            End If
        End If

        ' The story id is stored as a hidden value in the window alongside the visible content.
        IO_AddHidden("STORYID", storyId)

        'TITLE
        textstring = "Law Vote"
        If activeVoteID = 1 Then
            textstring = "Enact '" & initiativeName & "'"
        ElseIf activeVoteID >= 2 Then
            textstring = "Retract '" & initiativeName & "'"
        End If
        ' Helper_TextIntro returns the height it used, which is added to bottom_x like every other
        ' text call here.
        bottom_x = bottom_x + Helper_TextIntro(textstring, 1, 0, 1)

        bottom_x = bottom_x + 13

        'PREAMBLE
        textstring = "Sir,"
        bottom_x = bottom_x + IO_AddTextAndReturnHeight(textstring, 0, bottom_x, 700, IO_ColNr.Black, IO_FontNr.Regular)

        textstring = ""

        bottom_x = bottom_x + 3
        ' The preamble is built in three parts: who called the vote, whether it enacts or
        ' retracts, and the law name, with the intro text from column 9 appended only for enact
        ' votes.
        If initiativeid > 0 Then
            textstring = textstring & "On the initiative of " & initiativeName2 & " the " & institutionName & " is holding a vote "
        Else
            textstring = textstring & "The " & institutionName & " is holding a vote "
        End If

        If activeVoteID = 1 Then
            textstring = textstring & "whether to enact the '"
        ElseIf activeVoteID >= 2 Then
            textstring = textstring & "whether to retract the '"
        End If
        textstring = textstring & initiativeName & "'. "
        If activeVoteID = 1 Then 'only show law info for new laws
            textstring = textstring & game.Data.StringListObj(myStringListLawGraph).GetData(0, votedLaw_ID, 9)
        End If

        bottom_x = bottom_x + IO_AddTextAndReturnHeight(textstring, 0, bottom_x, 820, IO_ColNr.Black, IO_FontNr.Regular)

        bottom_x = bottom_x + 5
        ' Effects come from column 10 for both vote types; the retract heading warns that these
        ' effects are what will be lost.
        If activeVoteID = 1 Then
            textstring = "LAW EFFECTS: " & game.Data.StringListObj(myStringListLawGraph).GetData(0, votedLaw_ID, 10)
        ElseIf activeVoteID >= 2 Then
            textstring = "LAW EFFECTS (We'll lose with Retract): " & game.Data.StringListObj(myStringListLawGraph).GetData(0, votedLaw_ID, 10)
        End If
        lawCostUnit = CInt(Val(game.Data.StringListObj(myStringListLawGraph).GetData(0, votedLaw_ID, 11)))
        lawCostPerc = CInt(Val(game.Data.StringListObj(myStringListLawGraph).GetData(0, votedLaw_ID, 12)))
        ' Helper_GetLawCost turns the unit and percentage columns into the percentage shown in the
        ' cost line.
        dictatorLawBP = republicaObj.Helper_GetLawCost(lawCostUnit, lawCostPerc)


        textstring = textstring & " "
        ' Units 1, 2 and 3 are shown as BP, PP and Credits; any other unit, including 0 from a
        ' blank column, is described as free. The minimum cost clause appears only when
        ' Helper_GetMinimumLawCost returns more than zero.
        If lawCostUnit = 1 Then
            textstring = textstring & "Costs: " & dictatorLawBP.ToString & "% of remaining BP"
            CalcVar = republicaObj.Helper_GetMinimumLawCost(votedLaw_ID)
            If CalcVar > 0 Then
                textstring = textstring & " or minimal cost of " & CalcVar.ToString & " BP."
            Else
                textstring = textstring & "."
            End If
        ElseIf lawCostUnit = 2 Then
            textstring = textstring & "Costs: " & dictatorLawBP.ToString & "% of remaining PP"
            CalcVar = republicaObj.Helper_GetMinimumLawCost(votedLaw_ID)
            If CalcVar > 0 Then
                textstring = textstring & " or minimal cost of " & CalcVar.ToString & " PP."
            Else
                textstring = textstring & "."
            End If
        ElseIf lawCostUnit = 3 Then
            textstring = textstring & "Costs: " & dictatorLawBP.ToString & "% of remaining Credits"
            CalcVar = republicaObj.Helper_GetMinimumLawCost(votedLaw_ID)
            If CalcVar > 0 Then
                textstring = textstring & " or minimal cost of " & CalcVar.ToString & " Crd."
            Else
                textstring = textstring & "."
            End If
        Else
            textstring = textstring & "This Law doesn't cost anything (no BP/PP/Crd upkeep)."
        End If

        bottom_x = bottom_x + IO_AddTextAndReturnHeight(textstring, 0, bottom_x, 820, IO_ColNr.Black, IO_FontNr.Regular)

        bottom_x = bottom_x + 15

        'VOTE COMMENTARY PART
        'select all factions that happen to follow this law
        faschlist = New SimpleList
        ' First pass over the faction list: columns 3, 11, 0 and 6 hold regime id, votes, faction
        ' id and leader character. Only factions of this regime that have votes and a leader
        ' (column 6 not -1) enter faschlist, with the signed score as weight and the leader
        ' character as Data1.
        For loopCounter = 0 To game.Data.StringListObj(factionStringListID).Length
            rowid = CInt(Val(game.Data.StringListObj(factionStringListID).Data(loopCounter, 3))) 'regime_id
            If rowid = yourRegimeId Then 'only matters that they are of our regime
                rowid2 = CInt(Val(game.Data.StringListObj(factionStringListID).Data(loopCounter, 11))) 'votes
                If rowid2 > 0 Then 'faction has votes
                    rowid3 = CInt(Val(game.Data.StringListObj(factionStringListID).Data(loopCounter, 0))) 'factionid
                    smartFactionID = CInt(Val(game.Data.StringListObj(factionStringListID).Data(loopCounter, 6))) 'if -1 we have no leader of the faction

                    CalcVar = republicaObj.Helper_FactionLawSupportScore(rowid3, votedLaw_ID).moddy
                    ' For a retract vote the sign is flipped, so a higher score means more support
                    ' for the motion on the table.
                    If activeVoteID >= 2 Then CalcVar = 0 - CalcVar


                    If smartFactionID > -1 Then
                        faschlist.Add(rowid3, CalcVar, smartFactionID, 0, 0, 0, 0, True, False)
                    End If
                End If
            End If
        Next loopCounter
        ' After the descending sort, index 0 holds the most supportive leader and index Counter
        ' the least supportive one.
        faschlist.ReverseSortHighSpeed(False) 'sorts descending (Highest First)

        ' If the top weight is positive, that leader speaks on the left. A second, least
        ' supportive leader speaks on the right only when there are at least two entries and the
        ' last weight is zero or below. For example, weights 30, 5 and -10 show the 30 and the -10
        ' leaders, while 30 and 5 show only the first.
        If faschlist.Counter > -1 And faschlist.Weight(0) > 0 Then 'get initial leader first YES VOTE, only if it is in favor
            bottom_x = bottom_x - 3
            candidateCharacterid = faschlist.Data1(0)
            popeventid = CheckGetEventByLib("SE_Present", 531, 0, 0)
            textstring = GetLeaderName(candidateCharacterid, True) & " and Faction Leader of " & game.Data.StringListObj(factionStringListID).GetData(0, faschlist.Id(0), 4) & "."
            Helper_AddPortraitUdsCode(candidateCharacterid, window_x + 3, bottom_x + 4, 57, 80, regimeid, 0, "CHARID", candidateCharacterid, popeventid, False, textstring, "", 0, 0)


            candidateQuotePicture = 75
            ' The boolean passed to GetLawQuote is True only for enact votes, so the same leader
            ' can get a different quote for a retract.
            candidateQuote = republicaObj.GetLawQuote(votedLaw_ID, (activeVoteID = 1), candidateCharacterid)

            ' Only the left speaker's quote can be replaced. A forced-vote bonus with no follow-up
            ' law gives the "too many Laws" line, while a follow-up law id above zero names that
            ' law from column 2 of the law graph.
            If loyaltybonus > 0 And votedIdeology < 1 Then 'if the loyalty check did not already set a law, but our force vote option is available
                candidateQuote = "We have too many Laws at the moment, we must retract this one."
            ElseIf votedIdeology > 0 Then
                LawDesc = game.Data.StringListObj(myStringListLawGraph).GetData(0, votedIdeology, 2)
                candidateQuote = "Retracting this Law will make place to enact '" & LawDesc & "' next session."
            End If

            ' The left quote sits on a white cloud image; the opposing quote uses a reddish tint
            ' (240 green and blue) so the two sides read apart.
            IO_AddTemporaryPic(candidateQuotePicture, bottom_x, 326, 86, "shadow/interface/cloudy.png", System.Drawing.Color.FromArgb(255, 255, 255, 255), 0)
            'Write the Paragraph
            IO_AddText(candidateQuote, candidateQuotePicture + 17, bottom_x + 3, 270, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

            ' Placed 400 pixels to the right of the first quote, level with it, so both speeches
            ' share one 88-pixel band.
            If faschlist.Counter > 0 And faschlist.Weight(faschlist.Counter) <= 0 Then
                quoteOffsetX = 400
                candidateCharacterid = faschlist.Data1(faschlist.Counter)
                popeventid = CheckGetEventByLib("SE_Present", 531, 0, 0)
                textstring = GetLeaderName(candidateCharacterid, True) & " and Faction Leader of " & game.Data.StringListObj(factionStringListID).GetData(0, faschlist.Id(faschlist.Counter), 4) & "."
                Helper_AddPortraitUdsCode(candidateCharacterid, window_x + 3 + quoteOffsetX, bottom_x + 4, 57, 80, regimeid, 0, "CHARID", candidateCharacterid, popeventid, False, textstring, "", 0, 0)


                candidateQuotePicture = 75
                candidateQuote = republicaObj.GetLawQuote(votedLaw_ID, (activeVoteID = 1), candidateCharacterid)

                IO_AddTemporaryPic(candidateQuotePicture + quoteOffsetX, bottom_x, 326, 86, "shadow/interface/cloudy.png", System.Drawing.Color.FromArgb(255, 255, 240, 240), 0)
                'Write the Paragraph
                IO_AddText(candidateQuote, candidateQuotePicture + 17 + quoteOffsetX, bottom_x + 3, 270, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            End If

            bottom_x = bottom_x + 88

        ElseIf faschlist.Counter > -1 AndAlso faschlist.Weight(faschlist.Counter) <= 0 Then 'no leader is in favor, so only the least supportive leader speaks
            survey = 0
            candidateCharacterid = faschlist.Data1(faschlist.Counter)
            popeventid = CheckGetEventByLib("SE_Present", 531, 0, 0)
            textstring = GetLeaderName(candidateCharacterid, True) & " and Faction Leader of " & game.Data.StringListObj(factionStringListID).GetData(0, faschlist.Id(faschlist.Counter), 4) & "."
            Helper_AddPortraitUdsCode(candidateCharacterid, window_x + 3 + survey, bottom_x + 4, 57, 80, regimeid, 0, "CHARID", candidateCharacterid, popeventid, False, textstring, "", 0, 0)


            candidateQuotePicture = 75
            candidateQuote = republicaObj.GetLawQuote(votedLaw_ID, (activeVoteID = 1), candidateCharacterid)

            IO_AddTemporaryPic(candidateQuotePicture + survey, bottom_x, 326, 86, "shadow/interface/cloudy.png", System.Drawing.Color.FromArgb(255, 255, 240, 240), 0)
            'Write the Paragraph
            IO_AddText(candidateQuote, candidateQuotePicture + 17 + survey, bottom_x + 3, 270, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

            ' Advances past the portrait-and-cloud band, whose portraits are 80 high and clouds 86
            ' high.
            bottom_x = bottom_x + 88
        End If

        'Display the full Vote List Header and Rows
        profileStringListID = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 202, 0, 0))

        popheader = "FACTION NAME"
        popYourEventText = "VOTES"
        lawid = "INTENT"
        effortcost = "SWAY EFFORT REQ"

        'Add texts and return their individual height
        textcolor = IO_AddTextAndReturnHeight(popheader, 0, bottom_x, 200, IO_ColNr.Black, IO_FontNr.Regular)
        If textcolor > maxHeight Then maxHeight = textcolor
        textcolor = IO_AddTextAndReturnHeight(popYourEventText, 205, bottom_x, 200, IO_ColNr.Black, IO_FontNr.Regular)
        If textcolor > maxHeight Then maxHeight = textcolor
        textcolor = IO_AddTextAndReturnHeight(lawid, 410, bottom_x, 200, IO_ColNr.Black, IO_FontNr.Regular)
        If textcolor > maxHeight Then maxHeight = textcolor
        textcolor = IO_AddTextAndReturnHeight(effortcost, 615, bottom_x, 200, IO_ColNr.Black, IO_FontNr.Regular)
        If textcolor > maxHeight Then maxHeight = textcolor

        bottom_x = bottom_x + maxHeight
        'Maximum Line Height available

        'Requires a loop for each line (single line excluding header)
        rowid = 0
        survey2 = 0
        survey3 = 0
        ' Second pass over the same faction list. Unlike the first pass, it does not require a
        ' leader, so factions without one still get a row and still count toward the predicted
        ' outcome.
        For loopCounter = 0 To game.Data.StringListObj(factionStringListID).Length
            rowid3 = CInt(Val(game.Data.StringListObj(factionStringListID).Data(loopCounter, 3))) 'regime_id
            If rowid3 = yourRegimeId Then 'only matters that they are of our regime
                rowid2 = CInt(Val(game.Data.StringListObj(factionStringListID).Data(loopCounter, 11))) 'votes
                If rowid2 > 0 Then 'faction has votes
                    'these variables will be updated with every new row of content
                    rowid = 0
                    popheader = ""
                    popYourEventText = ""
                    lawid = ""
                    effortcost = ""

                    ' rowid ends up as 1 here. The profile loop below may overwrite it with a
                    ' stance mode, and the row is drawn only if the final value is above zero.
                    rowid = rowid + 1

                    rowid3 = CInt(Val(game.Data.StringListObj(factionStringListID).Data(loopCounter, 0))) 'factionid


                    ' The score is adjusted in a fixed order: flipped for retract votes, then
                    ' raised by the forced-vote bonus on retracts, then floored at 5 for the
                    ' initiating faction, then capped at 999. For example, a retract with raw
                    ' score 12 and bonus 20 gives -12 + 20 = 8, which counts in favor. These
                    ' adjustments do not apply to faschlist, so quote order can differ from the
                    ' table.
                    CalcVar = republicaObj.Helper_FactionLawSupportScore(rowid3, votedLaw_ID).moddy
                    If activeVoteID >= 2 Then CalcVar = 0 - CalcVar

                    If activeVoteID >= 2 And loyaltybonus > 0 Then CalcVar = CalcVar + loyaltybonus 'if we can use forcefully vote we can also eleminate the pipsqueak law bonus

                    If initiativeid = rowid3 Then 'faction initiative bonus
                        CalcVar = Math.Max(CalcVar, 5)
                    End If


                    If CalcVar > 999 Then CalcVar = 999


                    ' A score of zero counts as against. The sums are vote totals (column 11), not
                    ' faction counts.
                    If CalcVar > 0 Then survey2 = survey2 + rowid2
                    If CalcVar <= 0 Then survey3 = survey3 + rowid2


                    textstring = CalcVar.ToString

                    If CalcVar > 0 Then textstring = "+" & textstring

                    LawDesc = game.Data.StringListObj(factionStringListID).Data(loopCounter, 4)
                    ' Names longer than 16 characters are cut to 16 and marked with a dot before
                    ' the column 10 value is added in brackets. The full name is kept after ";;"
                    ' inside the << >> markers, the same pattern the intent cell uses for the
                    ' score's texty.
                    If LawDesc.Length > 16 Then LawDesc = Left(LawDesc, 16) & "."
                    LawDesc = LawDesc & " (" & game.Data.StringListObj(factionStringListID).Data(loopCounter, 10) & ")"
                    popheader = popheader & "<<" & LawDesc & ";;" & game.Data.StringListObj(factionStringListID).Data(loopCounter, 4) & ">>"

                    If CalcVar > 0 Then
                        popYourEventText = popYourEventText & rowid2.ToString & " in favor"
                    Else
                        popYourEventText = popYourEventText & rowid2.ToString & " against"
                    End If


                    lawid = lawid & "<<" & textstring & ";;"
                    lawid = lawid & republicaObj.Helper_FactionLawSupportScore(rowid3, votedLaw_ID).texty & ">>"

                    ' The required effort depends only on the size of the adjusted score, not its
                    ' sign: up to 20 is Influence, 21 to 40 Strong Influence, 41 to 80 Forbid,
                    ' above 80 Impossible. For example, -35 gives 35 and shows Strong Influence.
                    CalcVar = Math.Abs(CalcVar)
                    textstring = ""
                    If CalcVar <= 20 Then
                        textstring = "Influence"
                    ElseIf CalcVar <= 40 Then
                        textstring = "Strong Influence"
                    ElseIf CalcVar <= 80 Then
                        textstring = "Forbid"
                    Else
                        textstring = "Impossible"
                    End If
                    effortcost = effortcost & textstring

                    'CREATING THE FACTION TOOLTIP BEGIN
                    'First lets find all profiles for this faction and add them to a string
                    vidname = "" 'faction ideology
                    faschview = ""
                    ' Every profile row whose column 0 matches the faction adds a line: its name
                    ' from column 1 with the first letter upper-cased, and a marker from mode 1
                    ' (---) to 6 (+++) in column 2. Other modes add no line but still set rowid.
                    For RowCounter = 0 To game.Data.StringListObj(profileStringListID).Length
                        If CInt(Val(game.Data.StringListObj(profileStringListID).Data(RowCounter, 0))) = rowid3 Then 'factionid
                            vidname = game.Data.StringListObj(profileStringListID).Data(RowCounter, 1) 'vid name
                            vidname = Left(vidname, 1).ToUpper() & Mid(vidname, 2)
                            rowid = CInt(Val(game.Data.StringListObj(profileStringListID).Data(RowCounter, 2))) 'vid mode
                            If rowid = 1 Then faschview = faschview & vidname & " ---" & vbCrLf
                            If rowid = 2 Then faschview = faschview & vidname & " --" & vbCrLf
                            If rowid = 3 Then faschview = faschview & vidname & " -" & vbCrLf
                            If rowid = 4 Then faschview = faschview & vidname & " +" & vbCrLf
                            If rowid = 5 Then faschview = faschview & vidname & " ++" & vbCrLf
                            If rowid = 6 Then faschview = faschview & vidname & " +++" & vbCrLf
                        End If
                    Next RowCounter
                    If faschview.Length < 1 Then faschview = "Faction has no Profile." & vbCrLf
                    ' With no matching profile, rowid is still 1 and the row is drawn. Otherwise
                    ' the last matching profile's mode decides, and a mode of zero or below hides
                    ' the row while its votes stay counted.
                    If rowid > 0 Then 'shows vid info on/off

                        textcolor = IO_AddTextAndReturnHeight(popheader, 0, bottom_x, 200, IO_ColNr.Black, IO_FontNr.Regular)

                        'Create a new Event Picture, 21 pixels high
                        eventid = CheckGetEventByLib("SE_Present", 1761, 0, 0)
                        ' A 21-pixel clickable picture covers the name cell. Its text repeats the
                        ' full name, the column 10 value and the stances, and a click passes
                        ' FACTIONID to the faction event.
                        IO_AddEventPic(0, bottom_x, 200, 21, -1, game.Data.StringListObj(factionStringListID).Data(loopCounter, 4) & " (" & game.Data.StringListObj(factionStringListID).Data(loopCounter, 10) & ")" & vbCrLf & vbCrLf & faschview & vbCrLf & "Click for detailed Faction information", eventid, "FACTIONID", rowid3, 0)

                        If textcolor > maxHeight Then maxHeight = textcolor

                        textcolor = IO_AddTextAndReturnHeight(popYourEventText, 205, bottom_x, 200, IO_ColNr.Black, IO_FontNr.Regular)
                        If textcolor > maxHeight Then maxHeight = textcolor
                        textcolor = IO_AddTextAndReturnHeight(lawid, 410, bottom_x, 200, IO_ColNr.Black, IO_FontNr.Regular)
                        If textcolor > maxHeight Then maxHeight = textcolor
                        textcolor = IO_AddTextAndReturnHeight(effortcost, 615, bottom_x, 200, IO_ColNr.Black, IO_FontNr.Regular)
                        If textcolor > maxHeight Then maxHeight = textcolor

                        bottom_x = bottom_x + maxHeight
                        'Maximum Line Height available
                    End If

                End If
            End If
        Next loopCounter

        textcolor = 0
        maxHeight = 0
        bottom_x = bottom_x + 15

        ' The comparison is strict, so a tie predicts a vote against; for example, 40 votes in
        ' favor and 40 against shows "Vote against".
        If survey2 > survey3 Then
            textstring = "PROBABLE OUTCOME: Vote in favor"
        Else
            textstring = "PROBABLE OUTCOME: Vote against"
        End If
        bottom_x = bottom_x + IO_AddTextAndReturnHeight(textstring, 0, bottom_x, 600, IO_ColNr.Black, IO_FontNr.Regular)


        ' All seven CHOICE buttons report to this event. The base costs are 80, 40 and 20 PP with
        ' 9, 6 and 3 percent Word for the strongest, strong and weak efforts.
        historyLibID = CheckGetEventByLib("SE_Present", 517, 0, 0)
        popyourventpicdecsecondary = 80
        popyourEventpicdecmain = 40
        popyourEventpicdecminor = 20
        paramID = 9
        parstring1 = 6
        strnr = 3
        lineStep = 32

        ' A Senate halves the costs. CInt rounds halves to even, so the Word costs become 4, 3 and
        ' 2 (from 4.5, 3 and 1.5), floored at 1.
        If playerIsSenate = True Then
            popyourventpicdecsecondary = CInt(popyourventpicdecsecondary / 2)
            popyourEventpicdecmain = CInt(popyourEventpicdecmain / 2)
            popyourEventpicdecminor = CInt(popyourEventpicdecminor / 2)

            paramID = Math.Max(1, CInt(paramID / 2))
            parstring1 = Math.Max(1, CInt(parstring1 / 2))
            strnr = Math.Max(1, CInt(strnr / 2))
        End If

        ' A Politburo quarters the PP costs and rounds the Word costs up: 80, 40, 20 PP become 20,
        ' 10, 5 and 9, 6, 3 percent become 3, 2, 1. If both flags are set, both scalings apply in
        ' turn, for example 80 to 40 to 10.
        If playerIsPolitburo = True Then
            popyourventpicdecsecondary = CInt(popyourventpicdecsecondary / 4)
            popyourEventpicdecmain = CInt(popyourEventpicdecmain / 4)
            popyourEventpicdecminor = CInt(popyourEventpicdecminor / 4)

            paramID = Math.Max(1, CInt(Math.Ceiling(paramID / 4)))
            parstring1 = Math.Max(1, CInt(Math.Ceiling(parstring1 / 4)))
            strnr = Math.Max(1, CInt(Math.Ceiling(strnr / 4)))
        End If

        ' Column 7 is the same effort key read at the top. Its stored amount in the faction wealth
        ' list, feffort, feeds the effect figures in each button hint.
        lawText = game.Data.StringListObj(myStringListLawGraph).GetData(0, votedLaw_ID, 7)
        feffort = CInt(Val(game.Data.StringListObj(myStringListFactionWealth).GetData2(0, yourRegimeId, 1, lawText, 2)))
        factionIDText = ""

        'DO NOTHING
        IO_AddButton("LEAN BACK", window_x + 570, bottom_x + 22, 250, "CHOICE", 4, 0, "Don't make any efforts. Let the votes be cast freely. Costs no PP to play. " & factionIDText, historyLibID, 4)

        lawInfoEventID = CheckGetEventByLib("SE_Present", 1759, 0, 0)
        ' LAW INFO passes the voted law id under LAWID to its own event rather than to the vote's
        ' history event.
        IO_AddButton("LAW INFO", window_x + 570, bottom_x + 102, 250, "LAWID", votedLaw_ID, 0, "Click to see more information on the Law being voted on.", lawInfoEventID, 3)


        ' Each influence button repeats one pattern: clear the flag and hint, flag it if ResPts is
        ' below the button's PP cost, append the effect figure, then let a computer block override
        ' both. The flag is passed to IO_AddButton as its seventh argument.
        myVoteLawBPCost = 0
        If game.Data.RegimeObj(game.Data.Turn).ResPts < popyourventpicdecsecondary Then
            myVoteLawBPCost = 1
            factionIDText = "Not enough PP to play. "
        End If
        ' Retract votes show the effect as a plain share of feffort with a sign opposite to enact
        ' votes. For example, feffort 50 on a retract gives CInt(50 * 0.2) = 10 and the hint "-10"
        ' followed by the key.
        If activeVoteID >= 2 Then
            factionIDText = factionIDText & "-" & CInt(feffort * 0.2).ToString & " " & lawText & "."
        Else
            factionIDText = factionIDText & "+" & GetInversePercentage(feffort, 20, 100).ToString & " " & lawText & "."
        End If
        ' A computer block replaces the whole hint, so the PP shortage note and the effect figure
        ' are no longer shown.
        If playerInfluencePlus = True And malusMod >= 1 Then
            myVoteLawBPCost = 1
            factionIDText = "Syndic Computer does not approve. It is blocking your means to influence the Parliament."
        End If
        'FOR LAW
        IO_AddButton("COMMAND FAVORABLE VOTE [" & popyourventpicdecsecondary.ToString & "PP] [-" & paramID.ToString & "% Word]", window_x, bottom_x + 22, 550, "CHOICE", 1, myVoteLawBPCost, "Maximum effort to sway the vote in favor of the proposal. " & factionIDText, historyLibID, 3)

        myVoteLawBPCost = 0
        factionIDText = ""
        bottom_x = bottom_x + lineStep
        If game.Data.RegimeObj(game.Data.Turn).ResPts < popyourEventpicdecmain Then
            myVoteLawBPCost = 1
            factionIDText = "Not enough PP to play. "
        End If
        If activeVoteID >= 2 Then
            factionIDText = factionIDText & "-" & CInt(feffort * 0.15).ToString & " " & lawText & "."
        Else
            factionIDText = factionIDText & "+" & GetInversePercentage(feffort, 15, 100).ToString & " " & lawText & "."
        End If
        If playerInfluencePlus = True And malusMod >= 2 Then
            myVoteLawBPCost = 1
            factionIDText = "Syndic Computer does not approve. It is blocking your means to influence the Parliament."
        End If
        'FOR LAW - STRONG
        IO_AddButton("INFLUENCE STRONGLY IN FAVOR [" & popyourEventpicdecmain.ToString & "PP] [-" & parstring1.ToString & "% Word]", window_x, bottom_x + 22, 550, "CHOICE", 2, myVoteLawBPCost, "Strong effort to sway the vote in favor of the proposal. " & factionIDText, historyLibID, 3)

        myVoteLawBPCost = 0
        factionIDText = ""
        bottom_x = bottom_x + lineStep
        If game.Data.RegimeObj(game.Data.Turn).ResPts < popyourEventpicdecminor Then
            myVoteLawBPCost = 1
            factionIDText = "Not enough PP to play. "
        End If
        If activeVoteID >= 2 Then
            factionIDText = factionIDText & "-" & CInt(feffort * 0.1).ToString & " " & lawText & "."
        Else
            factionIDText = factionIDText & "+" & GetInversePercentage(feffort, 10, 100).ToString & " " & lawText & "."
        End If
        If playerInfluencePlus = True And malusMod >= 3 Then
            myVoteLawBPCost = 1
            factionIDText = "Syndic Computer does not approve. It is blocking your means to influence the Parliament."
        End If
        'FOR LAW - WEAK
        IO_AddButton("INFLUENCE IN FAVOR [" & popyourEventpicdecminor.ToString & "PP] [-" & strnr.ToString & "% Word]", window_x, bottom_x + 22, 550, "CHOICE", 3, myVoteLawBPCost, "Effort to sway the vote in favor of the proposal. " & factionIDText, historyLibID, 3)

        ' After the three favor buttons, one line step plus 10 extra pixels separate them from the
        ' against group.
        bottom_x = bottom_x + lineStep

        myVoteLawBPCost = 0
        factionIDText = ""
        bottom_x = bottom_x + 10
        ' The against buttons run in reverse order, weakest first. They send CHOICE 5 to 7 with
        ' shares of 5, 10 and 15 percent, so each against effort moves less than the favor effort
        ' at the same PP cost.
        If game.Data.RegimeObj(game.Data.Turn).ResPts < popyourEventpicdecminor Then
            myVoteLawBPCost = 1
            factionIDText = "Not enough PP to play. "
        End If
        If activeVoteID >= 2 Then
            factionIDText = factionIDText & "+" & CInt(feffort * 0.05).ToString & " " & lawText & "."
        Else
            factionIDText = factionIDText & "-" & GetInversePercentage(feffort, 5, 100).ToString & " " & lawText & "."
        End If
        ' The against side is blocked through playerInfluenceMinus with the thresholds mirrored:
        ' the weak button needs malusMod 3 and the veto only 1.
        If playerInfluenceMinus = True And malusMod >= 3 Then
            myVoteLawBPCost = 1
            factionIDText = "Syndic Computer does not approve. It is blocking your means to influence the Parliament."
        End If
        'AGAINST LAW
        IO_AddButton("INFLUENCE AGAINST [" & popyourEventpicdecminor.ToString & "PP] [-" & strnr.ToString & "% Word]", window_x, bottom_x + 22, 550, "CHOICE", 5, myVoteLawBPCost, "Effort to sway the vote against the proposal. " & factionIDText, historyLibID, 3)

        myVoteLawBPCost = 0
        factionIDText = ""
        bottom_x = bottom_x + lineStep
        If game.Data.RegimeObj(game.Data.Turn).ResPts < popyourEventpicdecmain Then
            myVoteLawBPCost = 1
            factionIDText = "Not enough PP to play. "
        End If
        If activeVoteID >= 2 Then
            factionIDText = factionIDText & "+" & CInt(feffort * 0.1).ToString & " " & lawText & "."
        Else
            factionIDText = factionIDText & "-" & GetInversePercentage(feffort, 10, 100).ToString & " " & lawText & "."
        End If
        If playerInfluenceMinus = True And malusMod >= 2 Then
            myVoteLawBPCost = 1
            factionIDText = "Syndic Computer does not approve. It is blocking your means to influence the Parliament."
        End If
        'AGAINST LAW - STRONG
        IO_AddButton("INFLUENCE STRONGLY AGAINST [" & popyourEventpicdecmain.ToString & "PP] [-" & parstring1.ToString & "% Word]", window_x, bottom_x + 22, 550, "CHOICE", 6, myVoteLawBPCost, "Strong effort to sway the vote against the proposal. " & factionIDText, historyLibID, 3)

        myVoteLawBPCost = 0
        factionIDText = ""
        bottom_x = bottom_x + lineStep
        If game.Data.RegimeObj(game.Data.Turn).ResPts < popyourventpicdecsecondary Then
            myVoteLawBPCost = 1
            factionIDText = "Not enough PP to play. "
        End If
        If activeVoteID >= 2 Then
            factionIDText = factionIDText & "+" & CInt(feffort * 0.15).ToString & " " & lawText & "."
        Else
            factionIDText = factionIDText & "-" & GetInversePercentage(feffort, 15, 100).ToString & " " & lawText & "."
        End If
        If playerInfluenceMinus = True And malusMod >= 1 Then
            myVoteLawBPCost = 1
            factionIDText = "Syndic Computer does not approve. It is blocking your means to influence the Parliament."
        End If
        'AGAINST LAW - FORBID
        IO_AddButton("VETO (forbid favorable vote) [" & popyourventpicdecsecondary.ToString & "PP] [-" & paramID.ToString & "% Word]", window_x, bottom_x + 22, 550, "CHOICE", 7, myVoteLawBPCost, "Maximum effort to sway the vote against the proposal. " & factionIDText, historyLibID, 3)

        bottom_x = bottom_x + lineStep


        bottom_x = bottom_x + 15
        ' The closing text from Helper_TextExtro is placed 15 pixels below the last button row.
        textstring = Helper_TextExtro(1, 0)
        IO_AddText(textstring, 0, bottom_x, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub

End Class
