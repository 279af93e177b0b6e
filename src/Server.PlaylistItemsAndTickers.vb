' Adds, edits and deletes playlist items and ticker definitions for a logged-on connection. Each
' write first checks the connection with LoggedOn, then checks the request against the rows
' returned by PlaylistItems or Tickers. It then writes through an OleDbDataAdapter whose
' OleDbCommandBuilder generates the INSERT, UPDATE or DELETE, and announces the change through
' _notify and LogEvent. Adds read the new row back to fill in value.DBID before notifying, and
' ticker writes finish by calling LoadTickerInfo. Every failure is logged with the method name and
' rethrown as a plain Exception that carries only the message.
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Drawing
Imports System.Security.Permissions

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

#Region " Playlists - PlaylistItem "
    ''' <summary>
    ''' Runs in a fixed order: logon check, sequence uniqueness within value.PlaylistID, folder and
    ''' file resolution, insert, then a second query to fetch the database ID. The value handed to
    ''' the notification carries the resolved Folder and Filename and the new DBID.
    ''' </summary>
    Overloads Sub AddPlaylistItem(ByVal ConnectionID As Guid, ByVal value As IServer.PlayListItem) Implements IServer.AddPlaylistItem
        Dim List As Collection
        Dim cb As OleDbCommandBuilder = Nothing
        Dim mycmd As OleDbCommand = Nothing
        Dim da As OleDbDataAdapter = Nothing
        Dim dr As DataRow
        Dim dt As DataTable = Nothing
        Try
            ' The logon check comes before any database or file access, so a caller that is not
            ' logged on gets this message and nothing is read or written.
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            'Check if sequence number is unique
            List = PlaylistItems(ConnectionID, value.PlaylistID, False)
            ' The Collection is 1-based, and an empty playlist skips the loop. For example, if the
            ' items already use sequences 1, 2 and 3, then adding sequence 2 throws, while
            ' sequence 4 passes.
            For i As Integer = 1 To List.Count
                If CType(List(i), PlaylistItem).Sequence = value.Sequence Then
                    Throw New Exception("Playlist item sequence " & value.Sequence & " is already taken.")
                End If
            Next

            'Check if a folder is specified whether that folder exists, if it does map it
            If String.Concat(value.Folder) <> "" Then
                ' A folder is kept as given when it exists; otherwise the MappedName form is tried
                ' and, if that exists, stored instead. If neither exists the add is refused. An
                ' empty or Nothing folder skips the check, because String.Concat turns Nothing
                ' into "".
                If Directory.Exists(value.Folder) = False Then
                    If Directory.Exists(modFunctions.MappedName(value.Folder)) = False Then
                        Throw New Exception("Server cannot locate folder " & value.Folder & ". Make sure the path is visible for the server.")
                    Else
                        'Server is configured to use a untc path. Make sure the path gets mapped
                        value.Folder = modFunctions.MappedName(value.Folder)
                    End If
                End If
            End If

            'Check if  file even exists.
            If String.Concat(value.Filename) <> "" Then
                ' The raw filename is written to the log at Information level before any existence
                ' test, so every attempt leaves a trace even when it is later refused.
                LogEvent("AddPlaylistItem filename: " & value.Filename, EventLogEntryType.Information, False, Me)
                ' As for a folder, a name that exists as given, or a URL, is stored as given. Only
                ' when the mapped form exists instead is the mapped name stored.
                If File.Exists(value.Filename) = False Then
                    LogEvent("AddPlaylistItem mapped filename: " & modFunctions.MappedName(value.Filename), EventLogEntryType.Information, False, Me)
                    If File.Exists(modFunctions.MappedName(value.Filename)) = False Then
                        'Filename may be a URL
                        If value.Filename.ToUpper.StartsWith("HTTP://") = False Then
                            Throw New Exception("Server cannot locate file " & value.Filename & ". Make sure path and file are visible for the server.")
                        End If
                    Else
                        'Make sure the path gets mapped
                        value.Filename = modFunctions.MappedName(value.Filename)
                    End If
                End If
            End If

            ' TableDirect with the table name makes Fill load tblplaylistitems, which gives dt the
            ' table's columns so that NewRow below has every field to fill.
            mycmd = New OleDbCommand
            mycmd.CommandType = CommandType.TableDirect
            mycmd.CommandText = "tblplaylistitems"
            mycmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(mycmd)

            ' The builder derives the INSERT that da.Update runs from the adapter's select
            ' command, so it has to be created before Update is called.
            cb = New OleDbCommandBuilder(da)
            'Use brackets in queries (e.g. [Name])
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            dt = New DataTable
            da.Fill(dt)

            'Add
            dr = dt.NewRow
            dr("PlaylistID") = value.PlaylistID
            dr("Sequence") = value.Sequence
            dr("Folder") = value.Folder
            dr("Filename") = value.Filename
            dr("Description") = value.Description
            dr("Expiration") = value.Expiration
            dt.Rows.Add(dr)
            ' Only the row added with Rows.Add has the Added state, so Update sends a single
            ' INSERT for it.
            da.Update(dt)

            'Update DBID
            mycmd.Connection.Close()
            mycmd.Connection.Dispose()

            ' The same command object is reused as a text query to read back the ID the database
            ' assigned. PlaylistID plus Sequence finds the row because the check above kept
            ' sequences unique within a playlist. For example, PlaylistID 4 and Sequence 2 give
            ' "... WHERE PlaylistID=4 AND Sequence=2".
            mycmd.CommandType = CommandType.Text
            mycmd.CommandText = "SELECT * FROM tblPlaylistItems WHERE PlaylistID=" & value.PlaylistID & " AND Sequence=" & value.Sequence
            mycmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(mycmd)
            dt = New DataTable
            da.Fill(dt)
            ' If the query returns no row, Rows(0) throws, and the Catch below logs and rethrows
            ' that error after the insert has already been written.
            value.DBID = dt.Rows(0)("ID")
            mycmd.Connection.Close()
            mycmd.Connection.Dispose()

            'Send a notification 
            _notify.PlaylistItemEvent(Me, Notifications.EventAction.Added, value)

            LogEvent("PlaylistItem " & value.Filename & " added", EventLogEntryType.Information, False, Me)

        Catch Ex As Exception
            ' Rethrowing as a new Exception keeps only the message text, so callers see neither
            ' the original exception type nor its stack trace.
            LogEvent("AddPlaylistItem: " & Ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(Ex.Message)

        Finally
            ' Each Dispose has its own empty Try, so a failure in one does not skip the others.
            ' Objects still Nothing, because the failure came before they were created, are
            ' skipped.
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch
            End Try
            Try
                If Not mycmd Is Nothing Then mycmd.Dispose()
            Catch
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Looks the item up by DBID among the items of value.PlaylistID, so it is found only when the
    ''' given PlaylistID matches the playlist it is stored under. It then resolves Folder and
    ''' Filename the same way AddPlaylistItem does and overwrites all six columns of the stored row.
    ''' </summary>
    Overloads Sub EditPlaylistItem(ByVal ConnectionID As Guid, ByVal value As IServer.PlayListItem) Implements IServer.EditPlaylistItem
        Dim List As Collection
        Dim cb As OleDbCommandBuilder = Nothing
        Dim mycmd As OleDbCommand = Nothing
        Dim da As OleDbDataAdapter = Nothing
        Dim dr As DataRow
        Dim dt As DataTable = Nothing
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            'Check if playlist item exists

            Dim blnexists As Boolean
            blnexists = False
            List = PlaylistItems(ConnectionID, value.PlaylistID, False)
            For i As Integer = 1 To List.Count
                If CType(List(i), PlaylistItem).DBID = value.DBID Then
                    blnexists = True
                    Exit For
                End If
            Next
            ' Although the lookup is by DBID, the message reports the sequence number.
            If blnexists = False Then Throw New Exception("Sequence " & value.Sequence & " does not exist.")

            'Check if a folder is specified whether that folder exists, if it does map it
            If String.Concat(value.Folder) <> "" Then
                ' The resolution order matches AddPlaylistItem: keep the path as given if it
                ' exists, otherwise store the MappedName form if that exists, otherwise refuse.
                If Directory.Exists(value.Folder) = False Then
                    If Directory.Exists(modFunctions.MappedName(value.Folder)) = False Then
                        Throw New Exception("Server cannot locate folder " & value.Folder & ". Make sure the path is visible for the server.")
                    Else
                        'Server is configured to use a untc path. Make sure the path gets mapped
                        value.Folder = modFunctions.MappedName(value.Folder)
                    End If
                End If
            End If

            'Check if  file even exists.
            If String.Concat(value.Filename) <> "" Then
                ' These log entries use the AddPlaylistItem prefix here as well, so entries with
                ' that prefix can come from either method.
                LogEvent("AddPlaylistItem filename: " & value.Filename, EventLogEntryType.Information, False, Me)
                If File.Exists(value.Filename) = False Then
                    LogEvent("AddPlaylistItem mapped filename: " & modFunctions.MappedName(value.Filename), EventLogEntryType.Information, False, Me)
                    If File.Exists(modFunctions.MappedName(value.Filename)) = False Then
                        'Filename may be a URL
                        If value.Filename.ToUpper.StartsWith("HTTP://") = False Then
                            Throw New Exception("Server cannot locate file " & value.Filename & ". Make sure path and file are visible for the server.")
                        End If
                    Else
                        'Server is configured to use a untc path. Make sure the path gets mapped
                        value.Filename = modFunctions.MappedName(value.Filename)
                    End If
                End If
            End If

            mycmd = New OleDbCommand
            mycmd.CommandType = CommandType.Text
            ' Loading only the row with this ID gives the builder a select to derive its UPDATE
            ' from, and gives Rows(0) the row checked to exist above.
            mycmd.CommandText = "SELECT * FROM tblPlaylistitems WHERE ID=" & value.DBID
            mycmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(mycmd)
            cb = New OleDbCommandBuilder(da)
            'Use brackets in queries (e.g. [Name])
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            dt = New DataTable
            da.Fill(dt)

            'Update
            dr = dt.Rows(0)
            dr("PlaylistID") = value.PlaylistID
            dr("Sequence") = value.Sequence
            dr("Folder") = value.Folder
            dr("Filename") = value.Filename
            dr("Description") = value.Description
            dr("Expiration") = value.Expiration
            ' Update writes back only the row whose fields were assigned above. Its state is
            ' Modified, so the builder's UPDATE is used.
            da.Update(dt)

            mycmd.Connection.Close()
            mycmd.Connection.Dispose()

            'Send a notification 
            _notify.PlaylistItemEvent(Me, Notifications.EventAction.Changed, value)

            LogEvent("PlaylistItem " & value.Sequence & " changed", EventLogEntryType.Information, False, Me)

        Catch Ex As Exception
            LogEvent("EditPlaylistItem: " & Ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(Ex.Message)

        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch
            End Try
            Try
                If Not mycmd Is Nothing Then mycmd.Dispose()
            Catch
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same DBID lookup as EditPlaylistItem. Only DBID and PlaylistID steer the delete;
    ''' Sequence appears only in the messages, and the whole value is passed to the notification.
    ''' </summary>
    Overloads Sub DeletePlaylistItem(ByVal ConnectionID As Guid, ByVal value As IServer.PlayListItem) Implements IServer.DeletePlaylistItem
        Dim List As Collection
        Dim cb As OleDbCommandBuilder = Nothing
        Dim mycmd As OleDbCommand = Nothing
        Dim da As OleDbDataAdapter = Nothing
        Dim dr As DataRow
        Dim dt As DataTable = Nothing
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            'Check if playlist item exists
            Dim blnexists As Boolean
            blnexists = False
            List = PlaylistItems(ConnectionID, value.PlaylistID, False)
            For i As Integer = 1 To List.Count
                If CType(List(i), PlaylistItem).DBID = value.DBID Then
                    blnexists = True
                    Exit For
                End If
            Next
            If blnexists = False Then Throw New Exception("PlaylistItem " & value.Sequence & " does not exist.")

            mycmd = New OleDbCommand
            mycmd.CommandType = CommandType.Text
            mycmd.CommandText = "SELECT * FROM tblPlaylistitems WHERE ID=" & value.DBID
            mycmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(mycmd)
            cb = New OleDbCommandBuilder(da)
            'Use brackets in queries (e.g. [Name])
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            dt = New DataTable
            da.Fill(dt)

            'Remove
            dr = dt.Rows(0)
            ' Delete only marks the row as Deleted, without removing it from dt, so that Update
            ' still sees it and sends the builder's DELETE.
            dr.Delete()
            da.Update(dt)

            mycmd.Connection.Close()
            mycmd.Connection.Dispose()

            'Send a notification 
            _notify.PlaylistItemEvent(Me, Notifications.EventAction.Deleted, value)

            LogEvent("PlaylistItem " & value.Sequence & " deleted", EventLogEntryType.Information, False, Me)

        Catch Ex As Exception
            LogEvent("DeletePlaylistItem: " & Ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(Ex.Message)

        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch
            End Try
            Try
                If Not mycmd Is Nothing Then mycmd.Dispose()
            Catch
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch
            End Try
        End Try
    End Sub
#End Region

#Region " Playlists - Tickers "
    ''' <summary>
    ''' Builds a 1-based Collection of Ticker objects, one per row, in the name order given by the
    ''' query. An empty table gives an empty collection.
    ''' </summary>
    Function Tickers(ByVal ConnectionID As Guid) As Collection Implements IServer.Tickers
        Dim dt As DataTable = Nothing
        Try
            Dim myCol As New Collection
            ' The table is read on every call, so a caller that calls Tickers several times gets a
            ' fresh read each time.
            dt = Database.GetDataText(_DatabaseConnstr, "tblTickers", "select * from tbltickers order by name")
            For Each dr As DataRow In dt.Rows
                Dim value As New Ticker
                value.DBID = dr("ID")
                ' Text columns are joined with "" so that a DBNull becomes an empty string instead
                ' of failing the assignment.
                value.Name = dr("Name") & ""
                value.Description = dr("Description") & ""
                value.Mode = dr("Mode")
                value.Text = dr("Text") & ""
                ' A color is read only when its column is not null; otherwise BackColor and
                ' FontColor keep the Ticker's defaults. FromHtml reads the strings ToHtml writes
                ' in AddTicker and EditTicker, for example Color.Red written as "Red" reads back
                ' as Color.Red.
                If IsDBNull(dr("backcolor")) = False Then value.BackColor = System.Drawing.ColorTranslator.FromHtml(dr("backColor"))
                If IsDBNull(dr("fontcolor")) = False Then value.FontColor = System.Drawing.ColorTranslator.FromHtml(dr("FontColor"))
                ' Font, Mode, Location, Size, Speed, Direction and RefreshRate are assigned
                ' without the null guard, so these columns need a value in every row for the read
                ' to succeed.
                value.Font = dr("Font")
                value.Location = dr("Location")
                value.Size = dr("Size")
                value.Speed = dr("Speed")
                value.Direction = dr("Direction")
                value.Database = dr("Database") & ""
                value.DataObject = dr("DataObject") & ""
                value.DataField = dr("DataField") & ""
                value.RecordSeparator = dr("RecordSeparator") & ""
                value.RefreshRate = dr("RefreshRate")
                myCol.Add(value)
            Next
            ' Returning inside the Try still runs the Finally, which disposes dt after the
            ' collection has been built.
            Return myCol
        Catch ex As Exception
            LogEvent("Tickers: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Refuses a name already in use, ignoring case. It inserts the row, reads the new ID back by
    ''' name, notifies and logs, then calls LoadTickerInfo.
    ''' </summary>
    Sub AddTicker(ByVal connectionID As Guid, ByVal value As IServer.Ticker) Implements IServer.AddTicker
        Dim cb As OleDbCommandBuilder = Nothing
        Dim mycmd As OleDbCommand = Nothing
        Dim da As OleDbDataAdapter = Nothing
        Dim dr As DataRow
        Dim dt As DataTable = Nothing
        Try
            If Not LoggedOn(connectionID) Then Throw New Exception("You are not logged on.")

            'Check unique
            For i As Integer = 1 To Tickers(connectionID).Count
                ' Tickers runs its query on every call, so each pass reads the table again. The
                ' loop bound is evaluated once, when the loop starts.
                Dim existingTicker As Ticker = Tickers(connectionID)(i)
                ' The comparison ignores case, so "News" is refused when "news" exists.
                If existingTicker.Name.ToLower = value.Name.ToLower Then
                    Throw New Exception("Ticker " & value.Name & " does already exists.")
                End If
            Next

            mycmd = New OleDbCommand
            mycmd.CommandType = CommandType.TableDirect
            mycmd.CommandText = "tbltickers"
            mycmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(mycmd)

            cb = New OleDbCommandBuilder(da)
            'Use brackets in queries (e.g. [Name])
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            dt = New DataTable
            da.Fill(dt)

            'Add
            dr = dt.NewRow
            dr("Name") = value.Name & ""
            dr("Description") = value.Description & ""
            dr("Mode") = value.Mode
            dr("Text") = value.Text & ""
            ' Color.Empty stands for no color chosen. The column is then left null in the new row,
            ' and Tickers leaves that color at its default when the row is read back.
            If value.BackColor <> System.Drawing.Color.Empty Then dr("BackColor") = System.Drawing.ColorTranslator.ToHtml(value.BackColor)
            If value.FontColor <> System.Drawing.Color.Empty Then dr("FontColor") = System.Drawing.ColorTranslator.ToHtml(value.FontColor)
            dr("Font") = value.Font & ""
            dr("Location") = value.Location
            dr("Size") = value.Size
            dr("Speed") = value.Speed
            dr("Direction") = value.Direction
            dr("Database") = value.Database & ""
            dr("DataObject") = value.DataObject & ""
            dr("DataField") = value.DataField & ""
            dr("RecordSeparator") = value.RecordSeparator & ""
            dr("RefreshRate") = value.RefreshRate
            dt.Rows.Add(dr)
            da.Update(dt)

            'Update DBID
            mycmd.Connection.Close()
            mycmd.Connection.Dispose()

            mycmd.CommandType = CommandType.Text
            ' The name goes through QuoteSafe before being placed inside the quoted literal.
            ' Reading the row back by name finds the new ticker because the uniqueness check above
            ' kept names distinct.
            mycmd.CommandText = "SELECT * FROM tbltickers WHERE Name='" & QuoteSafe(value.Name) & "'"
            mycmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(mycmd)
            dt = New DataTable
            da.Fill(dt)
            value.DBID = dt.Rows(0)("ID")
            mycmd.Connection.Close()
            mycmd.Connection.Dispose()

            'Send a notification 
            _notify.TickerEvent(Me, Notifications.EventAction.Added, value)

            LogEvent("Ticker " & value.Name & " added", EventLogEntryType.Information, False, Me)
            ' LoadTickerInfo runs only after the row is saved, notified and logged. If it throws,
            ' the change stays in the database and the error is still logged and rethrown.
            LoadTickerInfo()

        Catch Ex As Exception
            LogEvent("AddTicker: " & Ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(Ex.Message)

        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch
            End Try
            Try
                If Not mycmd Is Nothing Then mycmd.Dispose()
            Catch
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites every column of the ticker row found by DBID. The colors are the exception: they
    ''' are written only when set, so a stored color is kept when value carries Color.Empty.
    ''' </summary>
    Sub EditTicker(ByVal ConnectionID As Guid, ByVal value As IServer.Ticker) Implements IServer.EditTicker
        Dim cb As OleDbCommandBuilder = Nothing
        Dim mycmd As OleDbCommand = Nothing
        Dim da As OleDbDataAdapter = Nothing
        Dim dr As DataRow
        Dim dt As DataTable = Nothing
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            'Check if  item exists
            Dim blnexists As Boolean
            blnexists = False
            ' Existence is checked by DBID; below, as in AddTicker, no other ticker may have the
            ' name.
            Dim mycol As Collection = Tickers(ConnectionID)
            For i As Integer = 1 To mycol.Count
                Dim existingTicker As Ticker = mycol(i)
                If existingTicker.DBID = value.DBID Then
                    blnexists = True
                    Exit For
                End If
            Next
            If blnexists = False Then Throw New Exception("Ticker " & value.Name & " does not exist.")
            ' The ticker's own row is skipped by DBID, so a change that only alters case, such as
            ' "news" to "News", is allowed. Taking the name of any other ticker is refused.
            For Each existingTicker As Ticker In mycol
                If existingTicker.DBID <> value.DBID AndAlso existingTicker.Name.ToLower = value.Name.ToLower Then Throw New Exception("Ticker " & value.Name & " does already exists.")
            Next

            mycmd = New OleDbCommand
            mycmd.CommandType = CommandType.Text
            ' DBID was confirmed to exist above, so Rows(0) after Fill is the row being edited.
            mycmd.CommandText = "SELECT * FROM tblTickers WHERE ID=" & value.DBID
            mycmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(mycmd)
            cb = New OleDbCommandBuilder(da)
            'Use brackets in queries (e.g. [Name])
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            dt = New DataTable
            da.Fill(dt)

            'Update
            dr = dt.Rows(0)
            dr("Name") = value.Name & ""
            dr("Description") = value.Description & ""
            dr("Mode") = value.Mode
            dr("Text") = value.Text & ""
            ' Unlike AddTicker, the row already holds the stored colors, so skipping the
            ' assignment keeps them rather than leaving them null.
            If value.BackColor <> System.Drawing.Color.Empty Then dr("BackColor") = System.Drawing.ColorTranslator.ToHtml(value.BackColor)
            If value.FontColor <> System.Drawing.Color.Empty Then dr("FontColor") = System.Drawing.ColorTranslator.ToHtml(value.FontColor)
            dr("Font") = value.Font & ""
            dr("Location") = value.Location
            dr("Size") = value.Size
            dr("Speed") = value.Speed
            dr("Direction") = value.Direction
            dr("Database") = value.Database & ""
            dr("DataObject") = value.DataObject & ""
            dr("DataField") = value.DataField & ""
            dr("RecordSeparator") = value.RecordSeparator & ""
            dr("RefreshRate") = value.RefreshRate
            da.Update(dt)

            mycmd.Connection.Close()
            mycmd.Connection.Dispose()

            'Send a notification 
            _notify.TickerEvent(Me, Notifications.EventAction.Changed, value)

            LogEvent("Ticker " & value.Name & " changed", EventLogEntryType.Information, False, Me)
            ' As in AddTicker, LoadTickerInfo runs last, after the update has been written and
            ' notified.
            LoadTickerInfo()

        Catch Ex As Exception
            LogEvent("EditTicker: " & Ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(Ex.Message)

        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch
            End Try
            Try
                If Not mycmd Is Nothing Then mycmd.Dispose()
            Catch
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch
            End Try
        End Try
    End Sub
#End Region

End Class
