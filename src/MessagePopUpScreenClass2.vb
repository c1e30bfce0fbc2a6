''' <summary>
''' The pop-up screen (screen 14; MessagePopUpScreenClass is screen 10). Form1 keeps the screen under
''' it in StoredScreeny, shown darkened behind the pop-up. EditObj.PopupValue, set by whoever asks for
''' the pop-up, picks the window:
''' 0 BigMessageWindowClass (the report at EditObj.FromMessage), 1 MapSelectWindowClass (the target
''' hex of a card), 3 UnitSelectWindowClass (the unit a card is played on), 4 OfficerInfoWindowClass
''' (one officer's full information), 7 CombatResultWindowClass2 (the battle in TempCombat),
''' 8 BattleReportWindowClass for the battle in TempCombat once it has ended (its OK leads back to
''' the battle), 14 ActionCardWindowClass (the regime's cards in hand),
''' 15 ServerPopupWindowClass (EditObj.ServerCommand run on the PBEM++ server), 16 RegisterPopup,
''' 21 UDSPopupWindowClass (the page a hex's event set), 22 CombatSelectWindowClass (attackers for
''' OrderType 2, 11, 14 or 33), 28 BattlegroupWindowClass
''' (order mode 53 on the selected unit), 30 ArtSelectWindowClass (the attack's map choice, with the
''' eligible units marked on the map behind it), 36 BattleReportWindowClass for the history's
''' EditObj.HisDefBattleReport, 37 BattleReportWindowClass for EditObj.HisAttBattleReport,
''' 45 OfficerPoolPopupClass (the officer pool for the order unit), 51 ATCreditsInfoWindowClass (the
''' credits), 52 SimpleDynamicGfxWindow (the figurines of troop type EditObj.TempSFType),
''' 53 SpecialWindowClass8 (the blueprints) over a CLOSE, 54 SpecialWindowClass9 (the political system).
''' Any other value (and 8 while the battle is fought) has no window: the question pop-up
''' (QuestionWindow) shows its title, or the question the caller set, with CLOSE instead, for 8
''' leading back to the battle.
''' </summary>
Public Class MessagePopUpScreenClass2
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, -1, tformref)
        Dim g As Graphics
        Dim w As WindowClass
        Dim report As BattleReportClass

        If Not IsNothing(tformref.StoredScreeny) Then
            g = Graphics.FromImage(OwnBackground)
            If Not IsNothing(tformref.StoredScreeny.OwnBitmap) Then DrawSimple(g, tformref.StoredScreeny.OwnBitmap, 0, 0)
            DrawBlock(g, 0, 0, Game.ScreenWidth, Game.ScreenHeight, 0, 0, 0, 140)
            g.Dispose()
            ' Form1 calls MyDelegate when the pop-up closes; without one the screen below refreshes.
            If IsNothing(Game.EditObj.MyDelegate) Then Game.EditObj.MyDelegate = AddressOf tformref.StoredScreeny.DoRefresh
        End If

        w = Nothing
        Select Case Game.EditObj.PopupValue
            Case 0
                w = New BigMessageWindowClass(tGame)
            Case 1
                w = New MapSelectWindowClass(tGame)
            Case 3
                w = New UnitSelectWindowClass(tGame)
            Case 4
                w = New OfficerInfoWindowClass(tGame)
            Case 7
                w = New CombatResultWindowClass2(tGame, Game.ScreenWidth, Game.ScreenHeight)
            Case 8
                If Game.TempCombat.BattleEnded > 0 Then
                    Game.EditObj.HisDefBattleReportForHisWindow = Nothing
                    w = New BattleReportWindowClass(tGame, Game.TempCombat.attBattleReport)
                End If
            Case 14
                w = New ActionCardWindowClass(tGame)
            Case 15
                w = New ServerPopupWindowClass(tGame)
            Case 16
                w = New RegisterPopup(tGame)
            Case 21
                w = New UDSPopupWindowClass(tGame)
            Case 22
                w = New CombatSelectWindowClass(tGame)
            Case 28
                w = New BattlegroupWindowClass(tGame)
            Case 30
                w = New ArtSelectWindowClass(tGame)
            Case 36
                report = TryCast(Game.EditObj.HisDefBattleReport, BattleReportClass)
                If Not IsNothing(report) Then
                    Game.EditObj.HisDefBattleReportForHisWindow = report
                    w = New BattleReportWindowClass(tGame, report)
                End If
            Case 37
                If Not IsNothing(Game.EditObj.HisAttBattleReport) Then w = New BattleReportWindowClass(tGame, Game.EditObj.HisAttBattleReport)
            Case 45
                w = New OfficerPoolPopupClass(tGame)
            Case 51
                w = New ATCreditsInfoWindowClass(tGame)
            Case 52
                w = New SimpleDynamicGfxWindow(tGame)
            Case 53
                ' The designer has no way out of its own: the plain CLOSE pop-up shows its button
                ' under it.
                Game.EditObj.QuestionText = ""
                Game.EditObj.AnswerCount = 1
                Game.EditObj.AnswerText(1) = "CLOSE"
                Game.EditObj.AnswerTextMouseOver(1) = ""
                AddWindow(New ATFlexMessageWindowClass(tGame), CInt((Game.ScreenWidth - 800) / 2), Game.ScreenHeight - 200, 800, 200)
                w = New SpecialWindowClass8(tGame, Game.ScreenWidth - 100, Game.ScreenHeight - 120)
            Case 54
                w = New SpecialWindowClass9(tGame, Game.ScreenWidth, Game.ScreenHeight)
        End Select

        If IsNothing(w) Then
            Select Case Game.EditObj.PopupValue
                Case 8
                    Game.EditObj.QuestionText = "COMBAT DETAIL"
                Case Else
                    If Game.EditObj.QuestionText = "" Then Game.EditObj.QuestionText = "MESSAGE"
            End Select
            Game.EditObj.AnswerCount = 1
            Game.EditObj.AnswerText(1) = "CLOSE"
            Game.EditObj.AnswerTextMouseOver(1) = ""
            w = QuestionWindow()
        End If
        AddWindow(w, CInt((Game.ScreenWidth - w.OwnBitmap.Width) / 2), CInt((Game.ScreenHeight - w.OwnBitmap.Height) / 2), w.OwnBitmap.Width, w.OwnBitmap.Height)
    End Sub

    ''' <summary>
    ''' The window that asks EditObj.QuestionText: ATFlexMessageWindowClass here.
    ''' </summary>
    Protected Overridable Function QuestionWindow() As WindowClass
        Return New ATFlexMessageWindowClass(Game)
    End Function

    ''' <summary>
    ''' Closing the combat detail (8) reopens the battle. A window leaving the pop-up for another
    ''' screen (3) also drops the stored screen under it, so Form1 does not bring it back at the next
    ''' pop-up.
    ''' </summary>
    Private Function Leave(ByVal sr As ScreenReturnClass) As ScreenReturnClass
        If sr.ClosePopUp And Game.EditObj.PopupValue = 8 Then
            Game.EditObj.PopupValue = 7
            sr.ClosePopUp = False
            sr.OpenPopUp = True
            sr.NewScreen = 14
        End If
        If sr.NewScreen > 0 And Not sr.OpenPopUp And Not IsNothing(FormRef.StoredScreeny) Then
            FormRef.StoredScreeny.Dispose()
            FormRef.StoredScreeny = Nothing
        End If
        Return sr
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Return Leave(MyBase.HandleMouseClick(x, y, b))
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Return Leave(MyBase.HandleKeyPress(nr))
    End Function

    Public Overrides Function HandleKeyup(ByVal nr As Integer) As ScreenReturnClass
        Return Leave(MyBase.HandleKeyup(nr))
    End Function

    Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Return Leave(MyBase.HandleMouseUp(x, y, b))
    End Function

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Return Leave(MyBase.HandleTimer())
    End Function
End Class
