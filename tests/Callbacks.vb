Imports System.Collections.Concurrent

''' <summary>
''' Callback objects that a console and a player hand in when they connect active; each records
''' the calls it receives.
''' </summary>
Public Class Recorder
    ''' <summary>
    ''' Each entry is one call: element 0 is the call's name, and its arguments follow in order, so
    ''' tests read the first argument as c(1). The server's callbacks can arrive while WaitFor
    ''' enumerates the queue. Enumerating a ConcurrentQueue takes a snapshot, so a call enqueued
    ''' meanwhile does not break the loop.
    ''' </summary>
    Public ReadOnly Calls As New ConcurrentQueue(Of Object())

    ''' <summary>
    ''' Waits up to ten seconds for a call of this name whose arguments match, and returns them.
    ''' </summary>
    Public Function WaitFor(ByVal name As String, Optional ByVal match As Func(Of Object(), Boolean) = Nothing) As Object()
        ' The deadline is taken from UtcNow, so a change of local clock during the wait does not
        ' stretch or cut it.
        Dim until As Date = Date.UtcNow.AddSeconds(10)
        Do
            ' Each pass scans the whole queue from the oldest call, and calls are never removed. A
            ' call that arrived before the step a test is waiting for therefore still matches
            ' unless the test passes a match to exclude it.
            For Each c As Object() In Calls
                ' The match receives the whole array, name included, so argument n is at index n.
                If CStr(c(0)) = name AndAlso (match Is Nothing OrElse match(c)) Then Return c
            Next
            ' The check comes after the scan, so at least one full scan happens. With 50 ms sleeps
            ' a wait makes about 200 scans before giving up.
            Threading.Thread.Sleep(50)
        Loop While Date.UtcNow < until
        ' An XunitException fails the test with a message that names the missing call.
        Throw New Xunit.Sdk.XunitException("No call " & name & " arrived.")
    End Function
End Class

''' <summary>
''' This is the console side of the callbacks. Each override of SchedulerApplication records its
''' call name and arguments instead of acting on them, so tests can wait in Log for what the server
''' sent.
''' </summary>
Public Class ConsoleCallback
    Inherits SchedulerApplication
    ''' <summary>
    ''' This name is returned as SchedulerName; the tests use "desk".
    ''' </summary>
    Public ReadOnly Name As String
    Public ReadOnly Log As New Recorder

    Public Sub New(ByVal name As String)
        Me.Name = name
    End Sub

    ''' <summary>
    ''' The ParamArray array itself is enqueued, so the name passed first by each override becomes
    ''' element 0 and the arguments keep their order.
    ''' </summary>
    Private Sub Record(ByVal ParamArray args() As Object)
        Log.Calls.Enqueue(args)
    End Sub

    ''' <summary>
    ''' This property reports the name given to the constructor.
    ''' </summary>
    Public Overrides ReadOnly Property SchedulerName() As String
        Get
            Return Name
        End Get
    End Property
    ''' <summary>
    ''' The entry is name, EventType, text: the type is at index 1 and the message at index 2.
    ''' </summary>
    Public Overrides Sub LogServerMessage(ByVal EventType As System.Diagnostics.EventLogEntryType, ByVal s As String)
        Record("LogServerMessage", EventType, s)
    End Sub
    ''' <summary>
    ''' The entry is name, EventType, player name, text, which is why ConnectionTests reads the
    ''' player name at index 2 and the text at index 3.
    ''' </summary>
    Public Overrides Sub LogPlayerMessage(ByVal EventType As System.Diagnostics.EventLogEntryType, ByVal name As String, ByVal s As String)
        Record("LogPlayerMessage", EventType, name, s)
    End Sub
    ''' <summary>
    ''' The new time is at index 1.
    ''' </summary>
    Public Overrides Sub SetSystemTime(ByVal value As System.DateTime)
        Record("SetSystemTime", value)
    End Sub
    Public Overrides Sub PlayerAdded(ByVal value As IServer.Player)
        Record("PlayerAdded", value)
    End Sub
    Public Overrides Sub PlayerChanged(ByVal value As IServer.Player)
        Record("PlayerChanged", value)
    End Sub
    Public Overrides Sub PlayerDeleted(ByVal value As IServer.Player)
        Record("PlayerDeleted", value)
    End Sub
    ''' <summary>
    ''' All six arguments are kept in the order they are received, indexes 1 to 6.
    ''' </summary>
    Public Overrides Sub PlayerPlaylistInfo(ByVal value As IServer.Player, ByVal CurrentPlaylistName As String, ByVal CurrentPlaylistFilename As String, ByVal CurrentPlaylistSequence As String, ByVal NextPlaylistName As String, ByVal NextPlaylistAt As Date)
        Record("PlayerPlaylistInfo", value, CurrentPlaylistName, CurrentPlaylistFilename, CurrentPlaylistSequence, NextPlaylistName, NextPlaylistAt)
    End Sub
    ''' <summary>
    ''' The thumbnail bytes are stored as the same array reference that was received, at index 2.
    ''' </summary>
    Public Overrides Sub PlayerThumbnail(ByVal value As IServer.Player, ByVal Thumbnail() As Byte)
        Record("PlayerThumbnail", value, Thumbnail)
    End Sub
    Public Overrides Sub GroupAdded(ByVal value As IServer.Group)
        Record("GroupAdded", value)
    End Sub
    Public Overrides Sub GroupChanged(ByVal value As IServer.Group)
        Record("GroupChanged", value)
    End Sub
    Public Overrides Sub GroupDeleted(ByVal value As IServer.Group)
        Record("GroupDeleted", value)
    End Sub
    Public Overrides Sub GroupPlayerAdded(ByVal value As IServer.GroupPlayer)
        Record("GroupPlayerAdded", value)
    End Sub
    Public Overrides Sub GroupPlayerDeleted(ByVal value As IServer.GroupPlayer)
        Record("GroupPlayerDeleted", value)
    End Sub
    Public Overrides Sub PlaylistAdded(ByVal value As IServer.Playlist)
        Record("PlaylistAdded", value)
    End Sub
    Public Overrides Sub PlaylistChanged(ByVal value As IServer.Playlist)
        Record("PlaylistChanged", value)
    End Sub
    Public Overrides Sub PlaylistDeleted(ByVal value As IServer.Playlist)
        Record("PlaylistDeleted", value)
    End Sub
    Public Overrides Sub TickerAdded(ByVal value As IServer.Ticker)
        Record("TickerAdded", value)
    End Sub
    Public Overrides Sub TickerChanged(ByVal value As IServer.Ticker)
        Record("TickerChanged", value)
    End Sub
    Public Overrides Sub TickerDeleted(ByVal value As IServer.Ticker)
        Record("TickerDeleted", value)
    End Sub
    Public Overrides Sub TextMessageAdded(ByVal value As IServer.TextMessage)
        Record("TextMessageAdded", value)
    End Sub
    Public Overrides Sub TextMessageChanged(ByVal value As IServer.TextMessage)
        Record("TextMessageChanged", value)
    End Sub
    Public Overrides Sub TextMessageDeleted(ByVal value As IServer.TextMessage)
        Record("TextMessageDeleted", value)
    End Sub
    Public Overrides Sub TextMessageAssignmentAdded(ByVal value As IServer.TextMessageAssignment)
        Record("TextMessageAssignmentAdded", value)
    End Sub
    Public Overrides Sub TextMessageAssignmentChanged(ByVal value As IServer.TextMessageAssignment)
        Record("TextMessageAssignmentChanged", value)
    End Sub
    Public Overrides Sub TextMessageAssignmentDeleted(ByVal value As IServer.TextMessageAssignment)
        Record("TextMessageAssignmentDeleted", value)
    End Sub
    Public Overrides Sub PlaylistItemAdded(ByVal value As IServer.PlayListItem)
        Record("PlaylistItemAdded", value)
    End Sub
    Public Overrides Sub PlaylistItemChanged(ByVal value As IServer.PlayListItem)
        Record("PlaylistItemChanged", value)
    End Sub
    Public Overrides Sub PlaylistItemDeleted(ByVal value As IServer.PlayListItem)
        Record("PlaylistItemDeleted", value)
    End Sub
    ''' <summary>
    ''' The assignment is at index 1; tests cast it to IServer.Assignment to match on its Group,
    ''' TVChannel or DBID.
    ''' </summary>
    Public Overrides Sub AssignmentAdded(ByVal value As IServer.Assignment)
        Record("AssignmentAdded", value)
    End Sub
    Public Overrides Sub AssignmentChanged(ByVal value As IServer.Assignment)
        Record("AssignmentChanged", value)
    End Sub
    Public Overrides Sub AssignmentDeleted(ByVal value As IServer.Assignment)
        Record("AssignmentDeleted", value)
    End Sub
    ''' <summary>
    ''' A setting arrives as a name at index 1 and a value of any type at index 2.
    ''' </summary>
    Public Overrides Sub ServerSetting(ByVal name As String, ByVal value As Object)
        Record("ServerSetting", name, value)
    End Sub
    ''' <summary>
    ''' The player's DBID arrives as a Double, and tests compare it with CDbl(c(1)) against
    ''' Player.DBID.
    ''' </summary>
    Public Overrides Sub PlayerIsAlive(ByVal id As Double)
        Record("PlayerIsAlive", id)
    End Sub
    ''' <summary>
    ''' Like PlayerIsAlive, the entry holds only the player's DBID.
    ''' </summary>
    Public Overrides Sub PlayerConnected(ByVal id As Double)
        Record("PlayerConnected", id)
    End Sub
    Public Overrides Sub PlayerDisconnected(ByVal id As Double)
        Record("PlayerDisconnected", id)
    End Sub
End Class

''' <summary>
''' This is the player side of the callbacks, which records each call the same way as
''' ConsoleCallback. It adds the player commands and can refuse files.
''' </summary>
Public Class PlayerCallback
    Inherits PlayerApplication
    Public ReadOnly Name As String
    Public ReadOnly Log As New Recorder
    ''' <summary>
    ''' When set, PutFile fails as a player with a full disk would.
    ''' </summary>
    Public RefuseFiles As Boolean

    Public Sub New(ByVal name As String)
        Me.Name = name
    End Sub

    Private Sub Record(ByVal ParamArray args() As Object)
        Log.Calls.Enqueue(args)
    End Sub

    ''' <summary>
    ''' This property reports the name given to the constructor.
    ''' </summary>
    Public Overrides ReadOnly Property PlayerName() As String
        Get
            Return Name
        End Get
    End Property
    ''' <summary>
    ''' Unlike the console version, the player's server message has no event type, so the text is at
    ''' index 1.
    ''' </summary>
    Public Overrides Sub LogServerMessage(ByVal s As String)
        Record("LogServerMessage", s)
    End Sub
    ''' <summary>
    ''' CurrentTimeIsBroadcastToPlayers reads index 1 as the Date the server sent.
    ''' </summary>
    Public Overrides Sub SetSystemTime(ByVal value As System.DateTime)
        Record("SetSystemTime", value)
    End Sub
    Public Overrides Sub PlayerAdded(ByVal value As IServer.Player)
        Record("PlayerAdded", value)
    End Sub
    Public Overrides Sub PlayerChanged(ByVal value As IServer.Player)
        Record("PlayerChanged", value)
    End Sub
    Public Overrides Sub PlayerDeleted(ByVal value As IServer.Player)
        Record("PlayerDeleted", value)
    End Sub
    ''' <summary>
    ''' Player commands take no arguments, so their entries hold only the name.
    ''' </summary>
    Public Overrides Sub Reboot()
        Record("Reboot")
    End Sub
    Public Overrides Sub Shutdown()
        Record("Shutdown")
    End Sub
    Public Overrides Sub Logoff()
        Record("Logoff")
    End Sub
    Public Overrides Sub Restart()
        Record("Restart")
    End Sub
    Public Overrides Sub [Exit]()
        Record("Exit")
    End Sub
    Public Overrides Sub Start()
        Record("Start")
    End Sub
    Public Overrides Sub [Stop]()
        Record("Stop")
    End Sub
    Public Overrides Sub StartViewer()
        Record("StartViewer")
    End Sub
    Public Overrides Sub StopViewer()
        Record("StopViewer")
    End Sub
    Public Overrides Sub SynchronizeNow()
        Record("SynchronizeNow")
    End Sub
    ''' <summary>
    ''' The check comes before Record, so a refused file leaves no PutFile entry in the log. The
    ''' exception is what makes the console's PutFile call fail in ConnectionTests.
    ''' </summary>
    Public Overrides Sub PutFile(ByVal name As String, ByVal file() As Byte)
        If RefuseFiles Then Throw New IO.IOException("Disk full.")
        ' The entry is name, file name, bytes; the test reads the file name at index 1 and the
        ' content at index 2.
        Record("PutFile", name, file)
    End Sub
    Public Overrides Sub GroupAdded(ByVal value As IServer.Group)
        Record("GroupAdded", value)
    End Sub
    Public Overrides Sub GroupChanged(ByVal value As IServer.Group)
        Record("GroupChanged", value)
    End Sub
    Public Overrides Sub GroupDeleted(ByVal value As IServer.Group)
        Record("GroupDeleted", value)
    End Sub
    Public Overrides Sub GroupPlayerAdded(ByVal value As IServer.GroupPlayer)
        Record("GroupPlayerAdded", value)
    End Sub
    Public Overrides Sub GroupPlayerDeleted(ByVal value As IServer.GroupPlayer)
        Record("GroupPlayerDeleted", value)
    End Sub
    Public Overrides Sub PlaylistAdded(ByVal value As IServer.Playlist)
        Record("PlaylistAdded", value)
    End Sub
    Public Overrides Sub PlaylistChanged(ByVal value As IServer.Playlist)
        Record("PlaylistChanged", value)
    End Sub
    Public Overrides Sub PlaylistDeleted(ByVal value As IServer.Playlist)
        Record("PlaylistDeleted", value)
    End Sub
    Public Overrides Sub TickerAdded(ByVal value As IServer.Ticker)
        Record("TickerAdded", value)
    End Sub
    Public Overrides Sub TickerChanged(ByVal value As IServer.Ticker)
        Record("TickerChanged", value)
    End Sub
    Public Overrides Sub TickerDeleted(ByVal value As IServer.Ticker)
        Record("TickerDeleted", value)
    End Sub
    Public Overrides Sub TextMessageAdded(ByVal value As IServer.TextMessage)
        Record("TextMessageAdded", value)
    End Sub
    Public Overrides Sub TextMessageChanged(ByVal value As IServer.TextMessage)
        Record("TextMessageChanged", value)
    End Sub
    Public Overrides Sub TextMessageDeleted(ByVal value As IServer.TextMessage)
        Record("TextMessageDeleted", value)
    End Sub
    Public Overrides Sub TextMessageAssignmentAdded(ByVal value As IServer.TextMessageAssignment)
        Record("TextMessageAssignmentAdded", value)
    End Sub
    Public Overrides Sub TextMessageAssignmentChanged(ByVal value As IServer.TextMessageAssignment)
        Record("TextMessageAssignmentChanged", value)
    End Sub
    Public Overrides Sub TextMessageAssignmentDeleted(ByVal value As IServer.TextMessageAssignment)
        Record("TextMessageAssignmentDeleted", value)
    End Sub
    Public Overrides Sub PlaylistItemAdded(ByVal value As IServer.PlayListItem)
        Record("PlaylistItemAdded", value)
    End Sub
    Public Overrides Sub PlaylistItemChanged(ByVal value As IServer.PlayListItem)
        Record("PlaylistItemChanged", value)
    End Sub
    Public Overrides Sub PlaylistItemDeleted(ByVal value As IServer.PlayListItem)
        Record("PlaylistItemDeleted", value)
    End Sub
    Public Overrides Sub AssignmentAdded(ByVal value As IServer.Assignment)
        Record("AssignmentAdded", value)
    End Sub
    Public Overrides Sub AssignmentChanged(ByVal value As IServer.Assignment)
        Record("AssignmentChanged", value)
    End Sub
    Public Overrides Sub AssignmentDeleted(ByVal value As IServer.Assignment)
        Record("AssignmentDeleted", value)
    End Sub
    Public Overrides Sub ServerSetting(ByVal name As String, ByVal value As Object)
        Record("ServerSetting", name, value)
    End Sub
    ''' <summary>
    ''' The ticker is identified by its DBID at index 1, and its new text is at index 2.
    ''' </summary>
    Public Overrides Sub TickerTextChanged(ByVal tickerid As Double, ByVal text As String)
        Record("TickerTextChanged", tickerid, text)
    End Sub
End Class
