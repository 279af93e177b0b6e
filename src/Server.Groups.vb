' Maintains groups and player-to-group memberships for a logged-on connection, and is compiled
' only when TRIAL is 0. The add, edit and delete methods check LoggedOn and validate the request
' against lists read back through Groups, GroupPlayers or Assignments. They then write tblGroups
' or tblGroupPlayers through an OleDbDataAdapter, whose OleDbCommandBuilder generates the INSERT,
' UPDATE or DELETE. Adds re-query the new row to fill DBID before _notify raises the event, so
' listeners receive the stored ID. DeleteGroup and SaveGroupPlayers call the per-item methods,
' which send their own notifications, and every method logs a failure under its own name and
' rethrows only the message.
#If TRIAL = 0 Then
Imports System.Runtime.Remoting
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Math
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Drawing
Imports System.Security.Cryptography

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer


#Region "Group"
    ''' <summary>
    ''' Inserts a group whose name is not already taken, reads back its generated ID into
    ''' value.DBID, then notifies and logs.
    ''' </summary>
    Public Sub AddGroup(ByVal ConnectionID As System.Guid, ByVal value As IServer.Group) Implements IServer.AddGroup
        Dim cb As OleDbCommandBuilder
        Dim cmd As OleDbCommand
        Dim adapt As OleDbDataAdapter
        Dim index As Integer
        Dim row As DataRow
        Dim table As DataTable
        Try
            ' Nothing is read or written for a connection that is not logged on; the exception is
            ' logged and rethrown by the Catch below like any other failure.
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim gr As Group

            ' Groups returns a 1-based VB Collection, so the loop runs from 1 to Count and is
            ' skipped when there are no groups.
            For index = 1 To Groups(ConnectionID).Count
                gr = CType(Groups(ConnectionID).Item(index), Group)

                ' The name check ignores case, so adding "team a" fails when "Team A" exists; this
                ' uniqueness is what lets the later SELECT by name find exactly the new row.
                If gr.Name.ToLower = value.Name.ToLower Then Throw New Exception("Group " & value.Name & " does already exists.")
            Next

            cmd = New OleDbCommand
            ' TableDirect reads the whole table, so Fill gives the DataTable the column schema
            ' that NewRow and the command builder's INSERT rely on.
            cmd.CommandType = CommandType.TableDirect
            cmd.CommandText = "tblgroups"
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            adapt = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(adapt)
            ' Brackets quote the table and column names in the generated SQL, so names such as
            ' Name and Description are always sent as identifiers.
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            table = New DataTable
            ' When the connection starts closed, Fill and Update open it only for their own
            ' duration, so each step works on a fresh connection.
            adapt.Fill(table)
            row = table.NewRow
            row("Name") = value.Name
            row("Description") = value.Description
            table.Rows.Add(row)
            ' Update sends one INSERT for the single row in Added state; the rows loaded by Fill
            ' are unchanged and produce no SQL.
            adapt.Update(table)
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            ' The same command object is reused for a second query, so the connection is replaced
            ' and its type switched back to Text before the parameterised SELECT.
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT * FROM tblgroups WHERE Name=?"
            ' OLE DB matches "?" placeholders by position, not by parameter name, so the order of
            ' AddWithValue calls must follow the order of the placeholders.
            cmd.Parameters.AddWithValue("Name", value.Name)
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            adapt = New OleDbDataAdapter(cmd)
            table = New DataTable
            adapt.Fill(table)
            ' Rows(0) throws if the insert left no matching row; the ID is stored before the
            ' notification so event listeners see it.
            value.DBID = CDbl(table.Rows(0).Item("ID"))
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            ' The notification is sent only after the row is committed; an exception here still
            ' reaches the Catch, although the row has already been written.
            _notify.GroupEvent(Me, Notifications.EventAction.Added, value)
            LogEvent("Group " & value.Name & " added", EventLogEntryType.Information, False, Me)
        Catch exp As Exception
            ' The new Exception keeps only the message, so callers across the remoting boundary
            ' never receive the original exception type or stack.
            LogEvent("AddGroup: " & exp.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(exp.Message)
        Finally
            ' Each Dispose has its own Try so that one failure cannot skip the others; any of
            ' these locals can still be Nothing if the method threw before it was created.
            Try
                If (table IsNot Nothing) Then table.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (cmd IsNot Nothing) Then cmd.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (adapt IsNot Nothing) Then adapt.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (cb IsNot Nothing) Then cb.Dispose()
            Catch exp As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Renames or re-describes an existing group, located by DBID rather than by name, so the name
    ''' itself may change.
    ''' </summary>
    Public Sub EditGroup(ByVal ConnectionID As System.Guid, ByVal value As IServer.Group) Implements IServer.EditGroup
        Dim cb As OleDbCommandBuilder
        Dim cmd As OleDbCommand
        Dim adapt As OleDbDataAdapter
        Dim row As DataRow
        Dim table As DataTable
        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim gfound As Boolean
            Dim gr As Group
            Dim c As Collection
            gfound = False
            c = Groups(ConnectionID)

            ' The group must be in this connection's Groups list; otherwise the call fails before
            ' the database is touched.
            For i As Integer = 1 To c.Count
                gr = CType(c.Item(i), Group)

                If gr.DBID = value.DBID Then
                    gfound = True
                    Exit For
                End If
            Next

            If gfound = False Then Throw New Exception("Group " & value.Name & " does not exist.")
            ' As in AddGroup, no other group may have the name, in any case.
            For Each gr In c
                If gr.DBID <> value.DBID AndAlso gr.Name.ToLower = value.Name.ToLower Then Throw New Exception("Group " & value.Name & " does already exists.")
            Next

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            ' The row is selected by its primary key, so the command builder can key the generated
            ' UPDATE on ID.
            cmd.CommandText = "SELECT * FROM tblGroups WHERE ID=" & value.DBID
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            adapt = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(adapt)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            table = New DataTable
            adapt.Fill(table)
            ' Rows(0) throws if the group has been removed from the table since the Groups list
            ' was read.
            row = table.Rows(0)
            row("Name") = value.Name
            row("Description") = value.Description
            ' Only the Name and Description columns were changed, and Update sends them as one
            ' UPDATE for this row.
            adapt.Update(table)
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            _notify.GroupEvent(Me, Notifications.EventAction.Changed, value)
            LogEvent("Group " & value.Name & " changed", EventLogEntryType.Information, False, Me)
        Catch exp As Exception
            LogEvent("EditGroup: " & exp.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(exp.Message)
        Finally
            Try
                If (table IsNot Nothing) Then table.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (cmd IsNot Nothing) Then cmd.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (adapt IsNot Nothing) Then adapt.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (cb IsNot Nothing) Then cb.Dispose()
            Catch exp As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a group after first deleting every assignment and membership that names it, so no
    ''' dependent row is left pointing at the group.
    ''' </summary>
    Public Sub DeleteGroup(ByVal ConnectionID As System.Guid, ByVal value As IServer.Group) Implements IServer.DeleteGroup
        Dim cb As OleDbCommandBuilder
        Dim cmd As OleDbCommand
        Dim adapt As OleDbDataAdapter
        Dim row As DataRow
        Dim table As DataTable
        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim gfound As Boolean
            Dim gr As Group
            Dim c As Collection
            gfound = False
            c = Groups(ConnectionID)

            For i As Integer = 1 To c.Count
                gr = CType(c.Item(i), Group)

                If gr.DBID = value.DBID Then
                    gfound = True
                    Exit For
                End If
            Next

            ' The existence check uses DBID, but the dependent rows below are matched by group
            ' name.
            If gfound = False Then Throw New Exception("Group " & value.Name & " does not exist.")

            '''''''''''''''' REMOVE ASSIGNMENTS & GROUPPLAYERS
            Dim a As Assignment
            Dim gp As GroupPlayer
            Dim col As Collection
            col = Assignments(ConnectionID)

            ' The match uses an exact, case-sensitive "=" on the name; each DeleteAssignment call
            ' checks logon itself and raises its own notification.
            For Each a In col
                If value.Name = a.Group Then
                    DeleteAssignment(ConnectionID, a)
                End If
            Next
            col = GroupPlayers(ConnectionID)

            ' Memberships are removed through DeleteGroupPlayer, so each removal is logged and
            ' raises a Deleted GroupPlayer event before the group's own event.
            For Each gp In col
                If value.Name = gp.Group Then
                    DeleteGroupPlayer(ConnectionID, gp)
                End If
            Next

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT * FROM tblGroups WHERE ID=" & value.DBID
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            adapt = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(adapt)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            table = New DataTable
            adapt.Fill(table)
            row = table.Rows(0)
            ' Delete only marks the row; the DELETE statement is issued by the Update that
            ' follows.
            row.Delete()
            adapt.Update(table)
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            _notify.GroupEvent(Me, Notifications.EventAction.Deleted, value)
            LogEvent("Group " & value.Name & " deleted", EventLogEntryType.Information, False, Me)
        Catch exp As Exception
            LogEvent("DeleteGroup: " & exp.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(exp.Message)
        Finally
            Try
                If (table IsNot Nothing) Then table.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (cmd IsNot Nothing) Then cmd.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (adapt IsNot Nothing) Then adapt.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (cb IsNot Nothing) Then cb.Dispose()
            Catch exp As Exception

            End Try
        End Try
    End Sub
#End Region

#Region "GroupPlayer"
    ''' <summary>
    ''' Makes the group's membership match value, treating it as a collection of player names:
    ''' members not in value are removed, and names without a membership are added.
    ''' </summary>
    Public Sub SaveGroupPlayers(ByVal ConnectionID As System.Guid, ByVal group As IServer.Group, ByVal value As Microsoft.VisualBasic.Collection) Implements IServer.SaveGroupPlayers
        Try
            Dim groupPlayerList As Collection

            Dim member As GroupPlayer
            Dim playerNames As IEnumerator
            Dim newMember As GroupPlayer
            Dim found As Boolean
            Dim i As Integer

            ' The enumerator yields value's items, while Contains below looks up value's keys, so
            ' each player name must be both the key and the item.
            playerNames = value.GetEnumerator
            ' GroupPlayers checks logon itself, so a caller that is not logged on fails here
            ' before any change is made.
            groupPlayerList = GroupPlayers(ConnectionID, group.DBID)
            found = False

            ' Example: members Ann and Bob with value holding Bob and Cy deletes Ann here, adds Cy
            ' below and leaves Bob untouched.
            For Each member In groupPlayerList
                If Not (value.Contains(member.Player)) Then
                    DeleteGroupPlayer(ConnectionID, member)
                End If
            Next

            While playerNames.MoveNext
                found = False

                ' groupPlayerList was read before the deletions above, but the removed members are
                ' never in value, so keeping them in the list cannot stop an add.
                For i = 1 To groupPlayerList.Count
                    If groupPlayerList(i).player = playerNames.Current Then
                        found = True
                    End If
                Next

                ' A new membership is built from group.Name rather than its DBID, because
                ' AddGroupPlayer resolves IDs from names.
                If Not found Then
                    newMember = New GroupPlayer
                    newMember.Group = group.Name
                    newMember.Player = playerNames.Current
                    AddGroupPlayer(ConnectionID, newMember)
                End If
            End While
        Catch exp As Exception
            LogEvent("SaveGroupPlayers: " & exp.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(exp.Message)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Returns every membership in the database as GroupPlayer objects in an unkeyed, 1-based
    ''' Collection.
    ''' </summary>
    Public Function GroupPlayers(ByVal ConnectionID As System.Guid) As Microsoft.VisualBasic.Collection Implements IServer.GroupPlayers
        Dim dt As DataTable
        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            GroupPlayers = New Collection
            ' The inner joins drop any membership whose group or player row no longer exists, so
            ' only resolvable pairs are returned.
            dt = Database.GetDataText(_DatabaseConnstr, "tblgroupplayers", _
                        "SELECT TblGroupPlayers.ID, TblGroups.ID AS GroupID, TblGroups.Name AS [Group], TblPlayers.ID AS PlayerID, TblPlayers.Name " & _
                        "AS Player FROM (TblGroupPlayers INNER JOIN TblGroups ON TblGroupPlayers.GroupID = TblGroups.ID) INNER JOIN TblPlayers ON " & _
                        "TblGroupPlayers.PlayerID = TblPlayers.ID")

            For Each dr As DataRow In dt.Rows
                Dim gp As New GroupPlayer

                gp.DBID = CDbl(dr.Item("ID"))
                ' Appending "" turns a DBNull into an empty string.
                gp.Group = dr.Item("Group") & ""
                gp.Player = dr.Item("Player") & ""

                GroupPlayers.Add(gp)
            Next

            Return GroupPlayers
        Catch exp As Exception
            LogEvent("GroupPlayers: " & exp.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(exp.Message)
        Finally
            Try
                If (dt IsNot Nothing) Then dt.Dispose()
            Catch exp As Exception

            End Try
        End Try

    End Function
    ''' <summary>
    ''' Same query as the overload above, filtered to a single group ID; an unknown ID returns an
    ''' empty Collection.
    ''' </summary>
    Public Function GroupPlayers(ByVal ConnectionID As System.Guid, ByVal groupid As Double) As Microsoft.VisualBasic.Collection Implements IServer.GroupPlayers
        Dim dt As DataTable
        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            GroupPlayers = New Collection
            dt = Database.GetDataText(_DatabaseConnstr, "tblgroupplayers", _
                        "SELECT TblGroupPlayers.ID, TblGroups.ID AS GroupID, TblGroups.Name AS [Group], TblPlayers.ID AS PlayerID, TblPlayers.Name " & _
                        "AS Player FROM (TblGroupPlayers INNER JOIN TblGroups ON TblGroupPlayers.GroupID = TblGroups.ID) INNER JOIN TblPlayers ON " & _
                        "TblGroupPlayers.PlayerID = TblPlayers.ID WHERE GroupID=" & groupid)

            For Each dr As DataRow In dt.Rows
                Dim gp As New GroupPlayer

                gp.DBID = CDbl(dr.Item("ID"))
                ' Appending "" turns a DBNull name into an empty string here too.
                gp.Group = dr.Item("Group") & ""
                gp.Player = dr.Item("Player") & ""

                GroupPlayers.Add(gp)
            Next

            Return GroupPlayers
        Catch exp As Exception
            LogEvent("GroupPlayers: " & exp.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(exp.Message)
        Finally
            Try
                If (dt IsNot Nothing) Then dt.Dispose()
            Catch exp As Exception

            End Try
        End Try
    End Function

    ''' <summary>
    ''' Adds one player to one group by name, rejecting a pair that already exists regardless of
    ''' case, then reads back the new row's ID.
    ''' </summary>
    Public Sub AddGroupPlayer(ByVal ConnectionID As System.Guid, ByVal value As IServer.GroupPlayer) Implements IServer.AddGroupPlayer
        Dim cb As OleDbCommandBuilder
        Dim cmd As OleDbCommand
        Dim adapt As OleDbDataAdapter
        Dim index As Integer
        Dim row As DataRow
        Dim table As DataTable
        Dim GroupID, PlayerID As Double
        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim gp As GroupPlayer
            ' Both names are converted to database IDs first, because tblGroupPlayers stores only
            ' GroupID and PlayerID.
            GroupID = GetGroupID(value.Group)
            PlayerID = GetPlayerID(value.Player)

            ' Only the target group's memberships are fetched, and the player name is compared
            ' with ToLower, so "ann" is rejected when "Ann" is already a member.
            For index = 1 To GroupPlayers(ConnectionID, GroupID).Count
                gp = CType(GroupPlayers(ConnectionID, GroupID).Item(index), GroupPlayer)

                If gp.Group.ToLower = value.Group.ToLower And gp.Player.ToLower = value.Player.ToLower Then Throw New Exception("Player " & value.Player & " already belongs to group.")
            Next

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.TableDirect
            cmd.CommandText = "tblgroupplayers"
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            adapt = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(adapt)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            table = New DataTable
            adapt.Fill(table)
            row = table.NewRow
            row("GroupID") = GroupID
            row("PlayerID") = PlayerID
            table.Rows.Add(row)
            adapt.Update(table)
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.CommandType = CommandType.Text
            ' The new row is found again by joining on both names; the duplicate check above
            ' ensures at most one such pair exists.
            cmd.CommandText = "SELECT TblGroupPlayers.ID, TblGroups.ID AS GroupID, TblGroups.Name AS [Group], TblPlayers.ID AS PlayerID, TblPlayers.Name " & _
                        "AS Player FROM (TblGroupPlayers INNER JOIN TblGroups ON TblGroupPlayers.GroupID = TblGroups.ID) INNER JOIN TblPlayers ON " & _
                        "TblGroupPlayers.PlayerID = TblPlayers.ID WHERE TblGroups.Name=? AND tblPlayers.Name=?"
            ' Group name first, then player name, matching the positional order of the two "?"
            ' placeholders.
            cmd.Parameters.AddWithValue("GroupName", value.Group)
            cmd.Parameters.AddWithValue("PlayerName", value.Player)
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            adapt = New OleDbDataAdapter(cmd)
            table = New DataTable
            adapt.Fill(table)
            value.DBID = CDbl(table.Rows(0).Item("ID"))
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            _notify.GroupPlayerEvent(Me, Notifications.EventAction.Added, value)
            LogEvent("Player " & value.Player & " added to group " & value.Group, EventLogEntryType.Information, False, Me)
        Catch exp As Exception
            LogEvent("AddGroupPlayer: " & exp.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(exp.Message)
        Finally
            Try
                If (table IsNot Nothing) Then table.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (cmd IsNot Nothing) Then cmd.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (adapt IsNot Nothing) Then adapt.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (cb IsNot Nothing) Then cb.Dispose()
            Catch exp As Exception

            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Removes one membership, located by DBID within the group named in value, and brackets the
    ''' whole call with debug log entries.
    ''' </summary>
    Public Sub DeleteGroupPlayer(ByVal ConnectionID As System.Guid, ByVal value As IServer.GroupPlayer) Implements IServer.DeleteGroupPlayer
        Dim cb As OleDbCommandBuilder
        Dim cmd As OleDbCommand
        Dim adapt As OleDbDataAdapter
        Dim row As DataRow
        Dim table As DataTable
        Dim GroupID As Double
        Try
            LogDebug("DeleteGroupPlayer")

            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            ' The group name is resolved to an ID so that only that group's memberships are
            ' searched.
            GroupID = GetGroupID(value.Group)

            Dim gfound As Boolean
            Dim gp As GroupPlayer
            Dim c As Collection
            gfound = False
            c = GroupPlayers(ConnectionID, GroupID)

            For i As Integer = 1 To c.Count
                gp = CType(c.Item(i), GroupPlayer)

                If gp.DBID = value.DBID Then
                    gfound = True
                    Exit For
                End If
            Next

            ' A membership that exists under a different group still fails here, because only the
            ' named group's list is searched.
            If gfound = False Then Throw New Exception("Player " & value.Player & " does not exist in group " & value.Group & ".")

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT * FROM tblGroupPlayers WHERE ID=" & value.DBID
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            adapt = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(adapt)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            table = New DataTable
            adapt.Fill(table)
            row = table.Rows(0)
            row.Delete()
            adapt.Update(table)
            _notify.GroupPlayerEvent(Me, Notifications.EventAction.Deleted, value)
            LogEvent("Player " & value.Player & " deleted from group " & value.Group, EventLogEntryType.Information, False, Me)
        Catch exp As Exception
            LogEvent("DeleteGroupPlayer: " & exp.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(exp.Message)
        Finally
            ' This runs on both success and failure, so every "DeleteGroupPlayer" debug entry is
            ' paired with an "ended" entry.
            LogDebug("DeleteGroupPlayer ended")
            Try
                If (table IsNot Nothing) Then table.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (cmd IsNot Nothing) Then cmd.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (adapt IsNot Nothing) Then adapt.Dispose()
            Catch exp As Exception

            End Try
            Try
                If (cb IsNot Nothing) Then cb.Dispose()
            Catch exp As Exception

            End Try
        End Try
    End Sub
#End Region

End Class
#End If
