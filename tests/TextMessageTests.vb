''' <summary>
''' Text messages, their assignments to players, and the status a player reports.
''' </summary>
<Collection("Server")>
Public Class TextMessageTests
    ''' <summary>
    ''' The fixture is shared by every test in the "Server" collection, so one server and database
    ''' serve them all, and each test removes what it adds.
    ''' </summary>
    Private ReadOnly _fx As ServerFixture

    Public Sub New(fx As ServerFixture)
        _fx = fx
    End Sub

    <Fact>
    Public Sub TextMessageIsAddedEditedAndDeletedAndConsolesAreTold()
        Dim console As New ConsoleCallback("desk")
        Dim id As Guid = _fx.ConnectConsole(console)
        Try
            ' The test chooses DBID 7 itself, and the next lines check that the server stores it
            ' and every other field unchanged.
            Dim message As New Server.TextMessage With {.DBID = 7, .Title = "Fire drill", .Message = "At noon", .SendAt = Today.AddHours(9), .AutoClose = 30, .UserClose = True}
            _fx.Client.AddTextMessage(id, message)
            ' The wait checks element 1 of the recorded callback, so it passes only once this
            ' console has been told of this title.
            console.Log.WaitFor("TextMessageAdded", Function(c) CType(c(1), IServer.TextMessage).Title = "Fire drill")
            Dim stored As Server.TextMessage = _fx.Client.TextMessages(id).Cast(Of Server.TextMessage).Single()
            ' DBID and AutoClose are compared together in one array of Doubles.
            Assert.Equal({7.0, 30.0}, {stored.DBID, stored.AutoClose})
            Assert.Equal("At noon", stored.Message)
            Assert.Equal(Today.AddHours(9), stored.SendAt)
            Assert.True(stored.UserClose)
            ' An unknown Guid is no session, and the server's message comes back through the
            ' exception.
            Assert.Equal("You are not logged on.", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.TextMessages(Guid.NewGuid)).Message)
            ' The edit goes through the copy read back from the server, not the local object.
            stored.Message = "At one"
            _fx.Client.EditTextMessage(id, stored)
            console.Log.WaitFor("TextMessageChanged", Function(c) CType(c(1), IServer.TextMessage).Message = "At one")
            Assert.Equal("At one", _fx.Client.TextMessages(id).Cast(Of Server.TextMessage).Single().Message)
            _fx.Client.DeleteTextMessage(id, stored)
            console.Log.WaitFor("TextMessageDeleted", Function(c) CType(c(1), IServer.TextMessage).DBID = 7)
            Assert.Empty(_fx.Client.TextMessages(id))
        Finally
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub AssignmentsOfAMessageNameThePlayerAndPlayersReportTheirStatus()
        Dim console As New ConsoleCallback("desk")
        Dim id As Guid = _fx.ConnectConsole(console)
        Dim north As Server.Player = _fx.AddPlayer(id, "North")
        Dim south As Server.Player = _fx.AddPlayer(id, "South")
        Dim message As New Server.TextMessage With {.DBID = 8, .Title = "Closing", .Message = "Closing at six", .SendAt = Today}
        _fx.Client.AddTextMessage(id, message)
        ' North logs on passively, with no callback and the stored empty authentication string, to
        ' get the player session that reports status.
        Dim pid As Guid = _fx.Client.Connect("site", "North", False, CType(Nothing, IPlayerApplication), "", Nothing)
        Try
            ' An assignment links message 8 through TextMessageID and names its player as text.
            _fx.Client.AddTextMessageAssignment(id, New Server.TextMessageAssignment With {.DBID = 1, .TextMessageID = 8, .Player = "North"})
            _fx.Client.AddTextMessageAssignment(id, New Server.TextMessageAssignment With {.DBID = 2, .TextMessageID = 8, .Player = "South"})
            Dim assignments As List(Of Server.TextMessageAssignment) = _fx.Client.TextMessageAssignments(id).Cast(Of Server.TextMessageAssignment).ToList()
            Assert.Equal({"North", "South"}, assignments.Select(Function(a) a.Player))
            Assert.Equal("You are not logged on.", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.TextMessageAssignments(Guid.NewGuid)).Message)

            ' The window reaches one second either side, so clock rounding does not fail the range
            ' check.
            Dim before As Date = Now.AddSeconds(-1)
            ' Player North reports status 2 on message 8, and the console should hear of North's
            ' assignment, DBID 1.
            _fx.Client.StatusTextMessage(pid, 8, 2)
            console.Log.WaitFor("TextMessageAssignmentChanged", Function(c) CType(c(1), IServer.TextMessageAssignment).DBID = 1)
            assignments = _fx.Client.TextMessageAssignments(id).Cast(Of Server.TextMessageAssignment).ToList()
            Assert.InRange(assignments(0).Displayed, before, Now.AddSeconds(1))
            ' This ties North's Arrived to South's untouched Displayed, so status 2 changed only
            ' Displayed.
            Assert.Equal(assignments(0).Arrived, assignments(1).Displayed)

            assignments(1).Player = "North"
            _fx.Client.EditTextMessageAssignment(id, assignments(1))
            Assert.Equal({"North", "North"}, _fx.Client.TextMessageAssignments(id).Cast(Of Server.TextMessageAssignment).Select(Function(a) a.Player))
            _fx.Client.DeleteTextMessageAssignment(id, assignments(0))
            _fx.Client.DeleteTextMessageAssignment(id, assignments(1))
            ' Only the last deletion is awaited before the list is checked.
            console.Log.WaitFor("TextMessageAssignmentDeleted", Function(c) CType(c(1), IServer.TextMessageAssignment).DBID = 2)
            Assert.Empty(_fx.Client.TextMessageAssignments(id))
        Finally
            ' Cleanup runs even on failure and undoes the setup, so other tests find the shared
            ' server as it was.
            _fx.Client.Disconnect(pid)
            _fx.Client.DeleteTextMessage(id, message)
            _fx.Client.DeletePlayer(id, north)
            _fx.Client.DeletePlayer(id, south)
            _fx.Client.Disconnect(id)
        End Try
    End Sub
End Class
