' Keeps the server's assignment lists, timed housekeeping and settings in step with the database
' and with connected clients. SaveAssignments turns a client's full list into deletes, edits and
' inserts against the stored list. Three timer handlers remove stale connections and old
' thumbnails, send the current time to players around each hour, and run archiving once a day;
' each handler restarts its own timer in Finally. All settings go through the local GetSetting and
' SaveSetting pair, which share the lazily filled _settingsCache: reads fill it from tblsettings,
' and each real change drops it so the next read reloads it.
Imports System.IO
Imports System.Data.OleDb
Imports System.Threading

Partial Public Class Server
Inherits MarshalByRefObject
Implements IServer

#Region "Assignments"
    ' Assignments
    Public Sub SaveAssignments(ByVal ConnectionID As System.Guid, ByVal groupid As Double, ByVal playerid As Double, ByVal value As Collection) Implements IServer.SaveAssignments
        ' Treats value as the complete wanted list for one group, or for one player when groupid
        ' is 0, and makes the database match it. Stored entries whose DBID is missing from value
        ' are deleted first. The rest are then paired with value by position, so value is expected
        ' in the same order as the stored list, and any extra entries in value are inserted.
        Try
            Dim assignment As Assignment
            Dim assignments As Collection
            Dim i As Integer
            Dim j As Integer
            Dim ii As Double
            Dim tmp As Assignment
            Dim ok As Boolean
            Dim save As Boolean

            ' Only exactly 0 selects the player's list; any other groupid, even a fractional one,
            ' selects the group's list.
            If groupid <> 0# Then
                assignments = Me.Assignments(ConnectionID, groupid)
            Else
                assignments = Me.Assignments(ConnectionID, playerid, False)
            End If

            ' Delete assignments
            For i = assignments.Count To 1 Step -1
                ' Walking backwards keeps lower indexes valid after Remove(i). Example: stored
                ' DBIDs 5, 7, 9 and value DBIDs 7, 9 plus a new entry; 5 has no match, so it is
                ' deleted and removed, leaving 7 and 9 at positions 1 and 2.
                assignment = assignments.Item(i)
                ok = False
                For j = 1 To value.Count
                    tmp = value.Item(j)
                    If assignment.DBID = tmp.DBID Then
                        ok = True
                        Exit For
                    End If
                Next j
                ' The inner search is linear, so this pass makes up to stored count times value
                ' count comparisons.
                If ok = False Then
                    Me.DeleteAssignment(ConnectionID, assignment)
                    assignments.Remove(i)
                End If
            Next i

            ' Add and Edit
            For ii = 1 To value.Count
                ' save records whether any field differs, and only existing entries use it; a new
                ' Assignment is always added. Continuing the example, positions 1 and 2 pair 7
                ' with 7 and 9 with 9 and are edited only if a field changed, while position 3
                ' becomes a new Assignment.
                save = False
                If ii <= assignments.Count Then
                    assignment = assignments.Item(ii)
                    tmp = value.Item(ii)
                Else
                    ' DBID is not among the fields copied below, so the new object keeps its own
                    ' default DBID when it reaches AddAssignment.
                    assignment = New Assignment
                    tmp = value.Item(ii)
                End If
                If assignment.Group <> tmp.Group Then
                    assignment.Group = tmp.Group
                    save = True
                End If
                If assignment.Player <> tmp.Player Then
                    assignment.Player = tmp.Player
                    save = True
                End If
                If assignment.Playlist <> tmp.Playlist Then
                    assignment.Playlist = tmp.Playlist
                    save = True
                End If
                If assignment.Ticker <> tmp.Ticker Then
                    assignment.Ticker = tmp.Ticker
                    save = True
                End If
                If assignment.Type <> tmp.Type Then
                    assignment.Type = tmp.Type
                    save = True
                End If
                If assignment.Priority <> tmp.Priority Then
                    assignment.Priority = tmp.Priority
                    save = True
                End If
                If assignment.DateFrom <> tmp.DateFrom Then
                    assignment.DateFrom = tmp.DateFrom
                    save = True
                End If
                If assignment.DateTo <> tmp.DateTo Then
                    assignment.DateTo = tmp.DateTo
                    save = True
                End If
                If assignment.TimeFrom <> tmp.TimeFrom Then
                    assignment.TimeFrom = tmp.TimeFrom
                    save = True
                End If
                If assignment.TimeTo <> tmp.TimeTo Then
                    assignment.TimeTo = tmp.TimeTo
                    save = True
                End If
                If assignment.Mondays <> tmp.Mondays Then
                    assignment.Mondays = tmp.Mondays
                    save = True
                End If
                If assignment.Tuesdays <> tmp.Tuesdays Then
                    assignment.Tuesdays = tmp.Tuesdays
                    save = True
                End If
                If assignment.Wednesdays <> tmp.Wednesdays Then
                    assignment.Wednesdays = tmp.Wednesdays
                    save = True
                End If
                If assignment.Thursdays <> tmp.Thursdays Then
                    assignment.Thursdays = tmp.Thursdays
                    save = True
                End If
                If assignment.Fridays <> tmp.Fridays Then
                    assignment.Fridays = tmp.Fridays
                    save = True
                End If
                If assignment.Saturdays <> tmp.Saturdays Then
                    assignment.Saturdays = tmp.Saturdays
                    save = True
                End If
                If assignment.Sundays <> tmp.Sundays Then
                    assignment.Sundays = tmp.Sundays
                    save = True
                End If
                If assignment.TVMode <> tmp.TVMode Then
                    assignment.TVMode = tmp.TVMode
                    save = True
                End If
                If assignment.TVLeft <> tmp.TVLeft Then
                    assignment.TVLeft = tmp.TVLeft
                    save = True
                End If
                If assignment.TVTop <> tmp.TVTop Then
                    assignment.TVTop = tmp.TVTop
                    save = True
                End If
                If assignment.TVWidth <> tmp.TVWidth Then
                    assignment.TVWidth = tmp.TVWidth
                    save = True
                End If
                If assignment.TVHeight <> tmp.TVHeight Then
                    assignment.TVHeight = tmp.TVHeight
                    save = True
                End If
                If assignment.TVChannel <> tmp.TVChannel Then
                    assignment.TVChannel = tmp.TVChannel
                    save = True
                End If
                If assignment.MMSMode <> tmp.MMSMode Then
                    assignment.MMSMode = tmp.MMSMode
                    save = True
                End If
                If assignment.MMSLeft <> tmp.MMSLeft Then
                    assignment.MMSLeft = tmp.MMSLeft
                    save = True
                End If
                If assignment.MMSTop <> tmp.MMSTop Then
                    assignment.MMSTop = tmp.MMSTop
                    save = True
                End If
                If assignment.MMSWidth <> tmp.MMSWidth Then
                    assignment.MMSWidth = tmp.MMSWidth
                    save = True
                End If
                If assignment.MMSHeight <> tmp.MMSHeight Then
                    assignment.MMSHeight = tmp.MMSHeight
                    save = True
                End If
                If assignment.MMSChannel <> tmp.MMSChannel Then
                    assignment.MMSChannel = tmp.MMSChannel
                    save = True
                End If

                ' This loop never changes assignments.Count, so the same test as above chooses
                ' between edit and add.
                If ii <= assignments.Count Then
                    If save = True Then
                        Me.EditAssignment(ConnectionID, assignment)
                    End If
                Else
                    Me.AddAssignment(ConnectionID, assignment)
                End If
            Next ii

            ' Deletes stored entries past the length of value; this runs only when more stored
            ' entries survived the first pass than value holds.
            For ii = value.Count + 1 To assignments.Count
                Me.DeleteAssignment(ConnectionID, assignments.Item(ii))
            Next ii

        Catch ex As Exception
            ' The error is logged, then only its message is passed to the caller in a new
            ' Exception.
            LogEvent("SaveAssignments: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub
#End Region

#Region "Timer Functions"
    ' Timer Functions
    Private Sub _tmrConnections_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrConnections.Elapsed
        ' Holds _alivetimestamps for the whole sweep so heartbeats cannot change it meanwhile. A
        ' clone is enumerated while entries are removed from the original, because removing from a
        ' Hashtable during its own enumeration makes MoveNext throw.
        Try
            ' Check for old connections and remove them
            SyncLock _alivetimestamps
                Dim alivecopy As Hashtable
                alivecopy = _alivetimestamps.Clone
                Dim ii As IEnumerator
                Dim d As Date
                If alivecopy.Count > 0 Then
                    Dim alivenow As Date = DateTime.UtcNow
                    ii = alivecopy.GetEnumerator
                    Do While ii.MoveNext
                        ' A failure on one entry is swallowed so the rest of the sweep still runs.
                        Try
                            d = ii.Current.value
                            ' A connection counts as dead once its last alive time is older than
                            ' the Player Dead setting plus one timer interval plus 5 seconds.
                            ' Example: Player Dead 60 and an interval of 30000 ms give 95 seconds,
                            ' so a timestamp from 100 seconds ago is dropped. The setting is read
                            ' again for each entry, from the cache.
                            Dim seconds As Double = GetSetting("*", "Player Dead")
                            If d.AddSeconds(seconds + (_tmrConnections.Interval / 1000) + 5) < alivenow Then
                                _alivetimestamps.Remove(ii.Current.key)

                                ' The same key is removed from whichever of the scheduler, player
                                ' and SDK tables holds it, each under its own lock nested inside
                                ' the _alivetimestamps lock.
                                SyncLock _schedulerapplications
                                    If _schedulerapplications.Contains(ii.Current.key) = True Then
                                        Dim cinfo As ConnectionInfo = _schedulerapplications(ii.Current.key)
                                        _schedulerapplications.Remove(ii.Current.key)
                                        LogEvent("Scheduler " & cinfo.Name & " removed from list due to inactivity.", EventLogEntryType.Information, False, Nothing)
                                    End If
                                End SyncLock

                                SyncLock _playerapplications
                                    If _playerapplications.Contains(ii.Current.key) = True Then
                                        Dim cinfo As ConnectionInfo = _playerapplications(ii.Current.key)
                                        _playerapplications.Remove(ii.Current.key)
                                        ' Alive times are compared against UtcNow, so the message
                                        ' converts the last one to local time.
                                        LogEvent("Player " & cinfo.Name & " removed from list due to inactivity. Last alive signal: " & d.ToLocalTime.ToString & ". ", EventLogEntryType.Information, True, Me)
                                    End If
                                End SyncLock

                                SyncLock _sdkapplications
                                    If _sdkapplications.Contains(ii.Current.key) = True Then
                                        Dim cinfo As ConnectionInfo = _sdkapplications(ii.Current.key)
                                        _sdkapplications.Remove(ii.Current.key)
                                        LogEvent("SDK " & cinfo.Name & " removed from list due to inactivity.", EventLogEntryType.Information, False, Nothing)
                                    End If
                                End SyncLock

                            End If
                        Catch
                        End Try
                    Loop
                End If

                ' Delete old thumbnail images
                Dim s As String
                ' Thumbnail cleanup shares this timer and this lock; the folder sits under the
                ' temp directory, below the program company and name constants.
                s = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & ccProgramCompany & "\" & ccProgramName & "\Thumbnails"
                If Directory.Exists(s) Then
                    CheckForThumbnailDeletes(_SystemGuid, s, 60)
                End If
            End SyncLock
        Catch ex As Exception
            LogDebug("Connections timer error: " & ex.Message)
        Finally
            ' Restarting in Finally keeps the sweep running after any error.
            _tmrConnections.Start()
        End Try
    End Sub

    ' Broadcast current time
    Private Sub _tmrCurrentTime_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrCurrentTime.Elapsed
        ' Sends the current time to each registered player except one whose name matches this
        ' machine, ignoring case, then schedules the next run just after the top of an hour.
        Dim ii As IEnumerator
        Dim cinfo As ConnectionInfo
        Dim alivecopy As Hashtable

        Try
            Try
                ' The clone is taken without locking _playerapplications, and the loop enumerates
                ' that snapshot rather than the live table.
                alivecopy = _playerapplications.Clone
                If alivecopy.Count > 0 Then
                    LogDebug("Broadcasting current time to players")

                    ii = alivecopy.GetEnumerator
                    Do While ii.MoveNext
                        cinfo = ii.Current.value
                        ' A failure for one player is logged and the broadcast moves on to the
                        ' next player.
                        Try
                            ' Send message
                            If cinfo.Name.ToLower <> My.Computer.Name.ToLower Then
                                LogDebug("Broadcasting current time to player " & cinfo.Name)
                                SendCurrentTime(cinfo.Name)
                            End If
                        Catch ex As Exception
                            LogEvent("Broadcasting current time to player " & cinfo.Name & " failed. " & ex.Message, EventLogEntryType.Error, False, Me)
                        End Try
                    Loop
                    LogDebug("Broadcast done")
                End If
            Catch ex As Exception
                ' Rewrapping passes only the message to the outer handler, which logs it.
                Throw New Exception(ex.Message)
            End Try
        Catch ex As Exception
            LogEvent("Timer broadcast error: " & ex.Message, EventLogEntryType.Error, False, Me)
        Finally
            ' start timer after a delay so it doesn't run immediately. Added 5 minutes.
            Thread.Sleep(300000)

            ' The thread first sleeps 300000 ms, five minutes, then the interval is set so the
            ' timer fires one second after the next full hour, ignoring milliseconds. Example: at
            ' 14:23:10 after the sleep, the interval is (60 - 23) * 60000 - 10 * 1000 + 1000 =
            ' 2211000 ms, 36 minutes 51 seconds, which reaches 15:00:01.
            Dim timeNow As Date = Now

            'next execution should be at the start of the next hour.
            _tmrCurrentTime.Interval = (1000 * (60 - timeNow.Minute) * 60) - (1000 * timeNow.Second) + 1000

            'Start the timer
            _tmrCurrentTime.Start()
        End Try
    End Sub

    ' Archive
    Private Sub _tmrArchive_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrArchive.Elapsed
        ' Archives at most once per tick, and only once NextArchive has passed. The next date is
        ' one day after the previous NextArchive, not after now, so after a gap of several days
        ' the following ticks catch up one day at a time.
        Dim nextdate As Date
        Try
            If NextArchive < Now Then
                ' Calculate Next
                nextdate = NextArchive.AddDays(1)
                ' Archive
                Try
                    ' Action "1" deletes and "2" moves assignments older than Archive Value days,
                    ' and only when that value is numeric. The permanent delete step then calls
                    ' DeleteArchivedDate repeatedly until it returns 0. Usage data is pruned only
                    ' when Usage Permanent Delete is positive.
                    Dim ArchiveAction As String = GetSetting(ModServer._SystemGuid, "Archive Action")
                    Dim ArchiveValue As String = GetSetting(ModServer._SystemGuid, "Archive Value")
                    Dim ArchiveDays As String = GetSetting(ModServer._SystemGuid, "Archive Permanent Delete")
                    Dim UsageDays As String = GetSetting(ModServer._SystemGuid, "Usage Permanent Delete")

                    If ArchiveAction IsNot Nothing AndAlso (ArchiveAction = "1" Or ArchiveAction = "2") Then
                        If ArchiveValue IsNot Nothing AndAlso IsNumeric(ArchiveValue) Then
                            LogEvent("Archiving old information", EventLogEntryType.Information, False, Me)
                            Select Case ArchiveAction
                                Case "1"
                                    ' Delete Old Assignments
                                    ArchiveDeleteData(CDbl(ArchiveValue))

                                Case "2"
                                    ' Move old assignments
                                    ArchiveMoveData(CDbl(ArchiveValue))

                            End Select
                            LogEvent("Archive done", EventLogEntryType.Information, False, Me)
                        End If
                    End If

                    ' Remove really deleted objects
                    Do While DeleteArchivedDate(CDbl(ArchiveDays)) <> 0
                    Loop
                    If CDbl(UsageDays) > 0 Then
                        DeleteUsageDate(CDbl(UsageDays))
                    End If

                Catch ex As Exception
                    ' Rethrowing skips the NextArchive update below, so a failed run is tried
                    ' again on the next tick.
                    Throw New Exception(ex.Message)
                End Try

                ' Save
                NextArchive = nextdate
            End If
        Catch ex As Exception
            LogEvent("Timer archive error: " & ex.Message, EventLogEntryType.Error, False, Me)
        Finally
            ' Restarting in Finally keeps the daily check alive after errors.
            _tmrArchive.Start()
        End Try
    End Sub

#End Region

#Region "Setting Functions"
    ' Settings
    Public Function GetSetting(ByVal ConnectionID As System.Guid, ByVal Name As String) As String Implements IServer.GetSetting
        ' Refuses a ConnectionID that is not logged on, then reads through the local version with
        ' site "*".
        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Return GetSetting("*", Name)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Applies the same logon check as GetSetting; the write goes through the local SaveSetting,
    ''' which also refreshes the cache and notifies listeners.
    ''' </summary>
    Private Sub SaveSetting(ByVal ConnectionID As System.Guid, ByVal Name As String, ByVal Value As String) Implements IServer.SaveSetting
        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            SaveSetting("*", Name, Value)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub
    ' Local Only
    Private Function GetSetting(ByVal Site As String, ByVal Name As String) As String
        ' Returns Nothing when no database is configured, when the name is empty or when the name
        ' is not in tblsettings; the Site argument plays no part in the lookup.
        Try
            Dim table As DataTable
            Dim row As DataRow

            If _DatabaseConnstr = "" Then
                Return Nothing
            End If

            If Name Is Nothing OrElse Name.Length = 0 Then
                Return Nothing
            End If

            ' Load all settings in hashtable if not already loaded. The list is filled before it
            ' is shared, and read through its own reference, so another thread never sees it half
            ' filled and a save that drops the cache meanwhile does not take it from this reader.
            Dim settings As SortedList = _settingsCache
            ' Two callers that find the cache empty at the same time each build and publish their
            ' own list, and the last one published stays.
            If settings Is Nothing Then
                settings = New SortedList
                SyncLock settings
                    ' Rows come ordered by name and only the first row for each name is kept;
                    ' appending "" turns a null Value into an empty string.
                    table = Database.GetDataText(_DatabaseConnstr, "tblsettings", "select * from tblsettings order by name")
                    For Each row In table.Rows
                        If settings.Contains(row("Name")) = False Then
                            settings.Add(row("Name"), row("Value") & "")
                        End If
                    Next
                    table.Dispose()
                End SyncLock
                _settingsCache = settings
            End If

            ' Retrieve specific setting
            If settings Is Nothing Then
                GetSetting = Nothing
            ElseIf settings.Contains(Name) = False Then
                GetSetting = Nothing
            Else
                GetSetting = settings.Item(Name)
            End If

        Catch ex As Exception
            LogEvent("GetSetting: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Writes one setting: inserts a row when the name is new, and updates it only when the stored
    ''' text differs. When the value is unchanged, nothing is written, no event is raised and the
    ''' cache is kept.
    ''' </summary>
    Private Sub SaveSetting(ByVal Site As String, ByVal Name As String, ByVal Value As String)
        Dim cb As OleDbCommandBuilder
        Dim cm As OleDbCommand
        Dim da As OleDbDataAdapter
        Dim row As DataRow
        Dim table As DataTable
        Dim found As Boolean

        Try
            If Name Is Nothing OrElse Name.Length = 0 Then
                Exit Sub
            End If

            ' Retrieve current values
            cm = New OleDbCommand
            ' OleDb binds the ? placeholder by position, so the parameter name plays no part in
            ' matching; the command builder builds the insert or update from this select.
            cm.CommandType = CommandType.Text
            cm.CommandText = "SELECT * FROM TblSettings WHERE Name=?"
            cm.Parameters.AddWithValue("@Name", Name)
            cm.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cm)
            cb = New OleDbCommandBuilder(da)
            ' Brackets make the generated statements quote column names such as Name and Value.
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            table = New DataTable
            da.Fill(table)

            If table.Rows.Count = 0 Then
                row = table.NewRow
                row.Item("Name") = Name & ""
                row.Item("Value") = Value & ""
                table.Rows.Add(row)
                found = True
            Else
                row = table.Rows.Item(0)
                If row.Item("Value") & "" <> Value & "" Then
                    row.Item("Value") = Value & ""
                    found = True
                End If
            End If

            If found = True Then
                ' Add/Update value in hashtable
                If _settingsCache Is Nothing = False Then
                    ' The cache is adjusted before the database update, but it is dropped right
                    ' after, so the next GetSetting reloads everything from tblsettings.
                    If _settingsCache.Contains(row("Name")) = False Then
                        _settingsCache.Add(row("Name"), row("Value") & "")
                    Else
                        _settingsCache.Item(Name) = Value
                    End If
                End If

                ' The adapter opens the connection as needed and sends either the new row or the
                ' changed one.
                da.Update(table)

                ' Listeners hear of the new value after it is stored, and only when something
                ' changed.
                modFunctions._notify.ServerSettingEvent(Me, Name, Value)

                ' Destroy hashtable, we only really destroy it if it has been filled already 
                ' otherwise every refresh first time will force a db lookup.
                If _settingsCache Is Nothing = False Then
                    SyncLock _settingsCache
                        _settingsCache = Nothing
                    End SyncLock
                End If
            End If

            cm.Connection.Close()
            cm.Connection.Dispose()

            ' Mapped drives are reloaded whenever this name is saved, even if its value did not
            ' change.
            If Name = "Mapped Network Drive Z" Then
                LoadMappedDrives()
            End If

        Catch ex As Exception
            LogEvent("SaveSetting: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                ' Each disposal has its own Try so a failure in one does not skip the others.
                If table Is Nothing = False Then
                    table.Dispose()
                End If
            Catch
            End Try
            Try
                If cm Is Nothing = False Then
                    ' The connection too, which the success path alone closed.
                    If cm.Connection Is Nothing = False Then cm.Connection.Dispose()
                    cm.Dispose()
                End If
            Catch
            End Try
            Try
                If da Is Nothing = False Then
                    da.Dispose()
                End If
            Catch
            End Try
            Try
                If cb Is Nothing = False Then
                    cb.Dispose()
                End If
            Catch
            End Try
        End Try
    End Sub

#End Region

#Region "Archive"
    ''' <summary>
    ''' Deletes each assignment whose DateTo is more than value days before today. Example: with
    ''' value 30, an assignment ending 31 days ago is deleted, while a DateTo of exactly today minus
    ''' 30 days is kept.
    ''' </summary>
    Private Sub ArchiveDeleteData(ByVal value As Double)
        Dim data As Collection
        Dim obj As Assignment

        Try
            data = Me.Assignments(_SystemGuid)
            For Each obj In data
                ' Runs under the system's own connection ID, over the full assignment list.
                If obj.DateTo < Today.AddDays(-value) Then
                    Me.DeleteAssignment(_SystemGuid, obj)
                End If
            Next

        Catch ex As Exception
            ' The rethrown message reaches the archive timer, which logs it again and leaves
            ' NextArchive unchanged.
            LogEvent("ArchiveDeleteData: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub
#End Region

End Class
