Imports System.IO
Imports System.Threading
Imports System.Data
Imports System.Drawing
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

    '------------------------------------------------------------------------------------------

    Public Function [Players](ByVal ConnectionID As Guid) As Collection Implements IServer.Players
        ' The table is declared outside the Try so the Finally block can dispose whichever copy
        ' the first attempt or the retry made. It is still Nothing if an error comes before any
        ' copy is taken.
        Dim table As DataTable
        Try
            Dim coll As New Collection

            ' Both license checks run before the cache is touched, so a missing license or a
            ' MaxPlayers of 0 fails the call even when player rows exist.
            If _licenseinfo Is Nothing Then
                Throw New Exception("LicenseInfo is nothing")
            End If

            If _licenseinfo.MaxPlayers = 0 Then
                Throw New Exception("License problem")
            End If

            ' The shared cache is reloaded when _ReloadTblPlayers is set, which AddPlayer does
            ' after an insert, or when nothing is cached yet. The flag is cleared before
            ' CalculateThumbnailNeeded runs. If that call throws, the newly loaded cache stays and
            ' the retry below uses it.
            If _ReloadTblPlayers Or _CachedTblPlayers Is Nothing Then
                _CachedTblPlayers = Database.GetDataText(_DatabaseConnstr, "tblplayers", "select * from tblplayers order by name")
                _ReloadTblPlayers = False
                CalculateThumbnailNeeded(ConnectionID)
            End If

            ' Each call works on its own Copy of the cached table, so disposing it in Finally
            ' leaves the shared cache intact.
            table = _CachedTblPlayers.Copy

            ' iCount counts only players whose name has no "/". Rows arrive ordered by name. With
            ' MaxPlayers = 2 and names "A", "B/x", "C", "D", "E/y", the counts run 1, 1, 2, 3, 3.
            ' A, B/x and C are returned, while D and E/y are both left out because the count
            ' already exceeds the limit.
            Dim iCount As Double = 0

            If table Is Nothing Then
                Throw New Exception("Player: datatable is nothing")
            End If

            For Each row As DataRow In table.Rows
                Dim player As New Player()

                player.DBID = CType(row("ID"), Double)
                ' Appending "" turns a DBNull into an empty string. The CType columns, such as ID
                ' and SoundEnabled, have no such guard, so a NULL there throws and sends the call
                ' to the retry below.
                player.Name = row("Name") & ""
                player.Description = row("Description") & ""
                player.SoundEnabled = CType(row("SoundEnabled"), Boolean)
                player.SoundVolume = CType(row("SoundVolume"), Double)
                player.ProgramType = CType(row("ProgramType"), Double)
                player.HideRecycleBin = CType(row("HideRecycleBin"), Boolean)
                player.AutoLogon = CType(row("AutoLogon"), Boolean)
                player.AutoLogonUsername = row("AutoLogonUsername") & ""
                player.AutoLogonPassword = row("AutoLogonPassword") & ""
                player.MonitorEnergySaveMode = CType(row("MonitorEnergySaveMode"), Boolean)
                player.MonitorScreenCapture = CType(row("MonitorScreenCapture"), Double)
                player.DisplayMonitor = CType(row("DisplayMonitor"), Double)
                player.PowerPointObjectResize = CType(row("PowerPointObjectResize"), Boolean)
                player.FolderSynchronization = CType(row("FolderSynchronization"), Boolean)
                player.SynchronizeSchedule = CType(row("SynchronizeSchedule"), Double)
                player.SynchronizeAt = CType(row("SynchronizeAt"), Double)
                player.TVInput = CType(row("TVInput"), Double)
                player.FTPUpload = CType(row("FTPUpload"), Boolean)
                player.FTPServer = row("FTPServer") & ""
                player.FTPFolder = row("FTPFolder") & ""
                player.FTPUsername = row("FTPUsername") & ""
                player.FTPPassword = row("FTPPassword") & ""
                player.FTPFilename = row("FTPFilename") & ""
                player.LogUsage = CType(row("LogUsage"), Boolean)
                player.HomeFolder = row("HomeFolder") & ""
                player.TempFolder = row("TempFolder") & ""
                ' A NULL color becomes Color.Black. That is what a player added with Color.Empty
                ' reads back as, because AddPlayer then stores no color.
                If Not IsDBNull(row("backcolor")) Then
                    player.BackColor = ColorTranslator.FromHtml(row("backColor"))
                Else
                    player.BackColor = Color.Black
                End If
                player.Version = row("Version") & ""
                ' A NULL size leaves ScreenWidth or ScreenHeight at whatever value a new Player
                ' has.
                If Not IsDBNull(row("ScreenWidth")) Then
                    player.ScreenWidth = CType(row("ScreenWidth"), Integer)
                End If
                If Not IsDBNull(row("ScreenHeight")) Then
                    player.ScreenHeight = CType(row("ScreenHeight"), Integer)
                End If

                ' RemoteFolder is set only if the folder exists on this server, either as stored
                ' or in its MappedName form. Otherwise the property keeps its initial value, and
                ' an empty path fails both checks.
                If System.IO.Directory.Exists(row("remotefolder") & "") Then
                    player.RemoteFolder = row("remotefolder") & ""
                ElseIf System.IO.Directory.Exists(MappedName(row("remotefolder") & "")) Then
                    player.RemoteFolder = MappedName(row("remotefolder") & "")
                End If

                player.LocalFolder = row("LocalFolder") & ""

                If player.Name.Contains("/") = False Then
                    iCount = iCount + 1
                End If

                ' Players beyond MaxPlayers are dropped only from the returned collection. Their
                ' rows stay in the database and in the cache.
                If iCount <= _licenseinfo.MaxPlayers Then
                    coll.Add(player)
                End If
            Next

            Return coll
        Catch ex As Exception
            ' The first failure is logged, then the whole mapping is tried once more.
            LogEvent("Players: " & ex.Message & " " & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ""), EventLogEntryType.Error, False, Me)
            Try
                LogDebug("Players retry 1")

                Dim coll As New Collection

                If _licenseinfo Is Nothing Then
                    Throw New Exception("LicenseInfo is nothing")
                End If

                If _licenseinfo.MaxPlayers = 0 Then
                    Throw New Exception("License problem")
                End If

                LogDebug("Players 2")
                ' The retry does not reload from the database. It copies _CachedTblPlayers as it
                ' stands, so if the cache is still Nothing, Copy throws and the retry fails at
                ' once.
                table = _CachedTblPlayers.Copy

                Dim iCount As Double = 0

                LogDebug("Players 3")

                If table Is Nothing Then
                    Throw New Exception("Player: datatable is nothing")
                End If

                For Each row As DataRow In table.Rows
                    ' The numbered debug lines show how far the retry got. This one names each
                    ' row, so the log shows which row broke the mapping.
                    LogDebug("Players 4 " & row("name") & "")

                    Dim player As New Player()

                    player.DBID = CType(row("ID"), Double)
                    player.Name = row("Name") & ""
                    player.Description = row("Description") & ""
                    player.SoundEnabled = CType(row("SoundEnabled"), Boolean)
                    player.SoundVolume = CType(row("SoundVolume"), Double)
                    player.ProgramType = CType(row("ProgramType"), Double)
                    player.HideRecycleBin = CType(row("HideRecycleBin"), Boolean)
                    player.AutoLogon = CType(row("AutoLogon"), Boolean)
                    player.AutoLogonUsername = row("AutoLogonUsername") & ""
                    player.AutoLogonPassword = row("AutoLogonPassword") & ""
                    player.MonitorEnergySaveMode = CType(row("MonitorEnergySaveMode"), Boolean)
                    player.MonitorScreenCapture = CType(row("MonitorScreenCapture"), Double)
                    player.DisplayMonitor = CType(row("DisplayMonitor"), Double)
                    player.PowerPointObjectResize = CType(row("PowerPointObjectResize"), Boolean)
                    player.FolderSynchronization = CType(row("FolderSynchronization"), Boolean)
                    player.SynchronizeSchedule = CType(row("SynchronizeSchedule"), Double)
                    player.SynchronizeAt = CType(row("SynchronizeAt"), Double)
                    player.TVInput = CType(row("TVInput"), Double)
                    player.FTPUpload = CType(row("FTPUpload"), Boolean)
                    player.FTPServer = row("FTPServer") & ""
                    player.FTPFolder = row("FTPFolder") & ""
                    player.FTPUsername = row("FTPUsername") & ""
                    player.FTPPassword = row("FTPPassword") & ""
                    player.FTPFilename = row("FTPFilename") & ""
                    player.LogUsage = CType(row("LogUsage"), Boolean)
                    player.HomeFolder = row("HomeFolder") & ""
                    player.TempFolder = row("TempFolder") & ""
                    If Not IsDBNull(row("backcolor")) Then
                        player.BackColor = ColorTranslator.FromHtml(row("backColor"))
                    Else
                        player.BackColor = Color.Black
                    End If
                    player.Version = row("Version") & ""
                    If Not IsDBNull(row("ScreenWidth")) Then
                        player.ScreenWidth = CType(row("ScreenWidth"), Integer)
                    End If
                    If Not IsDBNull(row("ScreenHeight")) Then
                        player.ScreenHeight = CType(row("ScreenHeight"), Integer)
                    End If

                    If System.IO.Directory.Exists(row("remotefolder") & "") Then
                        player.RemoteFolder = row("remotefolder") & ""
                    ElseIf System.IO.Directory.Exists(MappedName(row("remotefolder") & "")) Then
                        player.RemoteFolder = MappedName(row("remotefolder") & "")
                    End If

                    player.LocalFolder = row("LocalFolder") & ""

                    If player.Name.Contains("/") = False Then
                        iCount = iCount + 1
                    End If

                    LogDebug("Players 5")

                    If iCount <= _licenseinfo.MaxPlayers Then
                        coll.Add(player)
                    End If
                Next
                LogDebug("Players 6")

                Return coll
            Catch ex2 As Exception
                LogEvent("Players RETRY: " & ex2.Message & " " & If(ex2.InnerException IsNot Nothing, ex2.InnerException.ToString, ""), EventLogEntryType.Error, False, Me)
            End Try
            ' This is reached only when the retry also fails. The caller gets the first attempt's
            ' message, not the retry's, as a plain Exception.
            Throw New Exception(ex.Message)
        Finally
            ' Errors from Dispose are swallowed so they cannot replace the result or the exception
            ' already on its way out.
            Try
                If table IsNot Nothing Then
                    table.Dispose()
                End If
            Catch ex2 As Exception
            End Try
        End Try
    End Function
    Public Sub AddPlayer(ByVal ConnectionID As Guid, ByVal value As IServer.Player) Implements IServer.AddPlayer
        ' All four start as Nothing so the Finally block can tell which were created.
        Dim oledbBuilder As OleDb.OleDbCommandBuilder = Nothing
        Dim command As OleDb.OleDbCommand = Nothing
        Dim oledbAdapter As OleDb.OleDbDataAdapter = Nothing
        Dim table As DataTable = Nothing
        Try
            If Not LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If

            LogDebug("AddPlayer " & value.Name)

            ' Names containing "/" skip both the license count and the case-insensitive duplicate
            ' check. Only the exact-name database query below still guards them.
            If value.Name.Contains("/") = False Then
                Dim iCount As Double = 0
                ' The shared _playerapplications table is enumerated through a shallow Clone,
                ' because a Hashtable enumerator throws if the table changes during the loop.
                Dim TableApplications As Hashtable = CType(_playerapplications.Clone, Hashtable)
                For Each entry In TableApplications
                    Dim info As ConnectionInfo = entry.value
                    ' Entries with "/" in the name are not counted, and neither is the entry whose
                    ' name matches the new one ignoring case. With MaxPlayers = 2 and entries "A"
                    ' and "B", adding "C" counts 2 and is refused. Adding "a" counts only "B" and
                    ' passes.
                    If info.Name.Contains("/") = False Then
                        If info.Name.ToLower <> value.Name.ToLower Then
                            iCount = iCount + 1
                        End If
                    End If
                Next
                LogDebug("Number of players: " & iCount)
                LogDebug("Number of MaxPlayers: " & _licenseinfo.MaxPlayers)
                If iCount >= _licenseinfo.MaxPlayers Then
                    ' The caller waits five seconds before the license error is thrown.
                    Thread.Sleep(5000)
                    If _licenseinfo.MaxPlayers = 1 Then
                        Throw New Exception("License problem. You can have only " & _licenseinfo.MaxPlayers & " player defined on this server.")
                    Else
                        Throw New Exception("License problem. You can have only " & _licenseinfo.MaxPlayers & " players defined on this server.")
                    End If
                End If

                ' Players is called once for the loop bound and again on every pass, and each call
                ' copies the cache and rebuilds the 1-based collection. Because Players drops
                ' players beyond MaxPlayers, those names are not compared here.
                For i As Integer = 1 To Players(ConnectionID).Count

                    Dim player As Player = Players(ConnectionID).Item(i)
                    LogDebug("Existing player: " & player.Name)
                    If player.Name.ToLower = value.Name.ToLower Then
                        Throw New Exception("Player " & value.Name & " does already exists.")
                    End If
                Next
            End If

            ' The name is also matched in the database. OleDb binds ? placeholders by position, so
            ' "@Name" only labels the parameter.
            command = New OleDb.OleDbCommand()
            command.CommandType = CommandType.Text
            command.CommandText = "SELECT * FROM tblplayers WHERE Name=?"
            command.Parameters.AddWithValue("@Name", value.Name)
            command.Connection = New OleDb.OleDbConnection(_DatabaseConnstr)
            oledbAdapter = New OleDb.OleDbDataAdapter(command)
            table = New DataTable()
            oledbAdapter.Fill(table)
            If table.Rows.Count = 0 Then
                ' A second command reads the table directly so the command builder has a select
                ' over tblplayers from which to build the INSERT. The brackets keep column names
                ' such as Name quoted in that statement.
                command = New OleDb.OleDbCommand()
                command.CommandType = CommandType.TableDirect
                command.CommandText = "tblplayers"

                command.Connection = New OleDb.OleDbConnection(_DatabaseConnstr)
                oledbAdapter = New OleDb.OleDbDataAdapter(command)

                oledbBuilder = New OleDb.OleDbCommandBuilder(oledbAdapter)
                oledbBuilder.QuotePrefix = "["
                oledbBuilder.QuoteSuffix = "]"
                table = New DataTable()
                ' This Fill loads every existing player row, although only the schema is needed to
                ' create the new row.
                oledbAdapter.Fill(table)
                Dim row As DataRow = table.NewRow()

                row("Name") = value.Name
                row("Description") = value.Description
                row("SoundEnabled") = value.SoundEnabled
                row("SoundVolume") = value.SoundVolume
                row("ProgramType") = value.ProgramType
                row("HideRecycleBin") = value.HideRecycleBin
                row("AutoLogon") = value.AutoLogon
                row("AutoLogonUsername") = value.AutoLogonUsername
                row("AutoLogonPassword") = value.AutoLogonPassword
                row("MonitorEnergySaveMode") = value.MonitorEnergySaveMode
                row("MonitorScreenCapture") = value.MonitorScreenCapture
                row("DisplayMonitor") = value.DisplayMonitor
                row("PowerPointObjectResize") = value.PowerPointObjectResize
                row("FolderSynchronization") = value.FolderSynchronization
                row("SynchronizeSchedule") = value.SynchronizeSchedule
                row("SynchronizeAt") = value.SynchronizeAt
                row("TVInput") = value.TVInput

                row("FTPUpload") = value.FTPUpload
                row("FTPServer") = value.FTPServer
                row("FTPFolder") = value.FTPFolder
                row("FTPUsername") = value.FTPUsername
                row("FTPPassword") = value.FTPPassword
                row("FTPFilename") = value.FTPFilename

                row("RemoteFolder") = value.RemoteFolder
                row("LocalFolder") = value.LocalFolder
                row("LogUsage") = value.LogUsage

                row("HomeFolder") = value.HomeFolder
                row("TempFolder") = value.TempFolder
                ' An empty color leaves BackColor NULL. Any other color is stored in its HTML
                ' form, which carries no alpha.
                If value.BackColor <> Color.Empty Then
                    row("BackColor") = ColorTranslator.ToHtml(value.BackColor)
                End If
                row("Version") = value.Version
                row("ScreenWidth") = value.ScreenWidth
                row("ScreenHeight") = value.ScreenHeight

                table.Rows.Add(row)
                ' Update sends only the added row, as the INSERT the builder generated.
                oledbAdapter.Update(table)

                command.Connection.Close()
                command.Connection.Dispose()

                ' The command is reused. Its connection was closed and disposed above, so a new
                ' one is attached, and the name parameter goes to a command that had none.
                command.CommandType = CommandType.Text
                command.CommandText = "SELECT * FROM tblplayers WHERE Name=?"
                command.Parameters.AddWithValue("@Name", value.Name)
                command.Connection = New OleDb.OleDbConnection(_DatabaseConnstr)
                oledbAdapter = New OleDb.OleDbDataAdapter(command)
                table = New DataTable()
                oledbAdapter.Fill(table)

                command.Connection.Close()
                command.Connection.Dispose()

                ' The new ID is read back by name, taking the first row returned. The database
                ' check above found no row with this name before the insert.
                value.DBID = CType(table.Rows(0)("ID"), Double)

                ' Setting the flag makes the next Players call reload tblplayers, so the new
                ' player appears there.
                _ReloadTblPlayers = True
                CalculateThumbnailNeeded(ConnectionID)
            Else
                ' This is also reached for "/" names, which skipped the earlier checks.
                Throw New Exception("Player " & value.Name & " does already exist.")
            End If

            ' The notification is sent only after the insert and ID lookup succeed, and it carries
            ' value with the new DBID.
            _notify.PlayerEvent(Me, Notifications.EventAction.Added, value)
            LogEvent("Player " & value.Name & " added", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("AddPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' The failure is logged first. Rethrowing only the message drops the original
            ' exception type and stack trace.
            Throw New Exception(ex.Message)
        Finally
            ' Only the objects last assigned to these variables are disposed here.
            Try
                If Not table Is Nothing Then
                    table.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not command Is Nothing Then
                    command.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not oledbAdapter Is Nothing Then
                    oledbAdapter.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not oledbBuilder Is Nothing Then
                    oledbBuilder.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

End Class
