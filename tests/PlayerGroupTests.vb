Imports System.Drawing
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Players and groups, as a console and a player over TCP see them.
''' </summary>
<Collection("Server")>
Public Class PlayerGroupTests
    ''' <summary>
    ''' Shared server fixture for the "Server" collection.
    ''' </summary>
    Private ReadOnly _fx As ServerFixture

    Public Sub New(fx As ServerFixture)
        _fx = fx
    End Sub

    <Fact>
    Public Sub PlayerIsAddedEditedAndDeletedAndConsolesAreTold()
        ' The callback records what the server sends to this console. Log.WaitFor blocks until a
        ' call with the given name matches the predicate on its arguments.
        Dim console As New ConsoleCallback("desk")
        Dim id As Guid = _fx.ConnectConsole(console)
        Try
            Dim player As Server.Player = _fx.AddPlayer(id, "Entrance")
            console.Log.WaitFor("PlayerAdded", Function(c) CType(c(1), IServer.Player).Name = "Entrance")
            ' Player names are unique regardless of case. Adding "entrance" after "Entrance" is
            ' refused, and the message quotes the name as given.
            Assert.StartsWith("Player entrance does already", Assert.ThrowsAny(Of Exception)(Sub() _fx.AddPlayer(id, "entrance")).Message)
            player.Description = "by the door"
            player.SoundVolume = 40
            _fx.Client.EditPlayer(id, player)
            console.Log.WaitFor("PlayerChanged", Function(c) CType(c(1), IServer.Player).Description = "by the door")
            ' The player is read back from the server, so the check covers the stored values and
            ' not just the changed-notification.
            Dim stored As Server.Player = _fx.FindPlayer(id, "Entrance")
            Assert.Equal("by the door", stored.Description)
            Assert.Equal(40.0, stored.SoundVolume)
            Dim other As Server.Player = _fx.AddPlayer(id, "Exit")
            other.Name = "ENTRANCE"
            ' The same case-insensitive rule applies on edit: renaming "Exit" to "ENTRANCE" is
            ' refused.
            Assert.StartsWith("Player ENTRANCE does already", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.EditPlayer(id, other)).Message)
            _fx.Client.DeletePlayer(id, other)
            _fx.Client.DeletePlayer(id, player)
            ' The deletion notice is matched by DBID because the name alone would not identify the
            ' deleted row.
            console.Log.WaitFor("PlayerDeleted", Function(c) CType(c(1), IServer.Player).DBID = player.DBID)
            Assert.Null(_fx.FindPlayer(id, "Entrance"))
        Finally
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub PlayersListsNoMoreThanTheLicenceAllows()
        Dim id As Guid = _fx.ConnectConsole()
        Dim names() As String = {"A1", "A2", "A3", "A4"}
        Try
            For Each name As String In names
                _fx.AddPlayer(id, name)
            Next
            ' Four players are added, but the list holds 3, the player count of the trial licence.
            Assert.Equal(3, _fx.Client.Players(id).Count)
        Finally
            ' Each name is looked up before deleting, because an add may have failed and left
            ' nothing to remove.
            For Each name As String In names
                Dim p As Server.Player = _fx.FindPlayer(id, name)
                If p IsNot Nothing Then _fx.Client.DeletePlayer(id, p)
            Next
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub PropertiesSentWithConnectAreStored()
        Dim id As Guid = _fx.ConnectConsole()
        Dim player As Server.Player = _fx.AddPlayer(id, "Bar")
        Try
            ' The property keys are upper-case. They are sent with the connect and stored as the
            ' player's Version, ScreenWidth and ScreenHeight.
            Dim properties As New Hashtable From {{"VERSION", "2.4"}, {"SCREENWIDTH", 1920}, {"SCREENHEIGHT", 1080}}
            ' Connecting and disconnecting at once is enough, because the properties are stored
            ' during the connect.
            _fx.Client.Disconnect(_fx.Client.Connect("site", "Bar", False, CType(Nothing, IPlayerApplication), "", properties))
            Dim stored As Server.Player = _fx.FindPlayer(id, "Bar")
            Assert.Equal("2.4", stored.Version)
            Assert.Equal(1920, stored.ScreenWidth)
            Assert.Equal(1080, stored.ScreenHeight)
        Finally
            _fx.Client.DeletePlayer(id, player)
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub PlaylistInfoAndThumbnailOfAPlayerReachConsoles()
        Dim console As New ConsoleCallback("desk")
        Dim id As Guid = _fx.ConnectConsole(console)
        ' The slash in the name cannot appear in a file name. The saved thumbnail is named
        ' Hall_A.jpg, with the slash replaced by an underscore.
        Dim player As Server.Player = _fx.AddPlayer(id, "Hall/A")
        Dim pid As Guid = _fx.Client.Connect("site", "Hall/A", False, CType(Nothing, IPlayerApplication), "", Nothing)
        Try
            ' A newly connected player is asked for a thumbnail.
            Assert.True(_fx.Client.ThumbnailNeeded(pid))
            _fx.Client.UpdatePlaylistInfo(pid, player, "Morning", "a.mp4", "3", 0, "Noon", #12:00:00 PM#)
            ' The playlist name arrives at argument 2 of the console notification and "Noon" at
            ' argument 5.
            console.Log.WaitFor("PlayerPlaylistInfo", Function(c) CStr(c(2)) = "Morning" AndAlso CStr(c(5)) = "Noon")
            Dim saved As String = Path.Combine(Path.GetTempPath(), ccProgramCompany, ccProgramName, "Thumbnails", "Hall_A.jpg")
            ' The file is deleted first, so the later File.Exists proves this upload wrote it.
            File.Delete(saved)
            Dim ms As New MemoryStream
            ' The thumbnail travels as a Bitmap serialised with BinaryFormatter. The saved file
            ' must load back as an image.
            Call New BinaryFormatter().Serialize(ms, New Bitmap(8, 8))
            _fx.Client.UpdateThumbnail(pid, player, ms.ToArray)
            console.Log.WaitFor("PlayerThumbnail", Function(c) CType(c(1), IServer.Player).DBID = player.DBID)
            Assert.True(File.Exists(saved))
            Assert.NotNull(Image.FromStream(New MemoryStream(File.ReadAllBytes(saved))))
        Finally
            _fx.Client.Disconnect(pid)
            _fx.Client.DeletePlayer(id, player)
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub ThumbnailIsUploadedToTheFtpServerOfTheSettings()
        Dim ftp As New FtpListener
        Dim id As Guid = _fx.ConnectConsole()
        Dim player As Server.Player = _fx.AddPlayer(id, "Roof")
        Dim pid As Guid = _fx.Client.Connect("site", "Roof", False, CType(Nothing, IPlayerApplication), "", Nothing)
        Try
            ' The FTP server is given as host:port, pointing at the local listener's free port.
            _fx.Client.SaveSetting(id, "FTP server", "127.0.0.1:" & ftp.Port)
            _fx.Client.SaveSetting(id, "FTP folder", "thumbs")
            ' Upload mode "2" makes UpdateThumbnail send the image by FTP. The Finally block sets
            ' it back to "1".
            _fx.Client.SaveSetting(id, "FTP upload mode", "2")
            Dim ms As New MemoryStream
            Call New BinaryFormatter().Serialize(ms, New Bitmap(8, 8))
            _fx.Client.UpdateThumbnail(pid, player, ms.ToArray)
            ' Waits up to ten seconds, because the upload may finish after UpdateThumbnail has
            ' returned.
            Dim until As Date = Date.UtcNow.AddSeconds(10)
            While ftp.Files.IsEmpty AndAlso Date.UtcNow < until
                Threading.Thread.Sleep(50)
            End While
            ' Exactly one file is stored, under the folder setting, a slash and the player name
            ' plus ".jpg".
            Assert.Equal({"thumbs/Roof.jpg"}, ftp.Files.Keys)
            Assert.NotNull(Image.FromStream(New MemoryStream(ftp.Files("thumbs/Roof.jpg"))))
        Finally
            _fx.Client.SaveSetting(id, "FTP upload mode", "1")
            _fx.Client.Disconnect(pid)
            _fx.Client.DeletePlayer(id, player)
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub RemoteFolderOnAMappedDriveIsResolved()
        Dim share As String = Path.Combine(Path.GetTempPath(), "server-share-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(share, "media"))
        Dim id As Guid = _fx.ConnectConsole()
        Dim player As Server.Player = _fx.AddPlayer(id, "Gallery")
        Try
            ' Maps drive Z to the temp share. The edit below must resolve Z:\media to the share's
            ' media folder.
            _fx.Client.SaveSetting(id, "Mapped Network Drive Z", share)
            player.RemoteFolder = "Z:\media"
            _fx.Client.EditPlayer(id, player)
            ' GetFullPath normalises the stored path before it is compared with the share folder.
            Assert.Equal(Path.Combine(share, "media"), Path.GetFullPath(_fx.FindPlayer(id, "Gallery").RemoteFolder))
            player.RemoteFolder = "Y:\media"
            ' Y has no mapping in the settings, so the same edit with Y:\media is refused.
            Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.EditPlayer(id, player))
        Finally
            _fx.Client.SaveSetting(id, "Mapped Network Drive Z", "")
            _fx.Client.DeletePlayer(id, player)
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub DeletePlayerRemovesItsAssignments()
        Dim id As Guid = _fx.ConnectConsole()
        Dim player As Server.Player = _fx.AddPlayer(id, "Kiosk")
        ' The playlist is created before the Try block, so the Finally block can always delete it
        ' by name.
        _fx.Client.AddPlaylist(id, New Server.Playlist With {.Name = "Kiosk loop"})
        Try
            _fx.Client.AddAssignment(id, New Server.Assignment With {.Player = "Kiosk", .Playlist = "Kiosk loop", .DateFrom = Today, .DateTo = Today.AddDays(7)})
            Assert.Equal(1, _fx.Client.Assignments(id, player.DBID, False).Count)
            _fx.Client.DeletePlayer(id, player)
            ' The player no longer exists, so the check goes straight to the table: no assignment
            ' row with its PlayerID remains.
            Assert.Equal(0, ServerFixture.Query(ServerFixture.SystemDatabase, "SELECT * FROM TblAssignments WHERE PlayerID=" & player.DBID).Rows.Count)
        Finally
            _fx.Client.DeletePlaylist(id, _fx.Client.Playlists(id).Cast(Of Server.Playlist).Single(Function(p) p.Name = "Kiosk loop"))
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub GroupMembersAreSavedListedAndRemovedWithTheGroup()
        Dim console As New ConsoleCallback("desk")
        Dim id As Guid = _fx.ConnectConsole(console)
        Dim one As Server.Player = _fx.AddPlayer(id, "One")
        Dim two As Server.Player = _fx.AddPlayer(id, "Two")
        Try
            Dim group As New Server.Group With {.Name = "Ground floor", .Description = "east"}
            _fx.Client.AddGroup(id, group)
            ' Group names are also unique regardless of case.
            Assert.StartsWith("Group ground floor does already", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.AddGroup(id, New Server.Group With {.Name = "ground floor"})).Message)
            ' The group is read back from the server, and this copy's DBID is used for every later
            ' call.
            group = _fx.Client.Groups(id).Cast(Of Server.Group).Single(Function(g) g.Name = "Ground floor")
            group.Description = "west"
            _fx.Client.EditGroup(id, group)
            console.Log.WaitFor("GroupChanged", Function(c) CType(c(1), IServer.Group).Description = "west")
            _fx.Client.AddGroup(id, New Server.Group With {.Name = "Upstairs"})
            Dim upstairs As Server.Group = _fx.Client.Groups(id).Cast(Of Server.Group).Single(Function(g) g.Name = "Upstairs")
            upstairs.Name = "GROUND FLOOR"
            ' Renaming "Upstairs" to a case variant of an existing group is refused on edit.
            Assert.StartsWith("Group GROUND FLOOR does already", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.EditGroup(id, upstairs)).Message)
            _fx.Client.DeleteGroup(id, upstairs)
            ' SaveGroupPlayers receives the whole membership as a Collection keyed by player name.
            Dim members As New Collection
            members.Add("One", "One")
            members.Add("Two", "Two")
            _fx.Client.SaveGroupPlayers(id, group, members)
            Dim listed As Collection = _fx.Client.GroupPlayers(id, group.DBID)
            Assert.Equal({"One", "Two"}, listed.Cast(Of Server.GroupPlayer).Select(Function(gp) gp.Player).OrderBy(Function(n) n))
            members.Remove("One")
            ' Saving the membership again without "One" removes that member, and consoles are told
            ' which player was removed.
            _fx.Client.SaveGroupPlayers(id, group, members)
            console.Log.WaitFor("GroupPlayerDeleted", Function(c) CType(c(1), IServer.GroupPlayer).Player = "One")
            Assert.Equal({"Two"}, _fx.Client.GroupPlayers(id, group.DBID).Cast(Of Server.GroupPlayer).Select(Function(gp) gp.Player))
            _fx.Client.DeleteGroup(id, group)
            console.Log.WaitFor("GroupDeleted", Function(c) CType(c(1), IServer.Group).DBID = group.DBID)
            ' After the group is deleted, the listing without a group id is empty, so the group's
            ' members went with it.
            Assert.Empty(_fx.Client.GroupPlayers(id))
        Finally
            _fx.Client.DeletePlayer(id, one)
            _fx.Client.DeletePlayer(id, two)
            _fx.Client.Disconnect(id)
        End Try
    End Sub
End Class
