' Exposes remote operations that delete text-message assignments and read schedule assignments
' from an OLE DB database. Each public method first checks LoggedOn for the caller's connection ID
' and then does its database work. On failure it logs the message and throws a new Exception that
' carries only that message text. The three Assignments overloads run the same four-table LEFT
' JOIN and map rows into Assignment objects in the same way; they differ only in which rows they
' keep. GetPlayerID and GetPlayerName share a cached players table, which is refetched when
' _ReloadTblPlayers is set or the cache is still Nothing.
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Messaging
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

#Region "TextMessageAssignments"
    ''' <summary>
    ''' Deletes one text-message assignment. It first confirms the DBID appears in
    ''' TextMessageAssignments for this connection. It then loads that single database row, marks it
    ''' deleted, and lets the adapter issue the DELETE. Notification, logging and LoadTickerInfo run
    ''' only after the update has succeeded.
    ''' </summary>
    Public Sub DeleteTextMessageAssignment(ByVal ConnectionID As Guid, ByVal value As IServer.TextMessageAssignment) Implements IServer.DeleteTextMessageAssignment
        Dim cb As OleDb.OleDbCommandBuilder
        Dim cmd As OleDb.OleDbCommand
        Dim da As OleDb.OleDbDataAdapter
        Dim row As DataRow
        Dim tbl As DataTable
        Dim found As Boolean
        Dim c As Collection
        Dim i As Integer
        Dim item As TextMessageAssignment
        Try
            If Not LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If
            ' c is a VB Collection, so it is indexed from 1 to Count. When it is empty the loop
            ' never runs, found stays False, and the "does not exist" exception is thrown.
            found = False
            c = TextMessageAssignments(ConnectionID)
            For i = 1 To c.Count
                item = c(i)
                If item.DBID = value.DBID Then
                    found = True
                    Exit For
                End If
            Next
            If Not found Then
                Throw New Exception("TextMessageAssignment " & value.DBID & " does not exist.")
            End If
            cmd = New OleDb.OleDbCommand
            cmd.CommandType = CommandType.Text
            ' The filter selects exactly the row whose ID matches the assignment's DBID. The
            ' command builder needs this SELECT to derive the DELETE statement it generates during
            ' Update.
            cmd.CommandText = "SELECT * FROM tblTextMessageAssignments WHERE ID=" & value.DBID
            cmd.Connection = New OleDb.OleDbConnection(_DatabaseConnstr)
            da = New OleDb.OleDbDataAdapter(cmd)
            cb = New OleDb.OleDbCommandBuilder(da)
            ' The bracket quote characters make the builder wrap table and column names in [ ] in
            ' the SQL it generates.
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            tbl = New DataTable
            da.Fill(tbl)
            ' If the row disappeared after the collection check, Rows(0) throws. The catch block
            ' then logs and rethrows the error, and the notification is skipped.
            row = tbl.Rows(0)
            ' Delete only changes the row state to Deleted. The database is not touched until
            ' da.Update sends the generated DELETE for rows in that state.
            row.Delete()
            da.Update(tbl)
            ' Disposing the command does not dispose its connection, so the connection is closed
            ' and disposed explicitly here.
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            modFunctions._notify.TextMessageAssignmentEvent(Me, Notifications.EventAction.Deleted, value)
            LogEvent("TextMessageAssignment " & value.DBID & " deleted", EventLogEntryType.Information, False, Me)
            LoadTickerInfo()
        Catch ex As Exception
            LogEvent("DeleteTextMessageAssignment: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' Only the message is passed on, so remote callers always receive a plain Exception
            ' without the original type or stack trace.
            Throw New Exception(ex.Message)
        Finally
            ' Each Dispose has its own Try, so a failure in one does not skip the rest. Errors
            ' during disposal are discarded. The IsNot Nothing checks cover failures that happen
            ' before an object was created.
            Try
                If tbl IsNot Nothing Then tbl.Dispose()
            Catch exi As Exception
            End Try
            Try
                If cmd IsNot Nothing Then cmd.Dispose()
            Catch exi As Exception
            End Try
            Try
                If da IsNot Nothing Then da.Dispose()
            Catch exi As Exception
            End Try
            Try
                If cb IsNot Nothing Then cb.Dispose()
            Catch exi As Exception
            End Try
        End Try
    End Sub
#End Region

#Region "Assignments"
    ''' <summary>
    ''' Returns every assignment row, with the group, player, playlist and ticker IDs replaced by
    ''' their names. Four joined tables each contribute a column called Name, so the code reads them
    ''' by table-qualified names such as TblGroups.Name.
    ''' </summary>
    Public Function Assignments(ByVal ConnectionID As Guid) As Collection Implements IServer.Assignments
        Dim tbl As DataTable
        Try
            If Not LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If
            Dim c As New Collection
            tbl = Database.GetDataText(_DatabaseConnstr, "tblassignments", "SELECT TblAssignments.*, TblGroups.Name, TblPlayers.Name, TblPlaylists.Name, TblTickers.Name FROM (((TblAssignments LEFT JOIN TblGroups ON TblAssignments.GroupID = TblGroups.ID) LEFT JOIN TblPlayers ON TblAssignments.PlayerID = TblPlayers.ID) LEFT JOIN TblPlaylists ON TblAssignments.PlaylistID = TblPlaylists.ID) LEFT JOIN TblTickers ON TblAssignments.TickerID = TblTickers.ID;")
            For Each row As DataRow In tbl.Rows
                Dim assignment As New Assignment
                assignment.DBID = row.Item("ID")
                ' A LEFT JOIN with no match yields DBNull; appending "" turns that into an empty
                ' string. For example, an assignment with a PlayerID but no GroupID gets Group =
                ' "".
                assignment.Group = row.Item("TblGroups.Name") & ""
                assignment.Player = row.Item("TblPlayers.Name") & ""
                ' These columns are assigned without the "" guard. A DBNull in any of them fails
                ' the conversion and ends the whole call through the catch block.
                assignment.Type = row.Item("Type")
                assignment.Playlist = row.Item("TblPlaylists.Name") & ""
                assignment.Ticker = row.Item("TblTickers.Name") & ""
                assignment.Priority = row.Item("Priority")
                assignment.DateFrom = row.Item("DateFrom")
                assignment.DateTo = row.Item("DateTo")
                ' Times are stored as DateTime values. Only the hour, minute and second are kept;
                ' a stored 14:05:30.750 on any date becomes TimeSpan 14:05:30.
                Dim DBdate As DateTime = row.Item("TimeFrom")
                assignment.TimeFrom = New TimeSpan(DBdate.Hour, DBdate.Minute, DBdate.Second)
                DBdate = row.Item("TimeTo")
                assignment.TimeTo = New TimeSpan(DBdate.Hour, DBdate.Minute, DBdate.Second)
                assignment.Mondays = row.Item("Mondays")
                assignment.Tuesdays = row.Item("Tuesdays")
                assignment.Wednesdays = row.Item("Wednesdays")
                assignment.Thursdays = row.Item("Thursdays")
                assignment.Fridays = row.Item("Fridays")
                assignment.Saturdays = row.Item("Saturdays")
                assignment.Sundays = row.Item("Sundays")
                assignment.TVMode = row.Item("TVMode")
                assignment.TVLeft = row.Item("TVLeft")
                assignment.TVTop = row.Item("TVTop")
                assignment.TVWidth = row.Item("TVWidth")
                assignment.TVHeight = row.Item("TVHeight")
                assignment.TVChannel = row.Item("TVChannel")
                assignment.MMSMode = row.Item("MMSMode")
                assignment.MMSLeft = row.Item("MMSLeft")
                assignment.MMSTop = row.Item("MMSTop")
                assignment.MMSWidth = row.Item("MMSWidth")
                assignment.MMSHeight = row.Item("MMSHeight")
                assignment.MMSChannel = row.Item("MMSChannel") & ""
                c.Add(assignment)
            Next
            Return c
        Catch ex As Exception
            LogEvent("Assignments: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If tbl IsNot Nothing Then tbl.Dispose()
            Catch exi As Exception
            End Try
        End Try
    End Function
    ''' <summary>
    ''' Same query and mapping as the unfiltered overload, but keeps only rows whose GroupID equals
    ''' GroupId. Rows assigned directly to a player, with no group, are never returned.
    ''' </summary>
    Public Function Assignments(ByVal ConnectionID As Guid, ByVal GroupId As Double) As Collection Implements IServer.Assignments
        Dim tbl As DataTable
        Try
            If Not LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If
            Dim c As New Collection
            tbl = Database.GetDataText(_DatabaseConnstr, "tblassignments", "SELECT TblAssignments.*, TblGroups.Name, TblPlayers.Name, TblPlaylists.Name, TblTickers.Name FROM (((TblAssignments LEFT JOIN TblGroups ON TblAssignments.GroupID = TblGroups.ID) LEFT JOIN TblPlayers ON TblAssignments.PlayerID = TblPlayers.ID) LEFT JOIN TblPlaylists ON TblAssignments.PlaylistID = TblPlaylists.ID) LEFT JOIN TblTickers ON TblAssignments.TickerID = TblTickers.ID;")
            For Each row As DataRow In tbl.Rows
                Dim take As Boolean = False
                ' The DBNull test has to come first, because comparing DBNull with a Double
                ' through = raises a cast error instead of returning False.
                If Not IsDBNull(row.Item("Groupid")) Then
                    If row.Item("Groupid") = GroupId Then
                        take = True
                    End If
                End If
                If take Then
                    Dim assignment As New Assignment
                    assignment.DBID = row.Item("ID")
                    assignment.Group = row.Item("TblGroups.Name") & ""
                    assignment.Player = row.Item("TblPlayers.Name") & ""
                    assignment.Type = row.Item("Type")
                    assignment.Playlist = row.Item("TblPlaylists.Name") & ""
                    assignment.Ticker = row.Item("TblTickers.Name") & ""
                    assignment.Priority = row.Item("Priority")
                    assignment.DateFrom = row.Item("DateFrom")
                    assignment.DateTo = row.Item("DateTo")
                    Dim DBdate As DateTime = row.Item("TimeFrom")
                    assignment.TimeFrom = New TimeSpan(DBdate.Hour, DBdate.Minute, DBdate.Second)
                    DBdate = row.Item("TimeTo")
                    assignment.TimeTo = New TimeSpan(DBdate.Hour, DBdate.Minute, DBdate.Second)
                    assignment.Mondays = row.Item("Mondays")
                    assignment.Tuesdays = row.Item("Tuesdays")
                    assignment.Wednesdays = row.Item("Wednesdays")
                    assignment.Thursdays = row.Item("Thursdays")
                    assignment.Fridays = row.Item("Fridays")
                    assignment.Saturdays = row.Item("Saturdays")
                    assignment.Sundays = row.Item("Sundays")
                    assignment.TVMode = row.Item("TVMode")
                    assignment.TVLeft = row.Item("TVLeft")
                    assignment.TVTop = row.Item("TVTop")
                    assignment.TVWidth = row.Item("TVWidth")
                    assignment.TVHeight = row.Item("TVHeight")
                    assignment.TVChannel = row.Item("TVChannel")
                    assignment.MMSMode = row.Item("MMSMode")
                    assignment.MMSLeft = row.Item("MMSLeft")
                    assignment.MMSTop = row.Item("MMSTop")
                    assignment.MMSWidth = row.Item("MMSWidth")
                    assignment.MMSHeight = row.Item("MMSHeight")
                    assignment.MMSChannel = row.Item("MMSChannel") & ""
                    c.Add(assignment)
                End If
            Next
            Return c
        Catch ex As Exception
            ' The "GroupAssignments" prefix separates this overload's failures from those of the
            ' other overloads in the event log.
            LogEvent("GroupAssignments: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If tbl IsNot Nothing Then tbl.Dispose()
            Catch exi As Exception
            End Try
        End Try
    End Function
    ''' <summary>
    ''' Looks up a group's ID by exact name. A null or empty name returns -1, and a name with no
    ''' match throws. If several rows share the name, the first row's ID is returned.
    ''' </summary>
    Private Function GetGroupID(ByVal Name As String) As Double
        Dim cmd As OleDb.OleDbCommand
        Dim da As OleDb.OleDbDataAdapter
        Dim tbl As DataTable
        Try
            cmd = New OleDb.OleDbCommand
            cmd.CommandType = CommandType.Text
            ' The command is already created at this point, so the early return still passes
            ' through Finally and disposes it.
            If (Name Is Nothing OrElse Name.Length = 0) Then
                Return -1
            End If
            ' QuoteSafe is applied to the name before it is embedded in the single-quoted SQL
            ' literal.
            cmd.CommandText = "SELECT ID FROM TblGroups WHERE Name='" & modFunctions.QuoteSafe(Name) & "'"
            cmd.Connection = New OleDb.OleDbConnection(_DatabaseConnstr)
            da = New OleDb.OleDbDataAdapter(cmd)
            tbl = New DataTable
            da.Fill(tbl)
            If tbl.Rows.Count = 0 Then
                Throw New Exception("Group " & Name & " does not exist.")
            End If
            ' Item(0) is the only selected column, ID, and it is converted to Double on return.
            Return tbl.Rows(0).Item(0)
        Catch ex As Exception
            LogEvent("GetGroupID: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If tbl IsNot Nothing Then tbl.Dispose()
            Catch exi As Exception
            End Try
            Try
                If cmd IsNot Nothing Then cmd.Dispose()
            Catch exi As Exception
            End Try
            Try
                If da IsNot Nothing Then da.Dispose()
            Catch exi As Exception
            End Try
        End Try
    End Function
    ''' <summary>
    ''' Looks up a player's ID by name in the cached players table. A null or empty name returns -1,
    ''' and an unknown name throws. Unlike the other methods, failures here are rethrown without
    ''' being logged.
    ''' </summary>
    Private Function GetPlayerID(ByVal Name As String) As Double
        Try
            If (Name Is Nothing OrElse Name.Length = 0) Then
                Return -1
            End If
            ' The cache is shared with GetPlayerName. Setting _ReloadTblPlayers forces a fresh
            ' query on the next lookup, after which the flag is cleared.
            If _ReloadTblPlayers Or _CachedTblPlayers Is Nothing Then
                _CachedTblPlayers = Database.GetDataText(_DatabaseConnstr, "tblplayers", "select * from tblplayers order by name")
                _ReloadTblPlayers = False
            End If
            ' The name goes through QuoteSafe because DataTable.Select filters use single-quoted
            ' string literals too.
            If _CachedTblPlayers.Select("Name='" & modFunctions.QuoteSafe(Name) & "'").Length = 0 Then
                Throw New Exception("Player " & Name & " does not exist.")
            End If
            Dim row As DataRow = _CachedTblPlayers.Select("Name='" & modFunctions.QuoteSafe(Name) & "'")(0)
            ' row(0) is the first column of "select *" on tblplayers and is returned as the
            ' player's ID.
            Return row(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the name for a player ID taken from the cached table. The ID arrives as a String; a
    ''' Double such as 7.0 converts to "7", which gives the filter "ID=7". Nothing or a value equal
    ''' to 0 returns "".
    ''' </summary>
    Private Function GetPlayerName(ByVal ID As String) As String
        Try
            ' ID = 0 compares a String with a number, so it converts the string numerically. "0"
            ' matches, and a non-numeric string throws.
            If (ID Is Nothing OrElse ID = 0) Then
                Return ""
            End If
            If _ReloadTblPlayers Or _CachedTblPlayers Is Nothing Then
                _CachedTblPlayers = Database.GetDataText(_DatabaseConnstr, "tblplayers", "select * from tblplayers order by name")
                _ReloadTblPlayers = False
            End If
            ' An ID missing from the cache throws. If the cache is stale, a player added since the
            ' last load is reported as missing until _ReloadTblPlayers is set.
            If _CachedTblPlayers.Select("ID=" & ID).Length = 0 Then
                Throw New Exception("Player " & ID & " does not exist.")
            End If
            Dim row As DataRow = _CachedTblPlayers.Select("ID=" & ID)(0)
            Return row.Item("Name")
        Catch ex As Exception
            LogEvent("GetPlayerName: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the assignments made directly to one player. When IncludeGroupAssignments is True,
    ''' it also returns those made to any group the player belongs to. Membership comes from
    ''' matching names case-insensitively between Groups and GroupPlayers, not from IDs.
    ''' </summary>
    Public Function Assignments(ByVal ConnectionID As Guid, ByVal playerid As Double, ByVal IncludeGroupAssignments As Boolean) As Collection Implements IServer.Assignments
        Dim tbl As DataTable
        Try
            If Not LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If
            Dim c As New Collection
            ' Holds group DBIDs as strings, so each row's GroupID can be compared after converting
            ' it with CStr as well.
            Dim groupstowhichplayerbelongs As New ArrayList
            ' An unknown playerid makes GetPlayerName throw, so the whole call fails. A playerid
            ' of 0 yields "", which then only matches group members whose player name is empty.
            Dim playername As String = GetPlayerName(playerid)
            If IncludeGroupAssignments Then
                For Each group As Group In Groups(ConnectionID)
                    For Each groupplayer As GroupPlayer In GroupPlayers(ConnectionID)
                        ' The Contains check keeps each group ID in the list once, even if
                        ' GroupPlayers lists the same membership twice.
                        If group.Name.ToLower = groupplayer.Group.ToLower AndAlso groupplayer.Player.ToLower = playername.ToLower AndAlso Not groupstowhichplayerbelongs.Contains(CStr(group.DBID)) Then
                            groupstowhichplayerbelongs.Add(CStr(group.DBID))
                        End If
                    Next
                Next
            End If
            tbl = Database.GetDataText(_DatabaseConnstr, "tblassignments", "SELECT TblAssignments.*, TblGroups.Name, TblPlayers.Name, TblPlaylists.Name, TblTickers.Name FROM (((TblAssignments LEFT JOIN TblGroups ON TblAssignments.GroupID = TblGroups.ID) LEFT JOIN TblPlayers ON TblAssignments.PlayerID = TblPlayers.ID) LEFT JOIN TblPlaylists ON TblAssignments.PlaylistID = TblPlaylists.ID) LEFT JOIN TblTickers ON TblAssignments.TickerID = TblTickers.ID;")
            For Each row As DataRow In tbl.Rows
                Dim take As Boolean = False
                If IncludeGroupAssignments Then
                    If Not IsDBNull(row.Item("Groupid")) Then
                        ' ArrayList.Contains uses Equals, so a Double 3 would not match the string
                        ' "3"; converting both sides to strings makes them comparable. For
                        ' example, if the player belongs to group DBID 3, the list holds "3" and a
                        ' row with GroupID 3 is taken.
                        If groupstowhichplayerbelongs.Contains(CStr(row.Item("Groupid"))) Then
                            take = True
                        End If
                    End If
                End If
                ' A direct player match sets take on its own. A row that matches both the player
                ' and one of the player's groups is still added only once.
                If Not IsDBNull(row.Item("Playerid")) Then
                    If row.Item("playerid") = playerid Then
                        take = True
                    End If
                End If
                If take Then
                    Dim assignment As New Assignment
                    assignment.DBID = row.Item("ID")
                    assignment.Group = row.Item("TblGroups.Name") & ""
                    assignment.Player = row.Item("TblPlayers.Name") & ""
                    assignment.Type = row.Item("Type")
                    assignment.Playlist = row.Item("TblPlaylists.Name") & ""
                    assignment.Ticker = row.Item("TblTickers.Name") & ""
                    assignment.Priority = row.Item("Priority")
                    assignment.DateFrom = row.Item("DateFrom")
                    assignment.DateTo = row.Item("DateTo")
                    Dim DBdate As DateTime = row.Item("TimeFrom")
                    assignment.TimeFrom = New TimeSpan(DBdate.Hour, DBdate.Minute, DBdate.Second)
                    DBdate = row.Item("TimeTo")
                    assignment.TimeTo = New TimeSpan(DBdate.Hour, DBdate.Minute, DBdate.Second)
                    assignment.Mondays = row.Item("Mondays")
                    assignment.Tuesdays = row.Item("Tuesdays")
                    assignment.Wednesdays = row.Item("Wednesdays")
                    assignment.Thursdays = row.Item("Thursdays")
                    assignment.Fridays = row.Item("Fridays")
                    assignment.Saturdays = row.Item("Saturdays")
                    assignment.Sundays = row.Item("Sundays")
                    assignment.TVMode = row.Item("TVMode")
                    assignment.TVLeft = row.Item("TVLeft")
                    assignment.TVTop = row.Item("TVTop")
                    assignment.TVWidth = row.Item("TVWidth")
                    assignment.TVHeight = row.Item("TVHeight")
                    assignment.TVChannel = row.Item("TVChannel")
                    assignment.MMSMode = row.Item("MMSMode")
                    assignment.MMSLeft = row.Item("MMSLeft")
                    assignment.MMSTop = row.Item("MMSTop")
                    assignment.MMSWidth = row.Item("MMSWidth")
                    assignment.MMSHeight = row.Item("MMSHeight")
                    assignment.MMSChannel = row.Item("MMSChannel") & ""
                    c.Add(assignment)
                End If
            Next
            Return c
        Catch ex As Exception
            LogEvent("Assignments: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If tbl IsNot Nothing Then tbl.Dispose()
            Catch exi As Exception
            End Try
        End Try
    End Function
#End Region

End Class
