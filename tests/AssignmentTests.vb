''' <summary>
''' Assignments (schedules) through all three forms, SaveAssignments, and the archive pass.
''' </summary>
<Collection("Server")>
Public Class AssignmentTests
    ''' <summary>
    ''' This is the shared fixture of the Server collection. It gives the tests the client proxy
    ''' (Client), the server object (Srv) and the helpers ConnectConsole, AddPlayer and Field.
    ''' </summary>
    Private ReadOnly _fx As ServerFixture

    ''' <summary>
    ''' xUnit hands every class in the Server collection the same fixture and runs those classes one
    ''' after another. Each test must therefore remove what it adds and put back any setting or
    ''' timer it changes.
    ''' </summary>
    Public Sub New(fx As ServerFixture)
        _fx = fx
    End Sub

    ''' <summary>
    ''' Every compared field is joined into one string, so a failing Assert.Equal shows the whole
    ''' field list at once. DBID is left out, so an assignment read back from the server matches the
    ''' object that was sent before it had an ID.
    ''' </summary>
    Private Shared Function Describe(ByVal a As IServer.Assignment) As String
        Return String.Join("|", New Object() {a.Group, a.Player, a.Type, a.Playlist, a.Ticker, a.Priority, a.DateFrom, a.DateTo, a.TimeFrom, a.TimeTo,
            a.Mondays, a.Tuesdays, a.Wednesdays, a.Thursdays, a.Fridays, a.Saturdays, a.Sundays,
            a.TVMode, a.TVLeft, a.TVTop, a.TVWidth, a.TVHeight, a.TVChannel, a.MMSMode, a.MMSLeft, a.MMSTop, a.MMSWidth, a.MMSHeight, a.MMSChannel})
    End Function

    ''' <summary>
    ''' A player, a group holding it, an audio playlist and a ticker, removed again by Dispose.
    ''' </summary>
    Private Class Scene
        Implements IDisposable
        Private ReadOnly _fx As ServerFixture
        ''' <summary>
        ''' This is an active console callback: each notification the server sends to this session
        ''' is recorded in Console.Log for WaitFor.
        ''' </summary>
        Public ReadOnly Console As New ConsoleCallback("desk")
        ''' <summary>
        ''' This is the session returned by ConnectConsole. Every client call of the scene passes
        ''' it, so Dispose disconnects it last.
        ''' </summary>
        Public ReadOnly Id As Guid
        Public ReadOnly Player As Server.Player
        Public ReadOnly Group As Server.Group

        ''' <summary>
        ''' The group exists before the group player links Reception to it. Through that link the
        ''' player form can list the group's assignments. The playlist Radio and the ticker Prices
        ''' are the ones GroupAssignment and the tests name.
        ''' </summary>
        Public Sub New(fx As ServerFixture)
            _fx = fx
            Id = fx.ConnectConsole(Console)
            Player = fx.AddPlayer(Id, "Reception")
            fx.Client.AddGroup(Id, New Server.Group With {.Name = "Floor 1"})
            ' The group is read back because only the stored copy carries the DBID that
            ' Assignments and DeleteGroup need.
            Group = fx.Client.Groups(Id).Cast(Of Server.Group).Single(Function(g) g.Name = "Floor 1")
            fx.Client.AddGroupPlayer(Id, New Server.GroupPlayer With {.Group = "Floor 1", .Player = "Reception"})
            fx.Client.AddPlaylist(Id, New Server.Playlist With {.Name = "Radio", .Type = 2})
            fx.Client.AddTicker(Id, New Server.Ticker With {.Name = "Prices", .Mode = 1, .Font = "Arial", .Text = "EUR 1.10", .RefreshRate = 60})
        End Sub

        ''' <summary>
        ''' Each call builds a new object, so a test can change one without touching another. The
        ''' fields get values that differ from their defaults, such as times with minutes and
        ''' seconds and nonzero TV and MMS boxes, so a field the server drops or mixes up shows in
        ''' Describe.
        ''' </summary>
        Public Function GroupAssignment() As Server.Assignment
            Return New Server.Assignment With {.Group = "Floor 1", .Type = 2, .Playlist = "Radio", .Priority = 101,
                .DateFrom = Today, .DateTo = Today.AddDays(30), .TimeFrom = New TimeSpan(8, 30, 0), .TimeTo = New TimeSpan(17, 15, 30),
                .Mondays = True, .Wednesdays = True, .TVMode = 2, .TVLeft = 10, .TVTop = 20, .TVWidth = 300, .TVHeight = 200, .TVChannel = 5,
                .MMSMode = 2, .MMSLeft = 1, .MMSTop = 2, .MMSWidth = 3, .MMSHeight = 4, .MMSChannel = "mms://127.0.0.1/live"}
        End Function

        ''' <summary>
        ''' Assignments are removed first because they name the group, player, playlist and ticker
        ''' removed after them. Disconnect comes last because every call before it needs the session
        ''' Id.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' With no further argument, Assignments lists every assignment, not only those of one
            ' group or player.
            For Each a As Server.Assignment In _fx.Client.Assignments(Id)
                _fx.Client.DeleteAssignment(Id, a)
            Next
            _fx.Client.DeleteGroup(Id, Group)
            _fx.Client.DeletePlayer(Id, Player)
            _fx.Client.DeletePlaylist(Id, _fx.Client.Playlists(Id).Cast(Of Server.Playlist).Single(Function(p) p.Name = "Radio"))
            _fx.Client.DeleteTicker(Id, _fx.Client.Tickers(Id).Cast(Of Server.Ticker).Single(Function(t) t.Name = "Prices"))
            _fx.Client.Disconnect(Id)
        End Sub
    End Class

    <Fact>
    Public Sub AssignmentsAreAddedReadEditedAndDeletedWithAllTheirFields()
        Using s As New Scene(_fx)
            Dim forGroup As Server.Assignment = s.GroupAssignment()
            _fx.Client.AddAssignment(s.Id, forGroup)
            ' The log keeps every earlier call, so the match on the group picks this addition.
            ' Element 1 is the assignment passed to AssignmentAdded.
            s.Console.Log.WaitFor("AssignmentAdded", Function(c) CType(c(1), IServer.Assignment).Group = "Floor 1")
            ' Single also asserts that the group holds exactly one assignment at this point.
            Dim stored As Server.Assignment = _fx.Client.Assignments(s.Id, s.Group.DBID).Cast(Of Server.Assignment).Single()
            Assert.Equal(Describe(forGroup), Describe(stored))

            ' TimeFrom is left at zero and MMSChannel is an empty string, so these edge values
            ' must survive the round trip as well.
            Dim forPlayer As New Server.Assignment With {.Player = "Reception", .Type = 4, .Ticker = "Prices", .Priority = 300,
                .DateFrom = Today.AddDays(1), .DateTo = Today.AddDays(2), .TimeTo = New TimeSpan(23, 59, 59), .Saturdays = True, .Sundays = True, .MMSChannel = ""}
            _fx.Client.AddAssignment(s.Id, forPlayer)
            ' False asks for the player's own assignments only, without those of the groups it
            ' belongs to; the next test passes True.
            Dim storedForPlayer As Server.Assignment = _fx.Client.Assignments(s.Id, s.Player.DBID, False).Cast(Of Server.Assignment).Single()
            Assert.Equal(Describe(forPlayer), Describe(storedForPlayer))

            stored.TimeTo = New TimeSpan(18, 0, 0)
            stored.TVChannel = 7
            _fx.Client.EditAssignment(s.Id, stored)
            ' The match on TVChannel 7 waits for this edit rather than for any earlier change
            ' notice.
            s.Console.Log.WaitFor("AssignmentChanged", Function(c) CType(c(1), IServer.Assignment).TVChannel = 7)
            Assert.Equal(Describe(stored), Describe(_fx.Client.Assignments(s.Id, s.Group.DBID).Cast(Of Server.Assignment).Single()))

            ' An edit stores no playlist for a ticker assignment and no ticker for a playlist one.
            _fx.Client.EditAssignment(s.Id, storedForPlayer)
            ' The system database is queried directly because Describe cannot tell a NULL column
            ' from an empty one.
            Assert.Equal(1, ServerFixture.Query(ServerFixture.SystemDatabase, "SELECT * FROM TblAssignments WHERE PlaylistID IS NULL AND TickerID IS NOT NULL AND ID=" & storedForPlayer.DBID).Rows.Count)
            Assert.Equal(1, ServerFixture.Query(ServerFixture.SystemDatabase, "SELECT * FROM TblAssignments WHERE TickerID IS NULL AND ID=" & stored.DBID).Rows.Count)
            _fx.Client.DeleteAssignment(s.Id, storedForPlayer)
            s.Console.Log.WaitFor("AssignmentDeleted", Function(c) CType(c(1), IServer.Assignment).DBID = storedForPlayer.DBID)
            ' After the delete only the group's edited assignment remains, compared by DBID.
            Assert.Equal({stored.DBID}, _fx.Client.Assignments(s.Id).Cast(Of Server.Assignment).Select(Function(a) a.DBID))
        End Using
    End Sub

    <Fact>
    Public Sub PlayerFormIncludesTheAssignmentsOfItsGroupsWhenAsked()
        Using s As New Scene(_fx)
            ' A playlist assignment that names a ticker too is stored without it, and its new ID
            ' still reaches the consoles.
            Dim withTicker As Server.Assignment = s.GroupAssignment()
            withTicker.Ticker = "Prices"
            _fx.Client.AddAssignment(s.Id, withTicker)
            ' The assignment belongs to the group, so the player's own list is empty.
            Assert.Empty(_fx.Client.Assignments(s.Id, s.Player.DBID, False))
            ' True adds the assignments of the player's groups; Reception is in Floor 1 through
            ' the scene.
            Dim stored As Server.Assignment = _fx.Client.Assignments(s.Id, s.Player.DBID, True).Cast(Of Server.Assignment).Single()
            Assert.Equal("Floor 1", stored.Group)
            ' Without a match, WaitFor returns the first AssignmentAdded in this scene's fresh
            ' log. Only one assignment is added here, so that call carries the ID given on insert.
            Assert.Equal(stored.DBID, CType(s.Console.Log.WaitFor("AssignmentAdded")(1), IServer.Assignment).DBID)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAssignmentsMakesTheGroupsAssignmentsMatchTheList()
        Using s As New Scene(_fx)
            Dim first As Server.Assignment = s.GroupAssignment()
            Dim second As Server.Assignment = s.GroupAssignment()
            ' Priority 104 tells the second assignment apart from the first (101) when they are
            ' read back.
            second.Priority = 104
            _fx.Client.AddAssignment(s.Id, first)
            _fx.Client.AddAssignment(s.Id, second)
            Dim stored As List(Of Server.Assignment) = _fx.Client.Assignments(s.Id, s.Group.DBID).Cast(Of Server.Assignment).ToList()
            Dim kept As Server.Assignment = stored.Single(Function(a) a.Priority = 101)
            kept.TVMode = 1
            kept.MMSChannel = ""
            Dim added As Server.Assignment = s.GroupAssignment()
            added.Type = 3
            added.Playlist = ""
            ' The list holds kept, which has a DBID and two changed fields, and added, which has
            ' no DBID yet and is a type 3 assignment with an empty playlist. The second stored
            ' assignment is left out.
            Dim wanted As New Collection From {kept, added}
            _fx.Client.SaveAssignments(s.Id, s.Group.DBID, 0, wanted)
            Dim result As List(Of Server.Assignment) = _fx.Client.Assignments(s.Id, s.Group.DBID).Cast(Of Server.Assignment).ToList()
            ' A count of two shows that the second assignment was removed, the kept one updated
            ' and the new one inserted, rather than the list being appended.
            Assert.Equal(2, result.Count)
            Assert.Equal(Describe(kept), Describe(result.Single(Function(a) a.DBID = kept.DBID)))
            Assert.Equal(Describe(added), Describe(result.Single(Function(a) a.DBID <> kept.DBID)))
        End Using
    End Sub

    <Fact>
    Public Sub ArchivePassMovesAssignmentsThatEndedLongAgo()
        Using s As New Scene(_fx)
            ' Usage Permanent Delete is set to 0 for this run and put back to 60 in Finally.
            Dim settings As New Dictionary(Of String, String) From {{"Archive Action", "2"}, {"Archive Value", "30"}, {"Archive Permanent Delete", "365"}, {"Usage Permanent Delete", "0"}}
            For Each kv In settings
                _fx.Client.SaveSetting(s.Id, kv.Key, kv.Value)
            Next
            Dim old As Server.Assignment = s.GroupAssignment()
            old.DateFrom = Today.AddDays(-100)
            ' This assignment ended 60 days ago; the one added next ends at Today plus 30 days.
            old.DateTo = Today.AddDays(-60)
            _fx.Client.AddAssignment(s.Id, old)
            _fx.Client.AddAssignment(s.Id, s.GroupAssignment())
            Dim oldId As Double = _fx.Client.Assignments(s.Id).Cast(Of Server.Assignment).Single(Function(a) a.DateTo < Today).DBID
            ' Field reads the server's private archive timer by reflection.
            Dim timer As Timers.Timer = _fx.Field(Of Timers.Timer)("_tmrArchive")
            Try
                ' Setting the private NextArchive a minute into the past makes the archive pass
                ' due at the next tick, which the 100 ms interval brings almost at once.
                GetType(Server).GetField("NextArchive", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(_fx.Srv, Now.AddMinutes(-1))
                timer.Interval = 100
                Dim archived As DataTable = Nothing
                ' The test polls up to 100 times with 100 ms sleeps, about ten seconds, until the
                ' old row is archived and only one assignment is left.
                For attempt As Integer = 1 To 100
                    archived = ServerFixture.Query(ServerFixture.SystemDatabase, "SELECT * FROM TblArchivedAssignments WHERE ID=" & oldId)
                    If archived.Rows.Count > 0 AndAlso _fx.Client.Assignments(s.Id).Count = 1 Then Exit For
                    Threading.Thread.Sleep(100)
                Next
                Assert.Equal(1, archived.Rows.Count)
                ' The archived row keeps the group the assignment belonged to.
                Assert.Equal(s.Group.DBID, CDbl(archived.Rows(0)("GroupID")))
                Assert.Equal(Today.AddDays(30), _fx.Client.Assignments(s.Id).Cast(Of Server.Assignment).Single().DateTo)
            Finally
                ' 900000 ms is fifteen minutes. Both the timer interval and the setting are
                ' restored in Finally, so a failed assertion does not leave them changed for later
                ' tests on the shared server.
                timer.Interval = 900000
                _fx.Client.SaveSetting(s.Id, "Usage Permanent Delete", "60")
            End Try
        End Using
    End Sub
End Class
