Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' The PBEM log kept beside the game (masterlog.mlc, zipped). Every time a regime opens a turn of
''' a PBEM game an entry is written: game id, round, regime and the random code that regime got
''' for that opening. GameLoopMainWindowClass compares it with the code in the save to find a
''' wiped or copied log, and counts the entries of a round to find a turn opened twice. LastSave is
''' the creation time of the masterlogdir folder made when the log was last written.
''' </summary>
<Serializable()> _
Public Class MasterLogClass
    Public LastSave As Date
    ''' <summary>
    ''' Index of the last entry, -1 when the log is empty.
    ''' </summary>
    Public EntryCounter As Integer
    Public EntryGameID() As Integer
    Public EntryRound() As Integer
    Public EntryTurn() As Integer
    Public EntryCode() As Integer

    Public Sub New()
        EntryCounter = -1
        ReDim EntryGameID(0)
        ReDim EntryRound(0)
        ReDim EntryTurn(0)
        ReDim EntryCode(0)
    End Sub

    ''' <summary>
    ''' Adds an entry for one opening of a turn.
    ''' </summary>
    Public Sub SetEntry(ByVal tGameID As Integer, ByVal tRound As Integer, ByVal tTurn As Integer, ByVal tCode As Integer)
        EntryCounter = EntryCounter + 1
        ReDim Preserve EntryGameID(EntryCounter)
        ReDim Preserve EntryRound(EntryCounter)
        ReDim Preserve EntryTurn(EntryCounter)
        ReDim Preserve EntryCode(EntryCounter)
        EntryGameID(EntryCounter) = tGameID
        EntryRound(EntryCounter) = tRound
        EntryTurn(EntryCounter) = tTurn
        EntryCode(EntryCounter) = tCode
    End Sub

    ''' <summary>
    ''' The number of entries for this game, round and regime; with tCode above -1 only the entries
    ''' holding that code count.
    ''' </summary>
    Public Function ReturnQty(ByVal tGameID As Integer, ByVal tRound As Integer, ByVal tTurn As Integer, ByVal tCode As Integer) As Integer
        Dim i As Integer
        Dim qty As Integer
        qty = 0
        For i = 0 To EntryCounter
            If EntryGameID(i) = tGameID And EntryRound(i) = tRound And EntryTurn(i) = tTurn Then
                If tCode = -1 Or EntryCode(i) = tCode Then qty = qty + 1
            End If
        Next i
        Return qty
    End Function

    ''' <summary>
    ''' Writes the log to the file (the caller zips it afterwards).
    ''' </summary>
    Public Sub serialize(ByVal tFileName As String)
        Dim fs As FileStream
        Dim bf As New BinaryFormatter
        fs = New FileStream(tFileName, FileMode.Create, FileAccess.Write)
        bf.Serialize(fs, Me)
        fs.Close()
    End Sub

    ''' <summary>
    ''' Reads a log written by serialize (the caller unzips it first). A file that cannot be read
    ''' gives an empty log, so the checks see it as wiped.
    ''' </summary>
    Public Shared Function deserialize(ByVal tFileName As String) As MasterLogClass
        Dim fs As FileStream
        Dim bf As New BinaryFormatter
        Dim result As MasterLogClass
        fs = Nothing
        Try
            fs = New FileStream(tFileName, FileMode.Open, FileAccess.Read)
            result = CType(bf.Deserialize(fs), MasterLogClass)
        Catch
            result = New MasterLogClass()
        End Try
        If Not IsNothing(fs) Then fs.Close()
        Return result
    End Function
End Class
