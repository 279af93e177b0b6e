#If CONFIG <> "Light" Then
Imports System.IO
Imports System.Net.Sockets
Imports System.Data.OleDb
Imports System.Threading
Imports System.Security.Cryptography
Imports Microsoft.Win32

Partial Public Class Server
	Inherits MarshalByRefObject
	Implements IServer

#Region "Players"


    ''' <summary>
    ''' Finds the player by DBID in the list from Players(ConnectionID), so the name may change
    ''' here, then checks names and folders, overwrites the stored tblplayers row, and only after a
    ''' successful Update sets the reload flag, handles the thumbnail file, notifies clients and
    ''' logs. Any failure is logged and rethrown with its message only. A failure in the thumbnail
    ''' step comes after the row is already saved, and then no Changed notification is sent.
    ''' </summary>
    Public Sub EditPlayer(ByVal ConnectionID As Guid, ByVal value As IServer.Player) Implements IServer.EditPlayer
        Dim cmd As OleDbCommand
        Dim dataadapter As OleDbDataAdapter
        Dim row As DataRow
        Dim table As DataTable
        Dim cmdbuilder As OleDbCommandBuilder

        Dim found As Boolean
        Dim i As Integer
        Dim existingPlayer As Player
        Dim playerList As Collection

        Try

            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            found = False
            ' The list is read once and serves both the existence check and the name check below,
            ' so both see the same snapshot.
            playerList = Players(ConnectionID)
            For i = 1 To playerList.Count
                existingPlayer = CType(playerList(i), Player)
                If existingPlayer.DBID = value.DBID Then
                    found = True
                    Exit For
                End If
            Next

            If found = False Then
                Throw New Exception("Player " & value.Name & " does not exist.")
            End If
            ' As in AddPlayer, no other player may have the name, in any case.
            For Each existingPlayer In playerList
                ' Example: player DBID 3 is named "Lobby". Renaming DBID 5 to "LOBBY" throws,
                ' while renaming DBID 3 itself to "LOBBY" passes, because the DBID test skips the
                ' player being edited.
                If existingPlayer.DBID <> value.DBID AndAlso existingPlayer.Name.ToLower = value.Name.ToLower Then
                    Throw New Exception("Player " & value.Name & " does already exist.")
                End If
            Next

            ' Check if the remote folder exists
            If value.RemoteFolder <> "" AndAlso System.IO.Directory.Exists(value.RemoteFolder) = False Then
                ' This branch is reached only when the folder does not exist as typed; an empty
                ' RemoteFolder skips both tests. If the form returned by MappedName exists, that
                ' form replaces value.RemoteFolder, so the saved row and the Changed notification
                ' both carry it.
                If System.IO.Directory.Exists(MappedName(value.RemoteFolder)) = False Then
                    Throw New Exception("Remote folder " & value.RemoteFolder & " does not exist!")
                Else
                    value.RemoteFolder = MappedName(value.RemoteFolder)
                End If
            End If

            ' Check if the local folder is not C:\. Warn people about this
            If value.LocalFolder <> "" AndAlso value.LocalFolder.ToLower.Trim = "c:\" Then
                ' The test trims and lowercases first, so "C:\" and " c:\ " are refused, while
                ' "C:" or "C:\Data" pass. An empty LocalFolder is allowed.
                Throw New Exception("Local folder " & value.LocalFolder & " is not possible!")
            End If

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            ' The single ? is matched by position, so the "@ID" name has no effect. The command
            ' builder derives its UPDATE from this SELECT, which must return the key column.
            cmd.CommandText = "SELECT * FROM tblplayers WHERE ID=?"
            cmd.Parameters.AddWithValue("@ID", value.DBID)
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            dataadapter = New OleDbDataAdapter(cmd)

            cmdbuilder = New OleDbCommandBuilder(dataadapter)
            cmdbuilder.QuotePrefix = "["
            cmdbuilder.QuoteSuffix = "]"

            table = New DataTable
            dataadapter.Fill(table)

            ' Rows(0) throws when no row has this ID any more, for example when it was deleted
            ' after the check above. That exception is logged and rethrown like any other.
            row = table.Rows(0)
            ' Every column below is written from value, so a field the caller left unset replaces
            ' the stored value. The only exception is BackColor.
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
            ' An empty colour leaves the stored BackColor unchanged. ToHtml drops alpha and writes
            ' a named colour by name, so Color.FromArgb(255, 0, 0) is stored as "#FF0000" and
            ' Color.Red as "Red".
            If value.BackColor <> Drawing.Color.Empty Then
                row("BackColor") = Drawing.ColorTranslator.ToHtml(value.BackColor)
            End If
            row("Version") = value.Version
            row("ScreenWidth") = value.ScreenWidth
            row("ScreenHeight") = value.ScreenHeight

            ' Only the modified row produces a generated UPDATE. Fill and Update open and close
            ' the connection themselves when it starts closed.
            dataadapter.Update(table)

            cmd.Connection.Close()
            cmd.Connection.Dispose()

            ' The flag is set only after Update succeeded, so a failed save leaves it unchanged.
            _ReloadTblPlayers = True

            ' Runs after the save, so whatever it reads from the database already includes this
            ' edit.
            CalculateThumbnailNeeded(ConnectionID)

            ' Checken of de thumbnail moet worden verwijderd
            Select Case GetSetting(_SystemGuid, "FTP upload mode")
                Case CStr(FTPUploadPlayersMode.All)
                    DeleteThumbnailFile(ConnectionID, value)

                Case CStr(FTPUploadPlayersMode.UsePlayerSettings)
                    ' In this mode the new FTPUpload value decides. Turning upload off in this
                    ' edit therefore leaves the file in place.
                    If value.FTPUpload = True Then
                        DeleteThumbnailFile(ConnectionID, value)
                    End If
            End Select

            ' The notification carries the caller's object, including a RemoteFolder replaced
            ' above.
            _notify.PlayerEvent(Me, Notifications.EventAction.Changed, value)

            LogEvent("Player " & value.Name & " changed", EventLogEntryType.Information, False, Me)

        Catch ex As Exception

            LogEvent("EditPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)

        Finally

            ' Each Dispose has its own bare Try, so one failure neither skips the others nor
            ' replaces an exception from the main block.
            Try
                If Not table Is Nothing Then table.Dispose()
            Catch
            End Try
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch
            End Try
            Try
                If Not dataadapter Is Nothing Then dataadapter.Dispose()
            Catch
            End Try
            Try
                If Not cmdbuilder Is Nothing Then cmdbuilder.Dispose()
            Catch
            End Try

        End Try

    End Sub

    ''' <summary>
    ''' Writes only Version, ScreenWidth and ScreenHeight of one tblplayers row, taking each value
    ''' from Properties under the key shown. There is no logon check and no notification or log
    ''' entry, and any exception is swallowed, so a caller cannot tell whether the row was saved.
    ''' </summary>
    Private Sub EditPlayerProperties(ByVal PlayerID As Double, ByVal Properties As Hashtable)
        Dim cmd As OleDbCommand
        Dim dataadapter As OleDbDataAdapter
        Dim row As DataRow
        Dim table As DataTable
        Dim cmdbuilder As OleDbCommandBuilder

        Try

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT * FROM tblplayers WHERE ID=?"
            ' The single ? is matched by position, as in EditPlayer.
            cmd.Parameters.AddWithValue("@ID", PlayerID)
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            dataadapter = New OleDbDataAdapter(cmd)

            cmdbuilder = New OleDbCommandBuilder(dataadapter)
            cmdbuilder.QuotePrefix = "["
            cmdbuilder.QuoteSuffix = "]"

            table = New DataTable
            dataadapter.Fill(table)

            ' An unknown PlayerID returns no rows. Nothing is written and _ReloadTblPlayers is
            ' left as it was, without any error.
            If table.Rows.Count > 0 Then

                row = table.Rows(0)
                ' A missing key leaves its column unchanged. Example: a table holding only
                ' SCREENWIDTH = 1024 changes ScreenWidth, and Version and ScreenHeight keep their
                ' stored values.
                If Properties.Contains("VERSION") Then row("Version") = Properties("VERSION")
                If Properties.Contains("SCREENWIDTH") Then row("ScreenWidth") = Properties("SCREENWIDTH")
                If Properties.Contains("SCREENHEIGHT") Then row("ScreenHeight") = Properties("SCREENHEIGHT")

                dataadapter.Update(table)

                cmd.Connection.Close()
                cmd.Connection.Dispose()

                ' Set only when a row was actually updated.
                _ReloadTblPlayers = True

            End If

        Catch ex As Exception

        Finally

            Try
                If Not table Is Nothing Then table.Dispose()
            Catch
            End Try
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch
            End Try
            Try
                If Not dataadapter Is Nothing Then dataadapter.Dispose()
            Catch
            End Try
            Try
                If Not cmdbuilder Is Nothing Then cmdbuilder.Dispose()
            Catch
            End Try

        End Try

    End Sub

    ''' <summary>
    ''' First removes the player's assignments and group memberships, then deletes the tblplayers
    ''' row, sets the reload flag, handles the thumbnail file, notifies clients and logs. Each
    ''' dependent removal commits and notifies on its own. A failure part way through leaves the
    ''' earlier removals in place and the player row still present.
    ''' </summary>
    Public Sub DeletePlayer(ByVal ConnectionID As Guid, ByVal value As IServer.Player) Implements IServer.DeletePlayer

        Dim cmd As OleDbCommand
        Dim dataadapter As OleDbDataAdapter
        Dim row As DataRow
        Dim table As DataTable
        Dim cmdbuilder As OleDbCommandBuilder

        Dim found As Boolean
        Dim i As Integer
        Dim existingPlayer As Player
        Dim playerList As Collection

        Try

            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            found = False
            ' The player must be present in this list, found by DBID. The name in value is used
            ' only for matching dependents and for messages.
            playerList = Players(ConnectionID)
            For i = 1 To playerList.Count
                existingPlayer = CType(playerList(i), Player)
                If existingPlayer.DBID = value.DBID Then
                    found = True
                    Exit For
                End If
            Next

            If found = False Then
                Throw New Exception("Player " & value.Name & " does not exist.")
            End If

            ' Remove assignments for this Player
            Dim playerAssignments As Collection
            Dim playerAssignment As Assignment

            ' The returned assignments are filtered again below by player name before any is
            ' deleted.
            playerAssignments = Assignments(ConnectionID, value.DBID, False)

            For Each playerAssignment In playerAssignments
                ' Assignments are matched to the player by name, not by ID, so value.Name must
                ' equal the stored name exactly as the = operator compares it.
                If value.Name = playerAssignment.Player Then
                    DeleteAssignment(ConnectionID, playerAssignment)
                End If
            Next

            ' Remove group memberships for this Player
            Dim groupMemberships As Collection
            Dim groupMembership As GroupPlayer

            ' This overload returns memberships of every group, so the name test below selects
            ' those of this player across all groups. DeleteGroupPlayer then resolves each group
            ' by name and rechecks the membership.
            groupMemberships = GroupPlayers(ConnectionID)

            For Each groupMembership In groupMemberships
                If value.Name = groupMembership.Player Then
                    DeleteGroupPlayer(ConnectionID, groupMembership)
                End If
            Next

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT * FROM tblplayers WHERE ID=?"
            ' Matched to the single ? by position.
            cmd.Parameters.AddWithValue("@ID", value.DBID)
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            dataadapter = New OleDbDataAdapter(cmd)

            cmdbuilder = New OleDbCommandBuilder(dataadapter)
            cmdbuilder.QuotePrefix = "["
            cmdbuilder.QuoteSuffix = "]"

            table = New DataTable
            dataadapter.Fill(table)

            ' Throws when the row is already gone. Assignments and memberships removed above stay
            ' removed.
            row = table.Rows(0)
            ' Delete only marks the row. The generated DELETE runs in Update below.
            row.Delete()

            dataadapter.Update(table)

            cmd.Connection.Close()
            cmd.Connection.Dispose()

            ' Set only after the row delete committed.
            _ReloadTblPlayers = True

            CalculateThumbnailNeeded(ConnectionID)

            ' Checken of de thumbnail moet worden verwijderd
            Select Case GetSetting(_SystemGuid, "FTP upload mode")
                ' Same setting test as in EditPlayer. CStr gives the enum's number as text, and
                ' any other value deletes nothing.
                Case CStr(FTPUploadPlayersMode.All)
                    DeleteThumbnailFile(ConnectionID, value)

                Case CStr(FTPUploadPlayersMode.UsePlayerSettings)
                    ' FTPUpload comes from the caller's object, not from the row just deleted.
                    If value.FTPUpload = True Then
                        DeleteThumbnailFile(ConnectionID, value)
                    End If
            End Select

            ' Sent after all dependent Deleted notifications from the loops above.
            _notify.PlayerEvent(Me, Notifications.EventAction.Deleted, value)

            LogEvent("Player " & value.Name & " deleted", EventLogEntryType.Information, False, Me)

        Catch ex As Exception

            LogEvent("DeletePlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)

        Finally

            Try
                If Not table Is Nothing Then table.Dispose()
            Catch
            End Try
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch
            End Try
            Try
                If Not dataadapter Is Nothing Then dataadapter.Dispose()
            Catch
            End Try
            Try
                If Not cmdbuilder Is Nothing Then cmdbuilder.Dispose()
            Catch
            End Try

        End Try

    End Sub

    ''' <summary>
    ''' Sends a reboot command to every connected player application whose name matches, compared
    ''' case-insensitively. Each match gets its own tRebootPlayer: an active connection is sent the
    ''' command on a new thread, and any other connection has it queued in its Notifications
    ''' collection. The method returns without waiting for any send, and throws only when nothing
    ''' matched.
    ''' </summary>
    Public Sub RebootPlayer(ByVal ConnectionID As Guid, ByVal name As String) Implements IServer.RebootPlayer

        Try

            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim enumerator As IEnumerator
            Dim ht As Hashtable

            Dim found As Boolean = False
            ' Hashtable.Clone makes a shallow copy. The loop enumerates the copy, so adding or
            ' removing entries in _playerapplications meanwhile cannot break the enumerator, while
            ' the ConnectionInfo objects are still the shared ones.
            ht = CType(_playerapplications.Clone, Hashtable)
            enumerator = ht.GetEnumerator

            ' The loop never exits early, so two connections with the same name both receive the
            ' command.
            Do While enumerator.MoveNext
                ' An exception for one entry is swallowed and the loop moves on. If it occurs
                ' before found is set, that entry is not counted as a match.
                Try
                    ' Current is a DictionaryEntry returned as Object, so .value is resolved
                    ' late-bound at run time.
                    Dim conninfo As ConnectionInfo = CType(enumerator.Current.value, ConnectionInfo)

                    If conninfo.Name.ToLower = name.ToLower Then
                        found = True
                        Dim rebootCommand As New tRebootPlayer
                        rebootCommand.Parent = Me
                        rebootCommand.conninfo = conninfo

                        If conninfo.ActiveConnection = True Then
                            ' The thread is neither joined nor checked, so an exception raised
                            ' inside Send never reaches this method or its caller.
                            Dim th As New Thread(AddressOf rebootCommand.Send)
                            th.Start()
                        Else
                            ' Queued rather than sent, yet still counted as found, so the caller
                            ' sees success and an information entry is logged.
                            conninfo.Notifications.Add(rebootCommand)
                        End If
                    End If

                Catch
                End Try
            Loop

            If found = False Then
                ' Thrown inside the outer Try, so the Catch below logs it as an error and rethrows
                ' it with the same message.
                Throw New Exception("Player " & name & " is not connected.")
            Else
                LogEvent("Player " & name & " reboot initiated", EventLogEntryType.Information, False, Me)
            End If

        Catch ex As Exception

            LogEvent("RebootPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Same dispatch as RebootPlayer, using tShutdownPlayer: every case-insensitive name match is
    ''' sent on its own thread if its connection is active, and queued otherwise.
    ''' </summary>
    Public Sub ShutdownPlayer(ByVal ConnectionID As Guid, ByVal name As String) Implements IServer.ShutdownPlayer

        Try

            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim enumerator As IEnumerator
            Dim ht As Hashtable

            Dim found As Boolean = False
            ' Enumerates a shallow copy, as in RebootPlayer.
            ht = CType(_playerapplications.Clone, Hashtable)
            enumerator = ht.GetEnumerator

            Do While enumerator.MoveNext
                Try
                    Dim conninfo As ConnectionInfo = CType(enumerator.Current.value, ConnectionInfo)

                    If conninfo.Name.ToLower = name.ToLower Then
                        found = True
                        Dim shutdownCommand As New tShutdownPlayer
                        shutdownCommand.Parent = Me
                        shutdownCommand.conninfo = conninfo

                        ' Queued commands still count as found, so success is reported before any
                        ' shutdown happens.
                        If conninfo.ActiveConnection = True Then
                            Dim th As New Thread(AddressOf shutdownCommand.Send)
                            th.Start()
                        Else
                            conninfo.Notifications.Add(shutdownCommand)
                        End If
                    End If

                Catch
                End Try
            Loop

            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            Else
                LogEvent("Player " & name & " shutdown initiated", EventLogEntryType.Information, False, Me)
            End If

        Catch ex As Exception

            LogEvent("ShutdownPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Same dispatch as RebootPlayer, using tLogoffPlayer for each matching connection.
    ''' </summary>
    Public Sub LogoffPlayer(ByVal ConnectionID As Guid, ByVal name As String) Implements IServer.LogoffPlayer

        Try

            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim enumerator As IEnumerator
            Dim ht As Hashtable

            Dim found As Boolean = False
            ' Enumerates a shallow copy, as in RebootPlayer.
            ht = CType(_playerapplications.Clone, Hashtable)
            enumerator = ht.GetEnumerator

            Do While enumerator.MoveNext
                Try
                    Dim conninfo As ConnectionInfo = CType(enumerator.Current.value, ConnectionInfo)

                    If conninfo.Name.ToLower = name.ToLower Then
                        found = True
                        Dim logoffCommand As New tLogoffPlayer
                        logoffCommand.Parent = Me
                        logoffCommand.conninfo = conninfo

                        If conninfo.ActiveConnection = True Then
                            Dim th As New Thread(AddressOf logoffCommand.Send)
                            th.Start()
                        Else
                            conninfo.Notifications.Add(logoffCommand)
                        End If
                    End If

                Catch
                End Try
            Loop

            ' Thrown only when no entry matched the name; queued matches count as found.
            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            Else
                LogEvent("Player " & name & " logoff initiated", EventLogEntryType.Information, False, Me)
            End If

        Catch ex As Exception

            LogEvent("LogoffPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Same dispatch as RebootPlayer, using tRestartPlayer for each matching connection.
    ''' </summary>
    Public Sub RestartPlayer(ByVal ConnectionID As Guid, ByVal name As String) Implements IServer.RestartPlayer

        Try

            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim enumerator As IEnumerator
            Dim ht As Hashtable

            Dim found As Boolean = False
            ' Enumerates a shallow copy, as in RebootPlayer.
            ht = CType(_playerapplications.Clone, Hashtable)
            enumerator = ht.GetEnumerator

            Do While enumerator.MoveNext
                Try
                    Dim conninfo As ConnectionInfo = CType(enumerator.Current.value, ConnectionInfo)

                    If conninfo.Name.ToLower = name.ToLower Then
                        found = True
                        Dim restartCommand As New tRestartPlayer
                        restartCommand.Parent = Me
                        restartCommand.conninfo = conninfo

                        ' Sent on a new thread that is never joined, so a failed send is not
                        ' reported here.
                        If conninfo.ActiveConnection = True Then
                            Dim th As New Thread(AddressOf restartCommand.Send)
                            th.Start()
                        Else
                            conninfo.Notifications.Add(restartCommand)
                        End If
                    End If

                Catch
                End Try
            Loop

            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            Else
                LogEvent("Player " & name & " restart initiated", EventLogEntryType.Information, False, Me)
            End If

        Catch ex As Exception

            LogEvent("RestartPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Same dispatch as RebootPlayer, using tStartViewer for each matching connection.
    ''' </summary>
    Public Sub StartViewer(ByVal ConnectionID As Guid, ByVal name As String) Implements IServer.StartViewer

        Try

            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim enumerator As IEnumerator
            Dim ht As Hashtable

            Dim found As Boolean = False
            ' Enumerates a shallow copy, as in RebootPlayer.
            ht = CType(_playerapplications.Clone, Hashtable)
            enumerator = ht.GetEnumerator

            Do While enumerator.MoveNext
                Try
                    Dim conninfo As ConnectionInfo = CType(enumerator.Current.value, ConnectionInfo)

                    If conninfo.Name.ToLower = name.ToLower Then
                        found = True
                        Dim startViewerCommand As New tStartViewer
                        startViewerCommand.Parent = Me
                        startViewerCommand.conninfo = conninfo

                        ' An active connection gets the command at once on its own thread;
                        ' otherwise it is queued in Notifications.
                        If conninfo.ActiveConnection = True Then
                            Dim th As New Thread(AddressOf startViewerCommand.Send)
                            th.Start()
                        Else
                            conninfo.Notifications.Add(startViewerCommand)
                        End If
                    End If

                Catch
                End Try
            Loop

            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            Else
                LogEvent("Player " & name & " start viewer initiated", EventLogEntryType.Information, False, Me)
            End If

        Catch ex As Exception

            LogEvent("StartViewer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Same dispatch as RebootPlayer, using tStopViewer for each matching connection.
    ''' </summary>
    Public Sub StopViewer(ByVal ConnectionID As Guid, ByVal name As String) Implements IServer.StopViewer

        Try

            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim enumerator As IEnumerator
            Dim ht As Hashtable

            Dim found As Boolean = False
            ' Enumerates a shallow copy, as in RebootPlayer.
            ht = CType(_playerapplications.Clone, Hashtable)
            enumerator = ht.GetEnumerator

            Do While enumerator.MoveNext
                Try
                    Dim conninfo As ConnectionInfo = CType(enumerator.Current.value, ConnectionInfo)

                    If conninfo.Name.ToLower = name.ToLower Then
                        found = True
                        Dim stopViewerCommand As New tStopViewer
                        stopViewerCommand.Parent = Me
                        stopViewerCommand.conninfo = conninfo

                        If conninfo.ActiveConnection = True Then
                            Dim th As New Thread(AddressOf stopViewerCommand.Send)
                            th.Start()
                        Else
                            conninfo.Notifications.Add(stopViewerCommand)
                        End If
                    End If

                Catch
                End Try
            Loop

            ' Thrown only when no entry matched the name, then logged and rethrown by the Catch
            ' below.
            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            Else
                LogEvent("Player " & name & " stop viewer initiated", EventLogEntryType.Information, False, Me)
            End If

        Catch ex As Exception

            LogEvent("StopViewer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Same dispatch as RebootPlayer, using tExitPlayer for each matching connection.
    ''' </summary>
    Public Sub ExitPlayer(ByVal ConnectionID As Guid, ByVal name As String) Implements IServer.ExitPlayer

        Try

            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim enumerator As IEnumerator
            Dim ht As Hashtable

            Dim found As Boolean = False
            ' Enumerates a shallow copy, as in RebootPlayer.
            ht = CType(_playerapplications.Clone, Hashtable)
            enumerator = ht.GetEnumerator

            Do While enumerator.MoveNext
                Try
                    Dim conninfo As ConnectionInfo = CType(enumerator.Current.value, ConnectionInfo)

                    If conninfo.Name.ToLower = name.ToLower Then
                        found = True
                        Dim exitCommand As New tExitPlayer
                        exitCommand.Parent = Me
                        exitCommand.conninfo = conninfo

                        ' Every matching connection is handled, since the loop does not stop at
                        ' the first match.
                        If conninfo.ActiveConnection = True Then
                            Dim th As New Thread(AddressOf exitCommand.Send)
                            th.Start()
                        Else
                            conninfo.Notifications.Add(exitCommand)
                        End If
                    End If

                Catch
                End Try
            Loop

            ' Thrown only when no entry matched; queued or threaded matches count as found.
            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            Else
                LogEvent("Player " & name & " exit initiated", EventLogEntryType.Information, False, Me)
            End If

        Catch ex As Exception

            LogEvent("ExitPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' Only the message reaches the caller. The original exception type and stack trace are
            ' dropped, as in every method above.
            Throw New Exception(ex.Message)

        End Try

    End Sub

#End Region

End Class
#End If
