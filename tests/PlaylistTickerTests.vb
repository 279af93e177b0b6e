Imports System.IO

''' <summary>
''' Playlists, their items, and tickers with the ticker timer, as consoles and players over TCP see them.
''' </summary>
<Collection("Server")>
Public Class PlaylistTickerTests
    ''' <summary>
    ''' Shared server fixture for the "Server" collection.
    ''' </summary>
    Private ReadOnly _fx As ServerFixture

    Public Sub New(fx As ServerFixture)
        _fx = fx
    End Sub

    ''' <summary>
    ''' Writes a small file whose content is its own name into a shared server-media folder and
    ''' returns its full path. Repeated calls overwrite the file.
    ''' </summary>
    Private Shared Function MediaFile(ByVal name As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "server-media")
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, name)
        IO.File.WriteAllText(file, name)
        Return file
    End Function

    ''' <summary>
    ''' Single fails when the name matches no playlist or more than one, so a leftover duplicate
    ''' stops the test here.
    ''' </summary>
    Private Function FindPlaylist(ByVal id As Guid, ByVal name As String) As Server.Playlist
        Return _fx.Client.Playlists(id).Cast(Of Server.Playlist).Single(Function(p) p.Name = name)
    End Function

    Private Function FindTicker(ByVal id As Guid, ByVal name As String) As Server.Ticker
        Return _fx.Client.Tickers(id).Cast(Of Server.Ticker).Single(Function(t) t.Name = name)
    End Function

    <Fact>
    Public Sub PlaylistWithTwoItemsIsAddedEditedAndDeleted()
        Dim console As New ConsoleCallback("desk")
        Dim id As Guid = _fx.ConnectConsole(console)
        Try
            _fx.Client.AddPlaylist(id, New Server.Playlist With {.Name = "Lobby loop", .AdvanceTime = 10})
            console.Log.WaitFor("PlaylistAdded", Function(c) CType(c(1), IServer.Playlist).Name = "Lobby loop")
            Dim playlist As Server.Playlist = FindPlaylist(id, "Lobby loop")
            Dim items As New Collection
            items.Add(New Server.PlaylistItem With {.Sequence = 1, .Filename = MediaFile("one.jpg"), .Expiration = #12/31/2030#})
            items.Add(New Server.PlaylistItem With {.Sequence = 2, .Filename = MediaFile("two.jpg"), .Expiration = #12/31/2030#})
            _fx.Client.SavePlaylistItems(id, playlist, items)
            ' Waiting for sequence 2, the last item saved, means both item notifications have been
            ' sent.
            console.Log.WaitFor("PlaylistItemAdded", Function(c) CType(c(1), IServer.PlayListItem).Sequence = 2)
            Dim stored As List(Of Server.PlaylistItem) = _fx.Client.PlaylistItems(id, playlist.DBID, False).Cast(Of Server.PlaylistItem).ToList()
            ' Only file names are compared, because MediaFile returns full paths under the temp
            ' folder.
            Assert.Equal({"one.jpg", "two.jpg"}, stored.Select(Function(i) Path.GetFileName(i.Filename)))
            Assert.Equal(#12/31/2030#, stored(0).Expiration)
            playlist.Description = "all day"
            playlist.Randomize = True
            _fx.Client.EditPlaylist(id, playlist)
            console.Log.WaitFor("PlaylistChanged", Function(c) CType(c(1), IServer.Playlist).Description = "all day")
            Assert.True(FindPlaylist(id, "Lobby loop").Randomize)
            _fx.Client.AddPlaylist(id, New Server.Playlist With {.Name = "Night"})
            Dim night As Server.Playlist = FindPlaylist(id, "Night")
            night.Name = "LOBBY LOOP"
            Assert.StartsWith("Playlist LOBBY LOOP does already", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.EditPlaylist(id, night)).Message)
            _fx.Client.DeletePlaylist(id, night)
            ' A GUID that belongs to no session is refused with this message.
            Assert.Equal("You are not logged on.", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.Playlists(Guid.NewGuid)).Message)
            _fx.Client.DeletePlaylist(id, playlist)
            console.Log.WaitFor("PlaylistDeleted", Function(c) CType(c(1), IServer.Playlist).DBID = playlist.DBID)
            ' Deleting a playlist also deletes its items, and consoles get a notice for each item.
            console.Log.WaitFor("PlaylistItemDeleted", Function(c) CType(c(1), IServer.PlayListItem).DBID = stored(1).DBID)
            Assert.Equal(0, _fx.Client.PlaylistItems(id, playlist.DBID, False).Count)
        Finally
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub FoundFilesOnlyLeavesOutRemovedFilesAndMissingFilesAreRefused()
        Dim id As Guid = _fx.ConnectConsole()
        _fx.Client.AddPlaylist(id, New Server.Playlist With {.Name = "Window"})
        Dim playlist As Server.Playlist = FindPlaylist(id, "Window")
        Try
            Dim kept As String = MediaFile("kept.jpg")
            Dim removed As String = MediaFile("removed.jpg")
            ' The playlist gets an existing file, a file that is about to be deleted, and a URL,
            ' at sequences 1 to 3.
            _fx.Client.AddPlaylistItem(id, New Server.PlaylistItem With {.PlaylistID = playlist.DBID, .Sequence = 1, .Filename = kept})
            _fx.Client.AddPlaylistItem(id, New Server.PlaylistItem With {.PlaylistID = playlist.DBID, .Sequence = 2, .Filename = removed})
            _fx.Client.AddPlaylistItem(id, New Server.PlaylistItem With {.PlaylistID = playlist.DBID, .Sequence = 3, .Filename = "http://127.0.0.1/feed"})
            ' Sequence numbers are unique within a playlist, so a second item at sequence 3 is
            ' refused.
            Assert.StartsWith("Playlist item sequence 3 is already taken", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.AddPlaylistItem(id, New Server.PlaylistItem With {.PlaylistID = playlist.DBID, .Sequence = 3, .Filename = kept})).Message)
            File.Delete(removed)
            ' This overload spans all playlists, hence the filter by DBID. With True it leaves out
            ' removed.jpg but keeps the URL, which is not a local file.
            Dim found As List(Of String) = _fx.Client.PlaylistItems(id, True).Cast(Of Server.PlaylistItem).Where(Function(i) i.PlaylistID = playlist.DBID).Select(Function(i) i.Filename).ToList()
            Assert.Equal({kept, "http://127.0.0.1/feed"}, found)
            Assert.Equal(found, _fx.Client.PlaylistItems(id, playlist.DBID, True).Cast(Of Server.PlaylistItem).Select(Function(i) i.Filename))
            ' With False the same playlist returns all three items, including the removed file.
            Assert.Equal(3, _fx.Client.PlaylistItems(id, playlist.DBID, False).Count)
            ' Adding an item that points at a file that no longer exists is refused.
            Assert.StartsWith("Server cannot locate file", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.AddPlaylistItem(id, New Server.PlaylistItem With {.PlaylistID = playlist.DBID, .Sequence = 4, .Filename = removed})).Message)
            ' A file found only through a mapped drive is stored under the name it was found by.
            _fx.Client.SaveSetting(id, "Mapped Network Drive Z", Path.GetDirectoryName(kept))
            ' kept.jpg is reachable as Z:\kept.jpg only through the mapping to its folder.
            _fx.Client.AddPlaylistItem(id, New Server.PlaylistItem With {.PlaylistID = playlist.DBID, .Sequence = 5, .Filename = "Z:\kept.jpg"})
            Dim mapped As Server.PlaylistItem = _fx.Client.PlaylistItems(id, playlist.DBID, False).Cast(Of Server.PlaylistItem).Single(Function(i) i.Sequence = 5)
            Assert.Equal(kept, Path.GetFullPath(mapped.Filename))
        Finally
            _fx.Client.SaveSetting(id, "Mapped Network Drive Z", "")
            _fx.Client.DeletePlaylist(id, playlist)
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub DatabaseTickerJoinsItsRowsAndPlayersGetTheChangedText()
        ' A new database file per run, so the News table is created fresh and no earlier rows
        ' remain.
        Dim news As String = Path.Combine(Path.GetTempPath(), "server-news-" & Guid.NewGuid.ToString("N") & ".mdb")
        ServerFixture.Exec(news, "CREATE TABLE News (Headline TEXT); INSERT INTO News VALUES ('Sun'); INSERT INTO News VALUES ('Rain');")
        Dim player As New PlayerCallback("Wall")
        ' The player connects with a callback object, so the server can push ticker text changes
        ' to it.
        Dim pid As Guid = _fx.Client.Connect("site", "Wall", True, player, "", Nothing)
        Dim id As Guid = _fx.ConnectConsole()
        Try
            ' Mode 2 reads Headline from every News row and joins the values with the separator:
            ' "Sun" + " +++ " + "Rain". The refresh rate of 1 makes the change below show up
            ' quickly.
            _fx.Client.AddTicker(id, New Server.Ticker With {.Name = "Weather", .Mode = 2, .Font = "Arial", .Database = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & news & ";",
                                 .DataObject = "News", .DataField = "Headline", .RecordSeparator = " +++ ", .RefreshRate = 1})
            Dim ticker As Server.Ticker = FindTicker(id, "Weather")
            Assert.Equal("Sun +++ Rain", _fx.Client.TickerText(id, ticker.DBID))
            ' The database row is changed directly, without editing the ticker, so the new text
            ' can only come from a refresh.
            ServerFixture.Exec(news, "UPDATE News SET Headline = 'Snow' WHERE Headline = 'Rain'")
            ' The ticker id arrives as argument 1 and is compared as a Double with the ticker's
            ' DBID.
            player.Log.WaitFor("TickerTextChanged", Function(c) CDbl(c(1)) = ticker.DBID AndAlso CStr(c(2)) = "Sun +++ Snow")
            _fx.Client.DeleteTicker(id, ticker)
        Finally
            _fx.Client.Disconnect(id)
            _fx.Client.Disconnect(pid)
        End Try
    End Sub

    <Fact>
    Public Sub FixedTickerGivesOneLineAndDeletingItRemovesItsAssignments()
        Dim id As Guid = _fx.ConnectConsole()
        Dim player As Server.Player = _fx.AddPlayer(id, "Counter")
        Try
            ' Mode 1 uses fixed text. Its CRLF becomes a space, so "Good" CRLF "morning" is
            ' returned as "Good morning".
            _fx.Client.AddTicker(id, New Server.Ticker With {.Name = "Welcome", .Mode = 1, .Font = "Arial", .Text = "Good" & vbCrLf & "morning", .RefreshRate = 60})
            Dim ticker As Server.Ticker = FindTicker(id, "Welcome")
            Assert.Equal("Good morning", _fx.Client.TickerText(id, ticker.DBID))
            Assert.Equal("You are not logged on.", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.TickerText(Guid.NewGuid, ticker.DBID)).Message)
            _fx.Client.AddTicker(id, New Server.Ticker With {.Name = "Goodbye", .Mode = 1, .Font = "Arial", .Text = "Bye", .RefreshRate = 60})
            Dim goodbye As Server.Ticker = FindTicker(id, "Goodbye")
            ' Ticker names are unique regardless of case, so renaming "Goodbye" to "welcome" is
            ' refused.
            goodbye.Name = "welcome"
            Assert.StartsWith("Ticker welcome does already", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.EditTicker(id, goodbye)).Message)
            _fx.Client.DeleteTicker(id, goodbye)
            ' A type 4 assignment refers to the ticker by name instead of to a playlist.
            _fx.Client.AddAssignment(id, New Server.Assignment With {.Player = "Counter", .Type = 4, .Ticker = "Welcome", .DateFrom = Today, .DateTo = Today})
            Assert.Equal(1, _fx.Client.Assignments(id, player.DBID, False).Count)
            ' Deleting the ticker takes its assignment with it, and the count falls from 1 to 0.
            _fx.Client.DeleteTicker(id, ticker)
            Assert.Equal(0, _fx.Client.Assignments(id, player.DBID, False).Count)
            ' No ticker remains. This relies on the database ticker test deleting its own
            ' "Weather" ticker.
            Assert.Empty(_fx.Client.Tickers(id))
        Finally
            _fx.Client.DeletePlayer(id, player)
            _fx.Client.Disconnect(id)
        End Try
    End Sub
End Class
