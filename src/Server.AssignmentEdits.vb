' Adds, edits and deletes schedule assignments in tblassignments for a logged-on connection, and
' turns ticker and playlist names into their table IDs. Each public method checks LoggedOn first.
' Add and edit then resolve the names carried in the assignment to IDs, and every write goes
' through an OleDbDataAdapter whose OleDbCommandBuilder generates the INSERT, UPDATE or DELETE.
' After the write, an AssignmentEvent is raised on _notify and a log entry is written. Edit and
' delete proceed only when the assignment's DBID appears in the Assignments collection for the
' same connection.
#Region "Imports"
Imports System.Data.OleDb
#End Region

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

#Region "Old API"

    ''' <summary>
    ''' Returns the ID of the named ticker. A missing name returns -1; an unknown name throws
    ''' instead.
    ''' </summary>
    Private Function GetTickerID(ByVal Name As String) As Double
        ' The locals start out Nothing, so the Finally block can test each one whichever step
        ' failed.
        Dim command As OleDbCommand
        Dim adapter As OleDbDataAdapter
        Dim Tickers As DataTable
        Try
            command = New OleDbCommand
            command.CommandType = CommandType.Text
            ' A Nothing or empty name returns before any query is built. The Finally block still
            ' runs and disposes only the command.
            If Name Is Nothing OrElse Name.Length = 0 Then
                Return -1
            End If
            ' The name passes through QuoteSafe before it is placed between the single quotes of
            ' the literal.
            command.CommandText = "SELECT ID FROM TblTickers WHERE Name='" & QuoteSafe(Name) & "'"
            command.Connection = New OleDbConnection(_DatabaseConnstr)
            adapter = New OleDbDataAdapter(command)
            Tickers = New DataTable
            ' Fill opens the closed connection itself and closes it again afterwards.
            adapter.Fill(Tickers)
            If Tickers.Rows.Count = 0 Then
                Throw New Exception("Ticker " & Name & " does not exist.")
            End If
            ' Only the first returned row is used, so if several tickers share a name, the first
            ' one wins. The cell converts to Double on return.
            Return Tickers.Rows(0).Item(0)
        Catch ex As Exception
            LogEvent("GetTickerID: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' Callers get a plain Exception that carries only the original message, not the
            ' original exception type.
            Throw New Exception(ex.Message)
        Finally
            ' Each disposal sits in its own Try, so a failure in one does not skip the others.
            ' Errors from disposal are dropped.
            Try
                If Not Tickers Is Nothing Then
                    Tickers.Dispose()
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
                If Not adapter Is Nothing Then
                    adapter.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Resolves a playlist name to its ID. Unlike GetTickerID there is no empty-name shortcut, so
    ''' every name goes to the query, and a name that matches no row throws "does not exist".
    ''' </summary>
    Private Function GetPlaylistID(ByVal Name As String) As Double
        Dim command As OleDbCommand
        Dim adapter As OleDbDataAdapter
        Dim Playlists As DataTable
        Try
            command = New OleDbCommand
            command.CommandType = CommandType.Text
            command.CommandText = "SELECT ID FROM TblPlaylists WHERE Name='" & QuoteSafe(Name) & "'"
            command.Connection = New OleDbConnection(_DatabaseConnstr)
            adapter = New OleDbDataAdapter(command)
            Playlists = New DataTable
            adapter.Fill(Playlists)
            If Playlists.Rows.Count = 0 Then
                Throw New Exception("Playlist " & Name & " does not exist.")
            End If
            ' As with tickers, the first matching row's ID is returned and converted to Double.
            Return Playlists.Rows(0).Item(0)
        Catch ex As Exception
            LogEvent("GetPlaylistID: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not Playlists Is Nothing Then
                    Playlists.Dispose()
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
                If Not adapter Is Nothing Then
                    adapter.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Function


    ''' <summary>
    ''' Inserts one assignment row, then reads the row back to learn its ID and stores it in
    ''' value.DBID before notifying. Name lookups happen before any write, so an unknown group,
    ''' player, ticker or playlist aborts the call with nothing inserted.
    ''' </summary>
    Public Sub AddAssignment(ByVal ConnectionID As Guid, ByVal value As IServer.Assignment) Implements IServer.AddAssignment
        Dim row As DataRow
        Dim builder As OleDbCommandBuilder
        Dim command As OleDbCommand
        Dim adapter As OleDbDataAdapter
        Dim table As DataTable
        Dim time As DateTime
        Try

            If Not Me.LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If

            ' Process data
            Dim GroupID As Double = GetGroupID(value.Group)
            ' A result of -1 from these lookups is what the row code below turns into a NULL
            ' column.
            Dim PlayerID As Double = GetPlayerID(value.Player)
            ' GetTickerID runs for every Type, so a non-empty but unknown Ticker name fails the
            ' whole call even when the assignment is a playlist.
            Dim TickerID As Double = GetTickerID(value.Ticker)
            ' PlaylistID keeps its default 0 unless Type is a video or audio playlist. The lookup
            ' query later treats that 0 as IS NULL.
            Dim PlaylistID As Double
            If value.Type = AssignmentType.VideoPlaylist Then
                PlaylistID = GetPlaylistID(value.Playlist)
            End If
            If value.Type = AssignmentType.AudioPlaylist Then
                PlaylistID = GetPlaylistID(value.Playlist)
            End If

            ' Add
            command = New OleDbCommand
            ' TableDirect with Fill loads every existing row. The builder needs this table schema
            ' to generate the INSERT.
            command.CommandType = CommandType.TableDirect
            command.CommandText = "tblassignments"
            command.Connection = New OleDbConnection(_DatabaseConnstr)
            adapter = New OleDbDataAdapter(command)
            builder = New OleDbCommandBuilder(adapter)
            ' With these quote characters, the generated INSERT wraps each column name in square
            ' brackets.
            builder.QuotePrefix = "["
            builder.QuoteSuffix = "]"
            table = New DataTable
            adapter.Fill(table)
            row = table.NewRow
            ' -1 means no group, so the column is written as DBNull rather than -1. The same
            ' applies to PlayerID below.
            If GroupID = -1 Then
                row("GroupID") = DBNull.Value
            Else
                row("GroupID") = GroupID
            End If
            If PlayerID = -1 Then
                row("PlayerID") = DBNull.Value
            Else
                row("PlayerID") = PlayerID
            End If
            row("Type") = value.Type
            ' PlaylistID and TickerID are set only for their matching Type and otherwise keep the
            ' new row's initial value.
            If value.Type = AssignmentType.VideoPlaylist Then
                row("PlaylistID") = PlaylistID
            End If
            If value.Type = AssignmentType.AudioPlaylist Then
                row("PlaylistID") = PlaylistID
            End If
            If value.Type = AssignmentType.Ticker Then
                row("TickerID") = TickerID
            End If
            row("Priority") = value.Priority
            row("DateFrom") = value.DateFrom
            row("DateTo") = value.DateTo
            ' Only the time of day is kept, laid onto DateTime.MinValue. For example, a TimeFrom
            ' of 8 hours, 30 minutes and 15 seconds is stored as 0001-01-01 08:30:15. Days and
            ' fractions of a second are dropped.
            time = DateTime.MinValue
            time = time.AddHours(value.TimeFrom.Hours)
            time = time.AddMinutes(value.TimeFrom.Minutes)
            time = time.AddSeconds(value.TimeFrom.Seconds)
            row("TimeFrom") = time
            time = DateTime.MinValue
            time = time.AddHours(value.TimeTo.Hours)
            time = time.AddMinutes(value.TimeTo.Minutes)
            time = time.AddSeconds(value.TimeTo.Seconds)
            row("TimeTo") = time
            row("Mondays") = value.Mondays
            row("Tuesdays") = value.Tuesdays
            row("Wednesdays") = value.Wednesdays
            row("Thursdays") = value.Thursdays
            row("Fridays") = value.Fridays
            row("Saturdays") = value.Saturdays
            row("Sundays") = value.Sundays
            row("TVMode") = value.TVMode
            row("TVLeft") = value.TVLeft
            row("TVTop") = value.TVTop
            row("TVWidth") = value.TVWidth
            row("TVHeight") = value.TVHeight
            row("TVChannel") = value.TVChannel
            row("MMSMode") = value.MMSMode
            row("MMSLeft") = value.MMSLeft
            row("MMSTop") = value.MMSTop
            row("MMSWidth") = value.MMSWidth
            row("MMSHeight") = value.MMSHeight
            ' Concatenating with "" turns a Nothing channel into an empty string, so the column
            ' never receives Nothing.
            row("MMSChannel") = value.MMSChannel & ""
            table.Rows.Add(row)
            ' Update sends an INSERT only for the single row in the Added state; the loaded rows
            ' are unchanged and produce no commands.
            adapter.Update(table)
            ' The command object is reused for the ID lookup below, and it gets a fresh connection
            ' there.
            command.Connection.Close()
            command.Connection.Dispose()

            ' Get DBID
            command.CommandType = CommandType.Text
            ' Builds a WHERE clause that matches every column just written, so the newly inserted
            ' row can be found and its ID read. Any identical row already in the table matches as
            ' well.
            Dim sql As String = ""
            If GroupID = -1 Then
                sql = sql & " GroupID IS NULL"
            Else
                sql = sql & " GroupID=" & GroupID
            End If
            If PlayerID = -1 Then
                sql = sql & " AND PlayerID IS NULL"
            Else
                sql = sql & " AND PlayerID=" & PlayerID
            End If
            ' For any Type but Ticker the column was left unset above, so it is matched as IS NULL.
            If value.Type <> AssignmentType.Ticker Then
                sql = sql & " AND TickerID IS NULL"
            Else
                sql = sql & " AND TickerID=" & TickerID
            End If
            ' 0 is the default from above for non-playlist types, and the column was left unset
            ' for them, so it is matched as NULL.
            If PlaylistID = 0 Then
                sql = sql & " AND PlaylistID IS NULL"
            Else
                sql = sql & " AND PlaylistID=" & PlaylistID
            End If
            sql = sql & " AND Type=" & value.Type
            sql = sql & " AND Priority=" & value.Priority
            ' The date literal is built month first, whatever the culture. For example, a DateFrom
            ' of 5 March 2021 becomes #03/05/2021#.
            Dim sqlDateFrom As String = Format(value.DateFrom, "MM") & "/" & Format(value.DateFrom, "dd") & "/" & Format(value.DateFrom, "yyyy")
            sql = sql & " AND DateFrom=#" & sqlDateFrom & "#"
            Dim sqlDateTo As String = Format(value.DateTo, "MM") & "/" & Format(value.DateTo, "dd") & "/" & Format(value.DateTo, "yyyy")
            sql = sql & " AND DateTo=#" & sqlDateTo & "#"
            ' This relies on the TimeSpan text form. For example, 8 h 30 min 15 s becomes
            ' #08:30:15#, which matches the time part stored above.
            sql = sql & " AND TimeFrom=#" & value.TimeFrom.ToString & "#"
            sql = sql & " AND TimeTo=#" & value.TimeTo.ToString & "#"
            ' Each true day flag is matched as -1 and each false one as 0.
            If value.Mondays = True Then sql = sql & " AND Mondays=-1" Else sql = sql & " AND Mondays=0"
            If value.Tuesdays = True Then sql = sql & " AND Tuesdays=-1" Else sql = sql & " AND Tuesdays=0"
            If value.Wednesdays = True Then sql = sql & " AND Wednesdays=-1" Else sql = sql & " AND Wednesdays=0"
            If value.Thursdays = True Then sql = sql & " AND Thursdays=-1" Else sql = sql & " AND Thursdays=0"
            If value.Fridays = True Then sql = sql & " AND Fridays=-1" Else sql = sql & " AND Fridays=0"
            If value.Saturdays = True Then sql = sql & " AND Saturdays=-1" Else sql = sql & " AND Saturdays=0"
            If value.Sundays = True Then sql = sql & " AND Sundays=-1" Else sql = sql & " AND Sundays=0"
            sql = sql & " AND TVMode=" & value.TVMode
            sql = sql & " AND TVLeft=" & value.TVLeft
            sql = sql & " AND TVTop=" & value.TVTop
            sql = sql & " AND TVWidth=" & value.TVWidth
            sql = sql & " AND TVHeight=" & value.TVHeight
            sql = sql & " AND TVChannel=" & value.TVChannel
            sql = sql & " AND MMSMode=" & value.MMSMode
            sql = sql & " AND MMSLeft=" & value.MMSLeft
            sql = sql & " AND MMSTop=" & value.MMSTop
            sql = sql & " AND MMSWidth=" & value.MMSWidth
            sql = sql & " AND MMSHeight=" & value.MMSHeight
            ' MMSChannel is the only value bound as a parameter. OleDb binds "?" markers by
            ' position, so the name given to AddWithValue plays no part in matching.
            sql = sql & " AND MMSChannel=?"
            ' Sorting by id descending makes the first row the most recent match if several rows
            ' carry identical values.
            sql = sql & " ORDER BY id DESC"
            command.CommandText = "SELECT * FROM tblassignments WHERE " & sql
            command.Parameters.AddWithValue("MMSChannel", value.MMSChannel & "")
            command.Connection = New OleDbConnection(_DatabaseConnstr)
            adapter = New OleDbDataAdapter(command)
            table = New DataTable
            adapter.Fill(table)
            ' When nothing matches, DBID keeps whatever value the caller sent, and that value is
            ' what the notification carries.
            If table.Rows.Count > 0 Then
                value.DBID = table.Rows(0)("ID")
            End If
            command.Connection.Close()
            command.Connection.Dispose()

            ' Notify
            _notify.AssignmentEvent(Me, Notifications.EventAction.Added, value)

            ' The log line names value.Playlist whatever the Type. The group is preferred over the
            ' player, and nothing is logged when both are -1.
            If GroupID <> -1 Then
                LogEvent("Assigment " & value.Playlist & " added to group " & value.Group, EventLogEntryType.Information, False, Me)
            ElseIf PlayerID <> -1 Then
                LogEvent("Assigment " & value.Playlist & " added to player " & value.Player, EventLogEntryType.Information, False, Me)
            End If

        Catch ex As Exception
            ' The error is logged with the method name as prefix, then rethrown as a plain
            ' Exception with the same message.
            LogEvent("AddAssignment: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            ' table, command and adapter hold the objects from the DBID lookup at this point, so
            ' those are what get disposed here.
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
                If Not adapter Is Nothing Then
                    adapter.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not builder Is Nothing Then
                    builder.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites every column of the row with ID value.DBID from the fields of value, after the
    ''' same name lookups as AddAssignment. It then raises a Changed notification and logs the
    ''' change.
    ''' </summary>
    Public Sub EditAssignment(ByVal ConnectionID As Guid, ByVal value As IServer.Assignment) Implements IServer.EditAssignment
        Dim row As DataRow
        Dim builder As OleDbCommandBuilder
        Dim command As OleDbCommand
        Dim adapter As OleDbDataAdapter
        Dim table As DataTable
        Dim time As DateTime
        Try
            If Not LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If

            ' Process data
            Dim GroupID As Double = GetGroupID(value.Group)
            Dim PlayerID As Double = GetPlayerID(value.Player)
            Dim TickerID As Double = GetTickerID(value.Ticker)
            Dim PlaylistID As Double
            If value.Type = AssignmentType.VideoPlaylist Then
                PlaylistID = GetPlaylistID(value.Playlist)
            End If
            If value.Type = AssignmentType.AudioPlaylist Then
                PlaylistID = GetPlaylistID(value.Playlist)
            End If

            ' Verify existence
            Dim IsNew As Boolean = False
            ' Assignments returns a 1-based VB Collection, which is why the loop runs from 1 to
            ' Count.
            Dim Assignments As Collection = Me.Assignments(ConnectionID)
            For i As Integer = 1 To Assignments.Count
                Dim ca As Assignment = Assignments(i)
                If ca.DBID = value.DBID Then
                    ' IsNew becomes True when the DBID is found, and only then does the edit go
                    ' ahead.
                    IsNew = True
                    Exit For
                End If
            Next
            If Not IsNew Then
                Throw New Exception("Assignment " & value.DBID & " does not exist.")
            End If

            ' Edit
            command = New OleDbCommand
            command.CommandType = CommandType.Text
            ' DBID is concatenated into the SQL as a number. The builder derives its UPDATE from
            ' this single-table SELECT.
            command.CommandText = "SELECT * FROM tblassignments WHERE ID=" & value.DBID
            command.Connection = New OleDbConnection(_DatabaseConnstr)
            adapter = New OleDbDataAdapter(command)
            builder = New OleDbCommandBuilder(adapter)
            builder.QuotePrefix = "["
            builder.QuoteSuffix = "]"
            table = New DataTable
            adapter.Fill(table)
            ' If no row has this ID, Rows(0) throws, and the catch below logs and rethrows it.
            row = table.Rows(0)
            If GroupID = -1 Then
                row("GroupID") = DBNull.Value
            Else
                row("GroupID") = GroupID
            End If
            If PlayerID = -1 Then
                row("PlayerID") = DBNull.Value
            Else
                row("PlayerID") = PlayerID
            End If
            ' As in AddAssignment, PlaylistID is kept only for a video or audio playlist and TickerID
            ' only for a ticker; otherwise the column is NULL.
            If value.Type = AssignmentType.VideoPlaylist Or value.Type = AssignmentType.AudioPlaylist Then row("PlaylistID") = PlaylistID Else row("PlaylistID") = DBNull.Value
            If value.Type = AssignmentType.Ticker Then row("TickerID") = TickerID Else row("TickerID") = DBNull.Value
            row("Type") = value.Type
            row("Priority") = value.Priority
            row("DateFrom") = value.DateFrom
            row("DateTo") = value.DateTo
            time = DateTime.MinValue
            time = time.AddHours(value.TimeFrom.Hours)
            time = time.AddMinutes(value.TimeFrom.Minutes)
            time = time.AddSeconds(value.TimeFrom.Seconds)
            row("TimeFrom") = time
            time = DateTime.MinValue
            time = time.AddHours(value.TimeTo.Hours)
            time = time.AddMinutes(value.TimeTo.Minutes)
            time = time.AddSeconds(value.TimeTo.Seconds)
            row("TimeTo") = time
            row("Mondays") = value.Mondays
            row("Tuesdays") = value.Tuesdays
            row("Wednesdays") = value.Wednesdays
            row("Thursdays") = value.Thursdays
            row("Fridays") = value.Fridays
            row("Saturdays") = value.Saturdays
            row("Sundays") = value.Sundays
            row("TVMode") = value.TVMode
            row("TVLeft") = value.TVLeft
            row("TVTop") = value.TVTop
            row("TVWidth") = value.TVWidth
            ' The spelling "Tvheight" still resolves, because a DataRow looks a column up by name
            ' and falls back to a case-insensitive match. "MMSheight" below works the same way.
            row("Tvheight") = value.TVHeight
            row("TVChannel") = value.TVChannel
            row("MMSMode") = value.MMSMode
            row("MMSLeft") = value.MMSLeft
            row("MMSTop") = value.MMSTop
            row("MMSWidth") = value.MMSWidth
            row("MMSheight") = value.MMSHeight
            row("MMSChannel") = value.MMSChannel & ""
            ' Update sends an UPDATE for the one modified row, using the builder's generated
            ' command.
            adapter.Update(table)
            command.Connection.Close()
            command.Connection.Dispose()

            ' Notify
            _notify.AssignmentEvent(Me, Notifications.EventAction.Changed, value)

            ' Log event
            LogEvent("Assignment " & value.DBID & " changed", EventLogEntryType.Information, False, Me)

        Catch ex As Exception
            LogEvent("EditAssignment: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' As in the other methods, only the message survives the rethrow.
            Throw New Exception(ex.Message)
        Finally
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
                If Not adapter Is Nothing Then
                    adapter.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not builder Is Nothing Then
                    builder.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Removes the row with ID value.DBID once that ID is confirmed among the connection's
    ''' assignments, then raises a Deleted notification and logs the deletion. Only DBID is read
    ''' from value.
    ''' </summary>
    Public Sub DeleteAssignment(ByVal ConnectionID As Guid, ByVal value As IServer.Assignment) Implements IServer.DeleteAssignment
        Dim row As DataRow
        Dim builder As OleDbCommandBuilder
        Dim command As OleDbCommand
        Dim adapter As OleDbDataAdapter
        Dim table As DataTable
        Try
            If Not Me.LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If

            ' Verify existence
            Dim IsNew As Boolean = False
            ' Same existence check as EditAssignment: a DBID not found in this connection's
            ' Assignments aborts the call before any database access.
            Dim Assignments As Collection = Me.Assignments(ConnectionID)
            For i As Integer = 1 To Assignments.Count
                Dim ca As Assignment = Assignments(i)
                If ca.DBID = value.DBID Then
                    IsNew = True
                    Exit For
                End If
            Next
            If Not IsNew Then
                Throw New Exception("Assignment " & value.DBID & " does not exist.")
            End If

            ' Delete
            command = New OleDbCommand
            command.CommandType = CommandType.Text
            command.CommandText = "SELECT * FROM tblAssignments WHERE ID=" & value.DBID
            command.Connection = New OleDbConnection(_DatabaseConnstr)
            adapter = New OleDbDataAdapter(command)
            builder = New OleDbCommandBuilder(adapter)
            builder.QuotePrefix = "["
            builder.QuoteSuffix = "]"
            table = New DataTable
            adapter.Fill(table)
            ' If the row is already gone from the table, Rows(0) throws and the deletion is
            ' reported as an error.
            row = table.Rows(0)
            ' Delete only marks the row as Deleted. The following Update sends the builder's
            ' DELETE statement to the database.
            row.Delete()
            adapter.Update(table)
            command.Connection.Close()
            command.Connection.Dispose()

            ' Notify
            _notify.AssignmentEvent(Me, Notifications.EventAction.Deleted, value)

            ' Log event
            LogEvent("Assignment " & value.DBID & " deleted", EventLogEntryType.Information, False, Me)

        Catch ex As Exception
            LogEvent("DeleteAssignment: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' The error is logged with the method name as prefix and rethrown as a plain Exception
            ' with the same message.
            Throw New Exception(ex.Message)
        Finally
            ' The four disposals are guarded separately, as in the other methods.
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
                If Not adapter Is Nothing Then
                    adapter.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not builder Is Nothing Then
                    builder.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

#End Region

End Class
