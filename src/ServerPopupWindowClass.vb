''' <summary>
''' The PBEM++ server pop-up (EditObj.PopupValue 15, opened by RegisterPopup and by the PBEM++
''' window PbemPlusWindowClass after they set EditObj.ServerCommand). At its first tick it runs
''' ServerClass.Go for that command on a worker thread, since Go waits for the server's reply. Every
''' tick it shows the step, the status and the steps' log (EditObj.ServerTextBuffer), and when Go is
''' done the replies of the command. CANCEL sets EditObj.ServerOrderCancel while it runs; CLOSE goes
''' back to the screen under the pop-up.
''' </summary>
Public Class ServerPopupWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' The client that runs the command. Its baseurl and exchangebaseurl may be changed before
    ''' the first tick.
    ''' </summary>
    Public ServerObj As ServerClass
    ''' <summary>
    ''' The text shown under the title; the window is drawn again when it changes.
    ''' </summary>
    Public ShownText As String = ""
    Dim ServerThread As System.Threading.Thread
    Dim cancelid As Integer
    Dim closeid As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 600, 480, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        ' Replies and progress of an earlier command are not shown for this one; an earlier
        ' cancel (also set by ServerClass when the connection fails) does not stop this one.
        game.EditObj.ServerOrderCancel = False
        game.EditObj.ServerStatus = ServerStatusType.None
        game.EditObj.ServerSerialReply = ServerSerialReplyType.None
        game.EditObj.ServerRegisterReply = ServerRegisterReplyType.None
        game.EditObj.ServerAuthReply = ServerAuthReplyType.None
        game.EditObj.ServerGenericReply = ServerGenericReplyType.None
        game.EditObj.ServerUploadSize = 0
        game.EditObj.ServerUploadDone = 0
        game.EditObj.ServerDownloadDone = 0
        ServerObj = New ServerClass(game)
        View()
    End Sub

    ''' <summary>
    ''' The worker thread. A failure (no logs folder, a reply Go cannot read) ends the command
    ''' with its message in the log instead of ending the program.
    ''' </summary>
    Private Sub RunServer()
        Try
            ServerObj.Go()
        Catch ex As Exception
            game.EditObj.ServerTextBuffer &= "Error: " & ex.Message & vbCrLf
            game.EditObj.ServerLostConnect = True
            game.EditObj.ServerStatus = ServerStatusType.Completed
        End Try
    End Sub

    ''' <summary>
    ''' Go sets ServerStatus Completed as its last act.
    ''' </summary>
    Private Function Done() As Boolean
        If IsNothing(ServerThread) Then Return False
        Return game.EditObj.ServerStatus = ServerStatusType.Completed
    End Function

    Private Function GetText() As String
        Dim e As EditClass = game.EditObj
        Dim tex As String
        Dim stepnr As Integer

        tex = "Command: " & e.ServerCommand.ToString & vbCrLf
        If Not Done() Then
            ' After the last step Go's loop counter is one past the steps.
            stepnr = Math.Max(1, Math.Min(e.ServerCommandStep, e.ServerCommandMaxStep))
            tex &= "Step " & stepnr.ToString & " of " & Math.Max(1, e.ServerCommandMaxStep).ToString & ": " & e.ServerStatus.ToString
            tex &= " (" & CInt(Math.Floor(Date.Now.Subtract(e.ServerStatusStartTime).TotalSeconds)).ToString & " s)" & vbCrLf
            If e.ServerUploadSize > 0 Then tex &= "Uploaded " & e.ServerUploadDone.ToString & " of " & e.ServerUploadSize.ToString & " bytes" & vbCrLf
            If e.ServerDownloadDone > 0 Then tex &= "Downloaded " & e.ServerDownloadDone.ToString & " bytes" & vbCrLf
            If e.ServerOrderCancel Then tex &= "Cancelling..." & vbCrLf
        End If
        tex &= vbCrLf & e.ServerTextBuffer
        If Done() Then
            tex &= vbCrLf
            Select Case e.ServerSerialReply
                Case ServerSerialReplyType.SerialRegistered
                    tex &= "Serial is registered"
                    If e.ServerRegisterUserNameReply <> "" Then tex &= " to " & e.ServerRegisterUserNameReply
                    tex &= "." & vbCrLf
                Case ServerSerialReplyType.SerialNotRegistered
                    tex &= "Serial is not registered." & vbCrLf
                Case ServerSerialReplyType.SerialFailure
                    tex &= "Serial check failed." & vbCrLf
                Case ServerSerialReplyType.NoConnection
                    tex &= "No connection for the serial check." & vbCrLf
            End Select
            If e.ServerRegisterReply = ServerRegisterReplyType.RegisterationSucces Then tex &= "Registration succeeded." & vbCrLf
            If e.ServerRegisterReply = ServerRegisterReplyType.RegisterationFailure Then tex &= "Registration failed." & vbCrLf
            If e.ServerAuthReply = ServerAuthReplyType.AuthSucces Then tex &= "Login succeeded." & vbCrLf
            If e.ServerAuthReply = ServerAuthReplyType.AuthFailure Then tex &= "Login failed." & vbCrLf
            If e.ServerGenericReply = ServerGenericReplyType.Succes Then tex &= "The server carried out the command." & vbCrLf
            If e.ServerGenericReply = ServerGenericReplyType.Failure Then tex &= "The server refused the command." & vbCrLf
            If e.ServerLostConnect Then tex &= "The connection with the server was lost." & vbCrLf
            tex &= "Server code: " & e.ServerExactErrorCode.ToString & vbCrLf
        End If
        Return tex
    End Function

    Public Sub View()
        Dim w As Integer = 600
        Dim h As Integer = 480

        If cancelid > 0 Then RemoveSubPart(cancelid) : cancelid = 0
        If closeid > 0 Then RemoveSubPart(closeid) : closeid = 0
        NewBackGroundAndClearAll(w, h)

        Dim gr As Drawing.Graphics = Drawing.Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, gr, 0, 0, w, h)
        If Not IsNothing(BackBitmap) Then BackBitmap.Dispose()
        BackBitmap = DirectCast(OwnBitmap.Clone, Drawing.Bitmap)
        DrawTextColouredBradatro(gr, "PBEM++ SERVER", game.BradatroFont1, 98, 27, Color.White)
        ShownText = GetText()
        DrawTextColouredConsoleMultiline(gr, ShownText, game.BradatroFont4, 80, 75, Color.White, 440, 320, False)
        gr.Dispose()

        If Done() Then
            closeid = AddSubPart(New TextButtonPartClass("Close", 200, "Back to the screen you came from.", OwnBitmap, 200, 410, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 200, 410, 200, 36, 1)
        Else
            cancelid = AddSubPart(New TextButtonPartClass("Cancel", 200, "Stop the communication with the server.", OwnBitmap, 200, 410, game.EditObj.ServerOrderCancel, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 200, 410, 200, 36, 1)
        End If
    End Sub

    Public Overrides Function handleTimer() As WindowReturnClass
        Dim ReturnValue As New WindowReturnClass
        If IsNothing(ServerThread) Then
            ServerThread = New System.Threading.Thread(AddressOf RunServer)
            ServerThread.IsBackground = True
            ServerThread.Start()
        End If
        If GetText() <> ShownText Then
            View()
            ReturnValue.SetFlag(True)
        End If
        Return ReturnValue
    End Function

    Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass
        Dim q As Integer
        Dim ReturnValue As New WindowReturnClass
        For q = 0 To SubPartCounter
            If x > SubPartX(q) And x < SubPartX(q) + SubPartW(q) AndAlso y > SubPartY(q) And y < SubPartY(q) + SubPartH(q) Then
                Select Case SubPartID(q)
                    Case cancelid
                        game.EditObj.ServerOrderCancel = True
                        View()
                        ReturnValue.SetFlag(True)
                        Return ReturnValue
                    Case closeid
                        ReturnValue.AddCommand(6, 0)
                        ReturnValue.SetFlag(True)
                        Return ReturnValue
                End Select
            End If
        Next
        Return ReturnValue
    End Function

End Class
