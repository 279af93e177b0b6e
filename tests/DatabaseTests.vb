''' <summary>
''' The databases through the Jet stand-in: licence trial, schema upgrade, settings, authentication.
''' </summary>
<Collection("Server")>
Public Class DatabaseTests
    ''' <summary>
    ''' Fixture shared by every class in the "Server" collection. Each test reaches the running
    ''' server through its Client and uses the static Query and Exec helpers for direct database
    ''' access.
    ''' </summary>
    Private ReadOnly _fx As ServerFixture

    Public Sub New(fx As ServerFixture)
        _fx = fx
    End Sub

    <Fact>
    Public Sub FirstStartWritesAndReadsTheTrialLicence()
        ' After the first start there is exactly one licence row. The values read through a
        ' console session below describe the trial: it ends 15 days from today, allows 1 scheduler
        ' and 3 players, and does not count as licensed.
        Assert.Equal(1, ServerFixture.Query(ServerFixture.SystemDatabase, "SELECT * FROM tbllicenses").Rows.Count)
        Dim id As Guid = _fx.ConnectConsole()
        Try
            Assert.Equal(Today.AddDays(15), _fx.Client.EndDate(id))
            Assert.Equal(1.0, _fx.Client.MaxSchedulers(id))
            Assert.Equal(3.0, _fx.Client.MaxPlayers(id))
            Assert.False(_fx.Client.IsLicensed(id))
        Finally
            ' Disconnecting in Finally keeps a failed assertion from leaving a session open in the
            ' fixture the other tests share.
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub UpgradeStepsBringVersion18To20()
        ' Drops four TblPlayers columns and sets the stored version back to 18. Constructing a new
        ' Server afterwards must add the columns back and raise the version to 20.
        ServerFixture.Exec(ServerFixture.SystemDatabase, "ALTER TABLE TblPlayers DROP COLUMN Version; ALTER TABLE TblPlayers DROP COLUMN ScreenWidth; " &
            "ALTER TABLE TblPlayers DROP COLUMN ScreenHeight; ALTER TABLE TblPlayers DROP COLUMN BackColor; UPDATE tblsettings SET Value='18' WHERE Name='Database version'")
        ' Only the constructor matters here, because it runs the upgrade steps; the instance is
        ' not used again.
        Dim upgraded As New Server()
        Dim columns As DataTable = ServerFixture.Query(ServerFixture.SystemDatabase, "PRAGMA table_info(TblPlayers)")
        Dim names As List(Of String) = columns.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("name"))).ToList()
        ' Assert.Subset takes the superset first. All four restored columns must appear among the
        ' table's columns, and any other columns are ignored.
        Assert.Subset(New HashSet(Of String)(names), New HashSet(Of String)({"Version", "ScreenWidth", "ScreenHeight", "BackColor"}))
        Assert.Equal("20", ServerFixture.Query(ServerFixture.SystemDatabase, "SELECT Value FROM tblsettings WHERE Name='Database version'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SavedSettingIsReadBack()
        Dim id As Guid = _fx.ConnectConsole()
        Try
            ' The apostrophe in the value checks that quoting survives the round trip through the
            ' settings table.
            _fx.Client.SaveSetting(id, "Test setting", "it's saved")
            Assert.Equal("it's saved", _fx.Client.GetSetting(id, "Test setting"))
            ' "Player Dead" is never saved in this test, so the "60" comes from a value already
            ' present in the settings.
            Assert.Equal("60", _fx.Client.GetSetting(id, "Player Dead"))
        Finally
            _fx.Client.Disconnect(id)
        End Try
    End Sub

    <Fact>
    Public Sub TestConnectAcceptsOnlyTheStoredAuthenticationString()
        ' All three client kinds are accepted with an empty string and refused with "wrong", so
        ' the empty string is the value the server holds for "site".
        Assert.True(_fx.Client.TestConnectScheduler("site", ""))
        Assert.True(_fx.Client.TestConnectPlayer("site", ""))
        Assert.True(_fx.Client.TestConnectSDK("site", ""))
        Assert.False(_fx.Client.TestConnectScheduler("site", "wrong"))
        Assert.False(_fx.Client.TestConnectPlayer("site", "wrong"))
        Assert.False(_fx.Client.TestConnectSDK("site", "wrong"))
    End Sub
End Class
