''' <summary>
''' The PBEM++ server pop-up (PopupValue 15) against the stand-in server in stubs/.
''' </summary>
Public Class ServerPopupTests

    <Fact>
    Public Sub RegisterPopupRegistersTheUserThroughTheServerPopup()
        Dim g As GameClass = TestGame.MakeGame()
        Dim port As Integer = OnlineTests.FreePort()
        Dim p As New PbemPlusServer.PbemPlusServerClass
        Dim s As MessagePopUpScreenClass2
        Dim w As ServerPopupWindowClass
        Dim sr As ScreenReturnClass
        Dim n As Integer

        Directory.CreateDirectory(g.AppPath & "logs")
        p.Start(port)
        Try
            g.EditObj.PbemSteam = True
            g.EditObj.PbemUserName = "dana"
            g.EditObj.PbemPassword = "pw d"
            g.EditObj.PbemEmail = "dana@example.org"
            ' Register User (320,410) asks for pop-up 15.
            Assert.Equal(14, New RegisterPopup(g).HandleMouseClick(330, 420, 1).CommandData(0))
            s = New MessagePopUpScreenClass2(g, g.FormRef)
            w = CType(s.WindowList(0), ServerPopupWindowClass)
            w.ServerObj.baseurl = "http://127.0.0.1:" & port.ToString & "/"
            ' The first tick starts the command; the window stays open while it runs.
            Assert.False(s.HandleTimer().ClosePopUp)
            n = 0
            Do While g.EditObj.ServerStatus <> ServerStatusType.Completed And n < 1500
                Threading.Thread.Sleep(10)
                n += 1
            Loop
            s.HandleTimer()
            Assert.Equal("dana", p.UserObj(0).Login)
            ' The account is made; the login's serial part is a licence server's and is refused.
            Assert.Contains("Registration succeeded.", w.ShownText)
            Assert.Contains("Login failed.", w.ShownText)
            Assert.Contains("Server code: 5", w.ShownText)
            ' CLOSE (200,410) goes back to the screen that opened the pop-up.
            sr = s.HandleMouseClick(s.WindowX(0) + 210, s.WindowY(0) + 420, 1)
            Assert.True(sr.ClosePopUp)
        Finally
            p.Stop()
            File.Delete(AppDomain.CurrentDomain.BaseDirectory & "editobj.txt")
            g.FormRef.Dispose()
        End Try
    End Sub

End Class
