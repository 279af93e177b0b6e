''' <summary>
''' Connect, Disconnect, IsAlive, notifications, player commands, the licence seats and the timers
''' that watch connections, through a real TCP channel on 127.0.0.1.
''' </summary>
<Collection("Server")>
Public Class ConnectionTests
    ''' <summary>
    ''' This is the shared fixture of the Server collection, so each test disconnects every session
    ''' it opens and resets the settings and timers it changes.
    ''' </summary>
    Private ReadOnly _fx As ServerFixture

    Public Sub New(fx As ServerFixture)
        _fx = fx
    End Sub

    ''' <summary>
    ''' The third argument is True only when a callback is given. With a callback the player is
    ''' active and is called back; without one it is passive and must poll GetNotifications. Connect
    ''' returns the session Guid used by later calls.
    ''' </summary>
    Private Function ConnectPlayer(ByVal name As String, Optional ByVal callback As PlayerCallback = Nothing) As Guid
        Return _fx.Client.Connect("site", name, callback IsNot Nothing, CType(callback, IPlayerApplication), "", New Hashtable)
    End Function

    <Fact>
    Public Sub ActiveConsoleIsToldOfPlayerConnectAliveMessageAndDisconnect()
        Dim console As New ConsoleCallback("desk")
        Dim id As Guid = _fx.ConnectConsole(console)
        Dim player As Server.Player = _fx.AddPlayer(id, "Lobby")
        Try
            Dim pid As Guid = ConnectPlayer("Lobby")
            ' The test waits for each notice in turn: connect, alive, message, disconnect. Each
            ' match checks the player's DBID or name, because the log also holds the earlier
            ' PlayerAdded.
            console.Log.WaitFor("PlayerConnected", Function(c) CDbl(c(1)) = player.DBID)
            _fx.Client.IsAlive(pid)
            console.Log.WaitFor("PlayerIsAlive", Function(c) CDbl(c(1)) = player.DBID)
            _fx.Client.LogPlayerMessage(pid, EventLogEntryType.Warning, "Lobby", "disk full")
            console.Log.WaitFor("LogPlayerMessage", Function(c) CStr(c(2)) = "Lobby" AndAlso CStr(c(3)) = "disk full")
            _fx.Client.Disconnect(pid)
            console.Log.WaitFor("PlayerDisconnected", Function(c) CDbl(c(1)) = player.DBID)
        Finally
            ' The player is deleted while the console session is still open, because DeletePlayer
            ' needs that session.
            _fx.Client.DeletePlayer(id, player)
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub PassiveConsoleFindsTheNoticesQueuedThenNothing()
        Dim id As Guid = _fx.ConnectConsole()
        Dim player As Server.Player = _fx.AddPlayer(id, "Hall")
        Try
            ' This first call drains what is already queued for the session, so the next call
            ' holds only the connect and disconnect that follow.
            _fx.Client.GetNotifications(id)
            _fx.Client.Disconnect(ConnectPlayer("Hall"))
            Dim notices As ArrayList = _fx.Client.GetNotifications(id)
            Assert.Contains(notices.OfType(Of Notifications.tPlayerConnected), Function(n) n.ID = player.DBID)
            Assert.Contains(notices.OfType(Of Notifications.tPlayerDisconnected), Function(n) n.ID = player.DBID)
            ' Once drained, the queue gives Nothing, not an empty list.
            Assert.Null(_fx.Client.GetNotifications(id))
        Finally
            _fx.Client.DeletePlayer(id, player)
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub SdkClientConnectsAndDisconnects()
        ' An SDK client connects passively without a callback and receives no notifications.
        Dim id As Guid = _fx.Client.Connect("site", "sdk", False, CType(Nothing, ISDKApplication), "", Nothing)
        _fx.Client.IsAlive(id)
        Assert.Null(_fx.Client.GetNotifications(id))
        _fx.Client.Disconnect(id)
        ' After Disconnect the Guid is no longer a session, so any call with it is refused with
        ' this message.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.IsAlive(id))
        Assert.Equal("You are not logged on.", ex.Message)
    End Sub

    <Fact>
    Public Sub TrialRefusesTheFourthPlayerAndTheSecondConsole()
        Dim ids As New List(Of Guid)
        Try
            ids.Add(_fx.ConnectConsole())
            ' The first console is accepted and a second one is refused while the first is still
            ' connected.
            Assert.StartsWith("License problem.", Assert.ThrowsAny(Of Exception)(Sub() _fx.ConnectConsole()).Message)
            For Each name As String In {"p1", "p2", "p3", "relay/1"}
                ids.Add(ConnectPlayer(name))
            Next
            ' Four players, p1, p2, p3 and relay/1, are accepted before p4 is refused.
            Assert.StartsWith("License problem.", Assert.ThrowsAny(Of Exception)(Sub() ConnectPlayer("p4")).Message)
        Finally
            ' Every accepted session is disconnected, even after a failed assertion, so the seats
            ' are free for later tests.
            ids.ForEach(Sub(i) _fx.Client.Disconnect(i))
        End Try
    End Sub

    <Fact>
    Public Sub WrongAuthenticationStringIsRefused()
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.Connect("site", "console", False, CType(Nothing, ISchedulerApplication), "wrong", Nothing))
        Assert.Equal("Invalid authentication string.", ex.Message)
    End Sub

    <Fact>
    Public Sub ActivePlayerReceivesCommandsAndFiles()
        Dim player As New PlayerCallback("Stage")
        Dim pid As Guid = ConnectPlayer("Stage", player)
        Dim id As Guid = _fx.ConnectConsole()
        Try
            ' The player connected as "Stage", so the lower-case name must still reach it.
            _fx.Client.RebootPlayer(id, "stage")
            player.Log.WaitFor("Reboot")
            _fx.Client.SynchronizeFolder(id, "Stage")
            player.Log.WaitFor("SynchronizeNow")
            _fx.Client.PutFile(id, "Stage", "clip.txt", New Byte() {1, 2, 3})
            Dim put As Object() = player.Log.WaitFor("PutFile")
            Assert.Equal("clip.txt", put(1))
            Assert.Equal(New Byte() {1, 2, 3}, put(2))
            ' Assert.Throws checks the exact type: an unknown player name gives a plain Exception.
            Assert.Throws(Of Exception)(Sub() _fx.Client.RebootPlayer(id, "nobody"))
            ' A new Guid was never returned by Connect, so each command must refuse it as not
            ' logged on.
            Dim stranger As Guid = Guid.NewGuid
            For Each command As Action In {Sub() _fx.Client.PutFile(stranger, "Stage", "x.txt", New Byte() {1}), Sub() _fx.Client.SynchronizeFolder(stranger, "Stage"),
                    Sub() _fx.Client.RebootPlayer(stranger, "Stage"), Sub() _fx.Client.ShutdownPlayer(stranger, "Stage"), Sub() _fx.Client.LogoffPlayer(stranger, "Stage"),
                    Sub() _fx.Client.RestartPlayer(stranger, "Stage"), Sub() _fx.Client.StartViewer(stranger, "Stage"), Sub() _fx.Client.StopViewer(stranger, "Stage"),
                    Sub() _fx.Client.ExitPlayer(stranger, "Stage")}
                Assert.Equal("You are not logged on.", Assert.ThrowsAny(Of Exception)(command).Message)
            Next
            ' A file that the player does not take is not reported as sent.
            player.RefuseFiles = True
            Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.PutFile(id, "Stage", "late.txt", New Byte() {4}))
        Finally
            _fx.Client.Disconnect(id)
            _fx.Client.Disconnect(pid)
        End Try
    End Sub

    <Fact>
    Public Sub PassivePlayerFindsTheCommandQueued()
        ' The player connects without a callback, so the console's StopViewer is queued and the
        ' player finds it as a tStopViewer in its own notifications.
        Dim pid As Guid = ConnectPlayer("Foyer")
        Dim id As Guid = _fx.ConnectConsole()
        Try
            _fx.Client.StopViewer(id, "Foyer")
            Assert.Contains(_fx.Client.GetNotifications(pid).OfType(Of Server.tStopViewer), Function(n) n.conninfo.Name = "Foyer")
        Finally
            _fx.Client.Disconnect(id)
            _fx.Client.Disconnect(pid)
        End Try
    End Sub

    <Fact>
    Public Sub CurrentTimeIsBroadcastToPlayers()
        Dim player As New PlayerCallback("Clock")
        Dim pid As Guid = ConnectPlayer("Clock", player)
        Try
            ' A 100 ms interval makes the time broadcast arrive within the ten seconds WaitFor
            ' allows.
            _fx.Field(Of Timers.Timer)("_tmrCurrentTime").Interval = 100
            Dim sent As Date = CDate(player.Log.WaitFor("SetSystemTime")(1))
            ' The difference from Date.UtcNow must be between 0 and 5 seconds, so the sent time
            ' has to be UTC, or local time on a machine whose zone is UTC.
            Assert.InRange((Date.UtcNow - sent).TotalSeconds, 0, 5)
        Finally
            _fx.Client.Disconnect(pid)
        End Try
    End Sub

    <Fact>
    Public Sub SilentClientIsDroppedAfterPlayerDead()
        Dim id As Guid = _fx.ConnectConsole()
        ' The setting is saved through a separate console session, which is closed before the
        ' wait.
        _fx.Client.SaveSetting(id, "Player Dead", "0")
        _fx.Client.Disconnect(id)
        Dim timer As Timers.Timer = _fx.Field(Of Timers.Timer)("_tmrConnections")
        Dim pid As Guid = ConnectPlayer("Quiet")
        Try
            timer.Interval = 1000
            ' Dead after Player Dead (0) + the timer's interval (1 s) + 5 s of silence.
            Threading.Thread.Sleep(9000)
            Assert.Equal("You are not logged on.", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.IsAlive(pid)).Message)
        Finally
            timer.Interval = 10000
            ' The first console session was closed earlier, so a new one is opened to put Player
            ' Dead back to 60.
            id = _fx.ConnectConsole()
            _fx.Client.SaveSetting(id, "Player Dead", "60")
            _fx.Client.Disconnect(id)
        End Try
    End Sub
End Class
