Imports System.IO

''' <summary>
''' Files on the server, the home folder, the usage log and mail.
''' </summary>
<Collection("Server")>
Public Class FileUsageMailTests
    ''' <summary>
    ''' Shared server fixture for the "Server" collection. Every test here opens its own console
    ''' session through it.
    ''' </summary>
    Private ReadOnly _fx As ServerFixture

    Public Sub New(fx As ServerFixture)
        _fx = fx
    End Sub

    ''' <summary>
    ''' Makes a new folder under the temp path with a GUID in its name, so tests never see each
    ''' other's files.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "server-files-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub GetFileFileInfoAndFolderInfoDescribeTheServersFiles()
        Dim folder As String = NewFolder()
        File.WriteAllBytes(Path.Combine(folder, "clip.bin"), New Byte() {10, 11, 12, 13, 14})
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        File.WriteAllText(Path.Combine(folder, "sub", "inner.txt"), "x")
        Dim id As Guid = _fx.ConnectConsole()
        Try
            ' The file holds bytes 10 to 14. Offset 1 with count 3 returns 11, 12, 13, so the
            ' offset is zero-based and the count is in bytes.
            Assert.Equal(New Byte() {11, 12, 13}, _fx.Client.GetFile(id, Path.Combine(folder, "clip.bin"), 1, 3))
            Assert.Equal("clip.bin", _fx.Client.FileInfo(id, Path.Combine(folder, "clip.bin")).Name)
            ' A missing file yields Nothing rather than an exception.
            Assert.Null(_fx.Client.FileInfo(id, Path.Combine(folder, "none.bin")))
            Dim info As IODirectoryInfo = _fx.Client.FolderInfo(id, folder, False)
            Assert.Equal({"clip.bin"}, info.Files.Select(Function(f) f.Name))
            ' In the non-recursive listing, files carry bare names but directories carry full
            ' paths, as the expected value built with Path.Combine shows.
            Assert.Equal({Path.Combine(folder, "sub")}, info.Directories.Select(Function(d) d.Name))
            ' The recursive listing also includes inner.txt from the subfolder. The names are
            ' sorted first because their order is not asserted.
            Assert.Equal({"clip.bin", "inner.txt"}, _fx.Client.FolderInfo(id, folder, True).Files.Select(Function(f) f.Name).OrderBy(Function(n) n))
        Finally
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub HomeFolderJobsChangeTheDiskAndStayInsideHome()
        Dim home As String = NewFolder()
        Dim id As Guid = _fx.ConnectConsole()
        Try
            ' Pointing HomeFolder at a fresh folder makes every Home call below resolve its
            ' relative paths inside that folder.
            _fx.Client.SaveSetting(id, "HomeFolder", home)
            _fx.Client.HomeCreateFolder(id, "shows")
            Assert.True(Directory.Exists(Path.Combine(home, "shows")))
            _fx.Client.HomeRenameFolder(id, "shows", "clips")
            Assert.True(Directory.Exists(Path.Combine(home, "clips")))
            ' The single byte 65 is the ASCII letter A, which is why the file reads back as the
            ' text "A".
            _fx.Client.HomeAddFile(id, "clips", "a.txt", New Byte() {65})
            Assert.Equal("A", File.ReadAllText(Path.Combine(home, "clips", "a.txt")))
            _fx.Client.HomeRenameFile(id, "clips", "a.txt", "b.txt")
            Assert.True(File.Exists(Path.Combine(home, "clips", "b.txt")))
            _fx.Client.HomeDeleteFile(id, "clips", "b.txt")
            Assert.False(File.Exists(Path.Combine(home, "clips", "b.txt")))
            _fx.Client.HomeDeleteFolder(id, "clips")
            Assert.False(Directory.Exists(Path.Combine(home, "clips")))
            ' A path that climbs out with ".." is refused with this message. The next assertion
            ' confirms nothing was created next to the home folder.
            Assert.Equal("Path is outside the home folder.", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.HomeCreateFolder(id, "..\escaped")).Message)
            Assert.False(Directory.Exists(Path.Combine(Path.GetDirectoryName(home), "escaped")))
            Assert.Equal("Folder cannot be empty.", Assert.ThrowsAny(Of Exception)(Sub() _fx.Client.HomeCreateFolder(id, "")).Message)
            ' HomeDriveInfo is called on the server object directly instead of through the client,
            ' and it must return something non-empty.
            Assert.NotEmpty(_fx.Srv.HomeDriveInfo(id))
        Finally
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub UsageIsLoggedFoundByPlayerAndDateAndClosed()
        Dim id As Guid = _fx.ConnectConsole()
        Try
            Dim start As Date = Today.AddHours(9)
            ' Four rows are logged: "Usage A" at 9:00 and 9:05 today, "Usage B" at 9:00, and an
            ' "Usage A" row from ten days ago. Filtering by "Usage A", 1.0 and today keeps only
            ' the 9:00 and 9:05 rows, in that order.
            _fx.Client.UsageLog(id, "Usage A", "Morning", 1, "a.jpg", start, start.AddMinutes(1))
            _fx.Client.UsageLog(id, "Usage A", "Morning", 1, "a.jpg", start.AddMinutes(5), start.AddMinutes(6))
            _fx.Client.UsageLog(id, "Usage B", "Morning", 1, "a.jpg", start, start.AddMinutes(1))
            _fx.Client.UsageLog(id, "Usage A", "Morning", 1, "old.jpg", start.AddDays(-10), start.AddDays(-10))
            Dim found As DataTable = _fx.Client.GetUsage(id, {"Usage A"}, {1.0}, Today, Today)
            Assert.Equal({"a.jpg", "a.jpg"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Item"))))
            Assert.Equal(start.AddMinutes(5), CDate(found.Rows(1)("Start")))

            ' Taken one second before the close as a lower bound, which tolerates clock
            ' granularity.
            Dim closing As Date = Now.AddSeconds(-1)
            ' Only the later 9:05 row gets its Stop moved to the current time. The 9:00 row keeps
            ' its 9:01 Stop, as the final assertion checks.
            _fx.Client.UsageCloseFile(id, "Usage A", "Morning", 1, "a.jpg")
            Dim rows As DataTable = Nothing
            ' Polls for up to 50 × 100 ms, about five seconds, because the new Stop value may not
            ' be visible as soon as the call returns.
            For attempt As Integer = 1 To 50
                rows = _fx.Client.GetUsage(id, {"Usage A"}, {1.0}, Today, Today)
                If CDate(rows.Rows(1)("Stop")) <> start.AddMinutes(6) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.InRange(CDate(rows.Rows(1)("Stop")), closing, Now.AddSeconds(1))
            Assert.Equal(start.AddMinutes(1), CDate(rows.Rows(0)("Stop")))
        Finally
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub SendMailDeliversSubjectAndBody()
        Dim smtp As New SmtpListener
        Dim id As Guid = _fx.ConnectConsole()
        Try
            _fx.Client.SendMail(id, "server@example.org", "desk@example.org", "", "127.0.0.1", "Screens", "All screens are on.", smtp.Port, False, "", "", False, True)
            Assert.Contains("Subject: Screens", smtp.WaitForMail("All screens are on."))
        Finally
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub MailAlertSendsWhatWasLoggedForMail()
        Dim smtp As New SmtpListener
        Dim id As Guid = _fx.ConnectConsole()
        ' These five settings turn mail alerts on and point them at the local listener on its free
        ' port.
        Dim settings As New Dictionary(Of String, String) From {{"Mail Alert Enabled", "True"}, {"Mail Alert From Address", "server@example.org"},
            {"Mail Alert To Address", "desk@example.org"}, {"Mail Alert SMTP Server", "127.0.0.1"}, {"Mail Alert SMTP Port", CStr(smtp.Port)}}
        ' Fetches the server's _tmrMail timer so the test can shorten its interval and restore it
        ' afterwards.
        Dim timer As Timers.Timer = _fx.Field(Of Timers.Timer)("_tmrMail")
        Try
            For Each kv In settings
                _fx.Client.SaveSetting(id, kv.Key, kv.Value)
            Next
            ' Connecting and disconnecting the player "Mailer" logs two events for mail. Both
            ' lines are expected in one alert message.
            _fx.Client.Disconnect(_fx.Client.Connect("site", "Mailer", False, CType(Nothing, IPlayerApplication), "", Nothing))
            ' Shortened only after the events are logged, so the timer fires within 200 ms and
            ' sends what is queued.
            timer.Interval = 200
            Assert.Contains("Player Mailer disconnected", smtp.WaitForMail("Player connected (passive) from Mailer."))
        Finally
            ' Puts the interval back to 20000 ms and clears the enabled flag, so later tests in
            ' the shared fixture send no alert mail.
            timer.Interval = 20000
            _fx.Client.SaveSetting(id, "Mail Alert Enabled", "")
            _fx.Client.Disconnect(id)
        End Try
    End Sub
End Class
