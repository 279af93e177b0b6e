#Region " Imports "

Imports System.Data.OleDb

#End Region

Partial Public Class Server
	Inherits MarshalByRefObject
	Implements IServer

#Region " Ticker Functions "

	''' <summary>
	''' Removes a ticker only after it is confirmed in the list for this connection. Matching
	''' assignments are removed first, then the ticker's own row is deleted, and listeners are
	''' notified. Ticker info is reloaded last, so the in-memory state reflects the delete.
	''' </summary>
	Public Sub DeleteTicker(ByVal ConnectionID As System.Guid, ByVal value As IServer.Ticker) Implements IServer.DeleteTicker
		Dim myOleDbCommand As OleDbCommand = Nothing
		Dim myOleDbDataAdapter As OleDbDataAdapter = Nothing
		Dim myOleDbCommandBuilder As OleDbCommandBuilder = Nothing
		Dim myOleDbDataTable As DataTable = Nothing

		Try
			' check if logged in
			If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")


			' The existence check compares DBID, but the assignment cleanup below matches on the
			' ticker's Name. Both values on the passed ticker must agree with the stored ones.
			Dim found As Boolean = False
			For Each myTicker As Ticker In Tickers(ConnectionID)
				If myTicker.DBID = value.DBID Then
					found = True
					Exit For
				End If
			Next

			' Stops before anything is deleted. An unknown ticker therefore leaves its assignments
			' and the database untouched.
			If Not found Then Throw New Exception("Ticker " & value.Name & " does not exist.")


			' loop assignments and remove ticker from assignments
			For Each myAssignment As Assignment In Assignments(ConnectionID)
				' Only assignments of the Ticker type are touched. Other assignment types never
				' name a ticker, so their Ticker field is not compared.
				If myAssignment.Type = AssignmentType.Ticker Then
					If value.Name = myAssignment.Ticker Then
						' delete assignment
						DeleteAssignment(ConnectionID, myAssignment)
					End If
				End If
			Next

			' verwijder wl uit DB
			myOleDbCommand = New OleDbCommand()

			' Selecting the single row by ID gives the adapter a one-row table to mark as deleted.
			' The command builder derives the DELETE statement from this SELECT.
			myOleDbCommand.CommandType = CommandType.Text
			myOleDbCommand.CommandText = "SELECT * FROM tbltickers WHERE ID=?"
			myOleDbCommand.Parameters.AddWithValue("@ID", value.DBID)
			myOleDbCommand.Connection = New OleDbConnection(_DatabaseConnstr)

			myOleDbDataAdapter = New OleDbDataAdapter(myOleDbCommand)
			myOleDbCommandBuilder = New OleDbCommandBuilder(myOleDbDataAdapter)
			' Bracket quoting makes the generated DELETE wrap table and column names in [ ], so
			' names that clash with reserved words still parse.
			myOleDbCommandBuilder.QuotePrefix = "["
			myOleDbCommandBuilder.QuoteSuffix = "]"

			myOleDbDataTable = New DataTable()
			myOleDbDataAdapter.Fill(myOleDbDataTable)

			' If no row has this ID, Rows(0) throws. The catch below then logs the error and
			' rethrows it, and no notification is sent.
			Dim myDataRow As DataRow = myOleDbDataTable.Rows(0)
			myDataRow.Delete()

			' Update sends the pending row deletion to the database through the builder-generated
			' DELETE.
			myOleDbDataAdapter.Update(myOleDbDataTable)

			myOleDbCommand.Connection.Close()
			myOleDbCommand.Connection.Dispose()

			' The notification goes out only after the database delete has succeeded. A failure
			' before this line never raises a Deleted event.
			_notify.TickerEvent(Me, Notifications.EventAction.Deleted, value)
			LogEvent("Ticker " & value.Name & " deleted", EventLogEntryType.Information, False, Me)

			' load ticker info
			LoadTickerInfo()

		Catch ex As Exception
			' Every failure is logged with the method name as prefix and rethrown as a plain
			' Exception. Callers get only the message text, not the original exception type.
			LogEvent("DeleteTicker: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			' Each object is disposed in its own Try, so a failing Dispose cannot skip the ones
			' after it.
			Try
				If myOleDbDataTable IsNot Nothing Then myOleDbDataTable.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbCommand IsNot Nothing Then myOleDbCommand.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbDataAdapter IsNot Nothing Then myOleDbDataAdapter.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbCommandBuilder IsNot Nothing Then myOleDbCommandBuilder.Dispose()
			Catch ex As Exception
			End Try
		End Try
	End Sub
#End Region

#Region " Text Message Functions "

	''' <summary>
	''' Builds a Collection of TextMessage objects, one per database row, sorted by title. It throws
	''' if the connection is not logged on.
	''' </summary>
	Public Function TextMessages(ByVal ConnectionID As System.Guid) As Collection Implements IServer.TextMessages
		Dim myOleDbDataTable As DataTable = Nothing

		Try
			If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
			Dim myCollection As New Collection()

			myOleDbDataTable = Database.GetDataText(_DatabaseConnstr, "tblTextMessage", "select * from tblTextMessages order by title")

			Dim myDataRow As DataRow
			For Each myDataRow In myOleDbDataTable.Rows
				Dim myTextMessage As New TextMessage
				myTextMessage.DBID = myDataRow("ID")
				' Concatenating with "" turns a DBNull title or message into an empty string
				' instead of failing the assignment.
				myTextMessage.Title = myDataRow("Title") & ""
				myTextMessage.Message = myDataRow("Message") & ""
				' SendAt and the three flags are assigned without the "" guard, so these columns
				' must hold values. A DBNull in any of them fails the conversion and aborts the
				' whole list.
				myTextMessage.SendAt = myDataRow("SendAt")
				myTextMessage.AutoClose = myDataRow("AutoClose")
				myTextMessage.RequestAcknowledgement = myDataRow("RequestAcknowledgement")
				myTextMessage.UserClose = myDataRow("UserClose")

				myCollection.Add(myTextMessage)
			Next

			Return myCollection

		Catch ex As Exception
			LogEvent("TextMessages: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			Try
				If myOleDbDataTable IsNot Nothing Then myOleDbDataTable.Dispose()
			Catch ex As Exception
			End Try
		End Try

	End Function

	''' <summary>
	''' Inserts a new text message using the DBID supplied by the caller. It then reads the row back
	''' by that ID and notifies listeners with the stored values.
	''' </summary>
	Public Sub AddTextMessage(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessage) Implements IServer.AddTextMessage
		Dim myOleDbCommand As OleDbCommand = Nothing
		Dim myOleDbDataAdapter As OleDbDataAdapter = Nothing
		Dim myOleDbCommandBuilder As OleDbCommandBuilder = Nothing
		Dim myOleDbDataTable As DataTable = Nothing

		Try
			' check if logged in
			If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")


			' add text message to DB
			myOleDbCommand = New OleDbCommand()

			' TableDirect loads the whole table, which gives NewRow the full column layout and
			' lets the command builder generate the INSERT.
			myOleDbCommand.CommandType = CommandType.TableDirect
			myOleDbCommand.CommandText = "tblTextMessages"
			myOleDbCommand.Connection = New OleDbConnection(_DatabaseConnstr)

			myOleDbDataAdapter = New OleDbDataAdapter(myOleDbCommand)
			myOleDbCommandBuilder = New OleDbCommandBuilder(myOleDbDataAdapter)
			myOleDbCommandBuilder.QuotePrefix = "["
			myOleDbCommandBuilder.QuoteSuffix = "]"

			myOleDbDataTable = New DataTable()
			myOleDbDataAdapter.Fill(myOleDbDataTable)

			' NewRow copies the schema that Fill loaded. Column names set here must exist in
			' tblTextMessages, or the assignment throws before anything is written.
			Dim myDataRow As DataRow = myOleDbDataTable.NewRow()
			myDataRow("ID") = value.DBID
			myDataRow("Title") = value.Title & ""
			myDataRow("Message") = value.Message & ""
			myDataRow("SendAt") = value.SendAt
			myDataRow("AutoClose") = value.AutoClose
			myDataRow("RequestAcknowledgement") = value.RequestAcknowledgement
			myDataRow("UserClose") = value.UserClose

			myOleDbDataTable.Rows.Add(myDataRow)

			' The INSERT runs here. A duplicate ID or a constraint violation fails at this point,
			' and the re-read below is skipped.
			myOleDbDataAdapter.Update(myOleDbDataTable)

			myOleDbCommand.Connection.Close()
			myOleDbCommand.Connection.Dispose()

			' The same command object is reused for a parameterised SELECT. Parameters are cleared
			' first so the new query has exactly one placeholder value.
			myOleDbCommand.CommandType = CommandType.Text
			myOleDbCommand.CommandText = "SELECT * FROM tblTextMessages WHERE ID=?"
			myOleDbCommand.Parameters.Clear()
			' The ID is bound as a string. The provider then converts it to match the column type
			' in the WHERE comparison.
			myOleDbCommand.Parameters.AddWithValue("@ID", CStr(value.DBID))
			myOleDbCommand.Connection = New OleDbConnection(_DatabaseConnstr)
			myOleDbDataAdapter = New OleDbDataAdapter(myOleDbCommand)
			myOleDbDataTable = New DataTable()
			myOleDbDataAdapter.Fill(myOleDbDataTable)
			' DBID is reloaded from the stored row. Because the insert wrote value.DBID, this
			' reads back the ID the database actually kept for that row.
			value.DBID = myOleDbDataTable.Rows(0).Item("ID")

			myOleDbCommand.Connection.Close()
			myOleDbCommand.Connection.Dispose()

			' Listeners receive the caller's value object with its DBID taken from the re-read.
			_notify.TextMessageEvent(Me, Notifications.EventAction.Added, value)
			LogEvent("TextMessage " & value.Title & " added", EventLogEntryType.Information, False, Me)

		Catch ex As Exception
			LogEvent("AddTextMessage: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			Try
				If myOleDbDataTable IsNot Nothing Then myOleDbDataTable.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbCommand IsNot Nothing Then myOleDbCommand.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbDataAdapter IsNot Nothing Then myOleDbDataAdapter.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbCommandBuilder IsNot Nothing Then myOleDbCommandBuilder.Dispose()
			Catch ex As Exception
			End Try
		End Try
	End Sub

	''' <summary>
	''' Updates every column of an existing text message, looked up by DBID. It then raises a
	''' Changed notification.
	''' </summary>
	Public Sub EditTextMessage(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessage) Implements IServer.EditTextMessage
		Dim myOleDbCommand As OleDbCommand = Nothing
		Dim myOleDbDataAdapter As OleDbDataAdapter = Nothing
		Dim myOleDbCommandBuilder As OleDbCommandBuilder = Nothing
		Dim myOleDbDataTable As DataTable = Nothing

		Try
			' check if logged in
			If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")


			' The existence check reloads the full message list through TextMessages. That call
			' also repeats the logon check and reads every row, not just the target one.
			Dim found As Boolean = False
			For Each text As TextMessage In TextMessages(ConnectionID)
				If text.DBID = value.DBID Then
					found = True
					Exit For
				End If
			Next

			' A missing DBID ends the edit here, before any database connection is opened for the
			' update.
			If Not found Then Throw New Exception("TextMessage " & value.Title & " does not exist.")


			' edit wl in DB
			myOleDbCommand = New OleDbCommand()

			myOleDbCommand.CommandType = CommandType.Text
			myOleDbCommand.CommandText = "SELECT * FROM tblTextMessages WHERE ID=?"
			myOleDbCommand.Parameters.AddWithValue("@ID", value.DBID)
			myOleDbCommand.Connection = New OleDbConnection(_DatabaseConnstr)

			myOleDbDataAdapter = New OleDbDataAdapter(myOleDbCommand)
			myOleDbCommandBuilder = New OleDbCommandBuilder(myOleDbDataAdapter)
			myOleDbCommandBuilder.QuotePrefix = "["
			myOleDbCommandBuilder.QuoteSuffix = "]"

			myOleDbDataTable = New DataTable()
			myOleDbDataAdapter.Fill(myOleDbDataTable)

			' The row fetched by ID is overwritten field by field. The command builder turns the
			' changed row into an UPDATE keyed on the original values.
			Dim myDataRow As DataRow = myOleDbDataTable.Rows(0)
			myDataRow("ID") = value.DBID
			myDataRow("Title") = value.Title & ""
			myDataRow("Message") = value.Message & ""
			myDataRow("SendAt") = value.SendAt
			myDataRow("AutoClose") = value.AutoClose
			myDataRow("RequestAcknowledgement") = value.RequestAcknowledgement
			myDataRow("UserClose") = value.UserClose

			' Only modified rows are sent. If every field equals the stored value, the row may
			' still be marked modified because each column was assigned.
			myOleDbDataAdapter.Update(myOleDbDataTable)

			myOleDbCommand.Connection.Close()
			myOleDbCommand.Connection.Dispose()

			_notify.TextMessageEvent(Me, Notifications.EventAction.Changed, value)
			LogEvent("TextMessage " & value.Title & " changed", EventLogEntryType.Information, False, Me)

		Catch ex As Exception
			LogEvent("EditTextMessage: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			Try
				If myOleDbDataTable IsNot Nothing Then myOleDbDataTable.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbCommand IsNot Nothing Then myOleDbCommand.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbDataAdapter IsNot Nothing Then myOleDbDataAdapter.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbCommandBuilder IsNot Nothing Then myOleDbCommandBuilder.Dispose()
			Catch ex As Exception
			End Try
		End Try
	End Sub

	''' <summary>
	''' Deletes one text message by DBID after confirming it exists, notifies listeners, and reloads
	''' ticker info.
	''' </summary>
	Public Sub DeleteTextMessage(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessage) Implements IServer.DeleteTextMessage
		Dim myOleDbCommand As OleDbCommand = Nothing
		Dim myOleDbDataAdapter As OleDbDataAdapter = Nothing
		Dim myOleDbCommandBuilder As OleDbCommandBuilder = Nothing
		Dim myOleDbDataTable As DataTable = Nothing

		Try
			' check if logged in
			If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")


			Dim found As Boolean = False
			For Each text As TextMessage In TextMessages(ConnectionID)
				If text.DBID = value.DBID Then
					found = True
					Exit For
				End If
			Next

			' Unlike the edit path, this message reports the DBID rather than the title.
			If Not found Then Throw New Exception("TextMessage " & value.DBID & " does not exist.")


			' verwijder wl uit DB
			myOleDbCommand = New OleDbCommand()

			myOleDbCommand.CommandType = CommandType.Text
			myOleDbCommand.CommandText = "SELECT * FROM tblTextMessages WHERE ID=?"
			myOleDbCommand.Parameters.AddWithValue("@ID", value.DBID)
			myOleDbCommand.Connection = New OleDbConnection(_DatabaseConnstr)

			myOleDbDataAdapter = New OleDbDataAdapter(myOleDbCommand)
			myOleDbCommandBuilder = New OleDbCommandBuilder(myOleDbDataAdapter)
			myOleDbCommandBuilder.QuotePrefix = "["
			myOleDbCommandBuilder.QuoteSuffix = "]"

			myOleDbDataTable = New DataTable()
			myOleDbDataAdapter.Fill(myOleDbDataTable)

			' The single matched row is marked deleted. Update below turns that mark into a DELETE
			' statement.
			Dim myDataRow As DataRow = myOleDbDataTable.Rows(0)
			myDataRow.Delete()

			myOleDbDataAdapter.Update(myOleDbDataTable)

			myOleDbCommand.Connection.Close()
			myOleDbCommand.Connection.Dispose()

			_notify.TextMessageEvent(Me, Notifications.EventAction.Deleted, value)
			LogEvent("TextMessage " & value.Title & " deleted", EventLogEntryType.Information, False, Me)

			' load ticker info
			LoadTickerInfo()

		Catch ex As Exception
			LogEvent("DeleteTextMessage: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			Try
				If myOleDbDataTable IsNot Nothing Then myOleDbDataTable.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbCommand IsNot Nothing Then myOleDbCommand.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbDataAdapter IsNot Nothing Then myOleDbDataAdapter.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbCommandBuilder IsNot Nothing Then myOleDbCommandBuilder.Dispose()
			Catch ex As Exception
			End Try
		End Try
	End Sub

	''' <summary>
	''' Records a delivery stage for every assignment of the given message that belongs to the
	''' calling player. Each matched assignment is then saved through EditTextMessageAssignment.
	''' </summary>
	Public Sub StatusTextMessage(ByVal ConnectionID As System.Guid, ByVal TextMessageID As Double, ByVal Type As Double) Implements IServer.StatusTextMessage
		Try
			' Only player-application connections are accepted here. The loop below calls
			' TextMessageAssignments, which also requires LoggedOn for the same connection.
			If Not _playerapplications.Contains(ConnectionID) Then Throw New Exception("You are not logged on.")
			Dim playername As String = CType(_playerapplications(ConnectionID), ConnectionInfo).Name

			' The calling player reports that the message has arrived (1), been displayed (2),
			' acknowledged (3) or closed (4); that date of its assignment becomes now.
			For Each assignment As TextMessageAssignment In TextMessageAssignments(ConnectionID)
				' Player names are compared in lower case, so "Lobby" and "lobby" match the same
				' assignment.
				If assignment.TextMessageID = TextMessageID AndAlso assignment.Player.ToLower = playername.ToLower Then
					' Type is a Double, so 3.0 selects Case 3 and stamps Acknowledged with Now. A
					' value such as 2.5 or 5 matches no case, yet the assignment is still saved
					' with its dates unchanged.
					Select Case Type
						Case 1
							assignment.Arrived = Now
						Case 2
							assignment.Displayed = Now
						Case 3
							assignment.Acknowledged = Now
						Case 4
							assignment.Closed = Now
					End Select
					' Saving inside the loop writes each matching assignment in turn. Each save
					' repeats the logon check, the player-ID lookup and a full reload of
					' assignments for its existence check.
					EditTextMessageAssignment(ConnectionID, assignment)
				End If
			Next
		Catch ex As Exception
			LogEvent("StatusTextMessage: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		End Try
	End Sub

#End Region

#Region " Text Message Assignment Functions "

	''' <summary>
	''' Builds a Collection of assignments ordered by ID. The stored player ID is translated to a
	''' player name for every row.
	''' </summary>
	Public Function TextMessageAssignments(ByVal ConnectionID As System.Guid) As Collection Implements IServer.TextMessageAssignments
		Dim myOleDbDataTable As DataTable = Nothing

		Try
			If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
			Dim myCollection As New Collection()

			myOleDbDataTable = Database.GetDataText(_DatabaseConnstr, "tblTextMessageAssignments", "select * from tblTextMessageAssignments order by ID")

			Dim myDataRow As DataRow
			For Each myDataRow In myOleDbDataTable.Rows
				Dim myTextMessageAssignment As New TextMessageAssignment
				myTextMessageAssignment.DBID = myDataRow("ID")
				myTextMessageAssignment.TextMessageID = myDataRow("TextMessageID")
				' niet de ID van de player opslaan, maar de naam
				myTextMessageAssignment.Player = GetPlayerName(myDataRow("PlayerID")) & ""
				' The four status dates are assigned directly, so these columns must be non-null.
				' A DBNull in any of them fails the conversion and aborts the list.
				myTextMessageAssignment.Arrived = myDataRow("Arrived")
				myTextMessageAssignment.Displayed = myDataRow("Displayed")
				myTextMessageAssignment.Acknowledged = myDataRow("Acknowledged")
				myTextMessageAssignment.Closed = myDataRow("Closed")

				myCollection.Add(myTextMessageAssignment)
			Next

			Return myCollection

		Catch ex As Exception
			LogEvent("TextMessageAssignments: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			Try
				If myOleDbDataTable IsNot Nothing Then myOleDbDataTable.Dispose()
			Catch ex As Exception
			End Try
		End Try

	End Function

	''' <summary>
	''' Inserts a new assignment, converting the player name back to an ID. It re-reads the row by
	''' DBID and notifies listeners.
	''' </summary>
	Public Sub AddTextMessageAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessageAssignment) Implements IServer.AddTextMessageAssignment
		Dim myOleDbCommand As OleDbCommand = Nothing
		Dim myOleDbDataAdapter As OleDbDataAdapter = Nothing
		Dim myOleDbCommandBuilder As OleDbCommandBuilder = Nothing
		Dim myOleDbDataTable As DataTable = Nothing

		Try
			' check if logged in
			If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")


			' get player ID
			Dim playerID As Double = Me.GetPlayerID(value.Player)

			' add text message assignment to DB
			myOleDbCommand = New OleDbCommand()

			myOleDbCommand.CommandType = CommandType.TableDirect
			myOleDbCommand.CommandText = "tblTextMessageAssignments"
			myOleDbCommand.Connection = New OleDbConnection(_DatabaseConnstr)

			myOleDbDataAdapter = New OleDbDataAdapter(myOleDbCommand)
			myOleDbCommandBuilder = New OleDbCommandBuilder(myOleDbDataAdapter)
			myOleDbCommandBuilder.QuotePrefix = "["
			myOleDbCommandBuilder.QuoteSuffix = "]"

			myOleDbDataTable = New DataTable()
			myOleDbDataAdapter.Fill(myOleDbDataTable)

			Dim myDataRow As DataRow = myOleDbDataTable.NewRow()
			myDataRow("ID") = value.DBID
			myDataRow("TextMessageID") = value.TextMessageID
			' The database stores the numeric player ID, while callers work with names; see
			' TextMessageAssignments for the reverse mapping.
			myDataRow("PlayerID") = playerID
			myDataRow("Arrived") = value.Arrived
			myDataRow("Displayed") = value.Displayed
			myDataRow("Acknowledged") = value.Acknowledged
			myDataRow("Closed") = value.Closed

			myOleDbDataTable.Rows.Add(myDataRow)

			myOleDbDataAdapter.Update(myOleDbDataTable)

			myOleDbCommand.Connection.Close()
			myOleDbCommand.Connection.Dispose()

			myOleDbCommand.CommandType = CommandType.Text
			myOleDbCommand.CommandText = "SELECT * FROM tblTextMessageAssignments WHERE ID=?"
			myOleDbCommand.Parameters.Clear()
			' As in AddTextMessage, the ID is bound as a string for the read-back query.
			myOleDbCommand.Parameters.AddWithValue("@ID", CStr(value.DBID))
			myOleDbCommand.Connection = New OleDbConnection(_DatabaseConnstr)
			myOleDbDataAdapter = New OleDbDataAdapter(myOleDbCommand)
			myOleDbDataTable = New DataTable()
			myOleDbDataAdapter.Fill(myOleDbDataTable)
			' The DBID is refreshed from the stored row before it is used in the notification and
			' log entry below.
			value.DBID = myOleDbDataTable.Rows(0).Item("ID")

			myOleDbCommand.Connection.Close()
			myOleDbCommand.Connection.Dispose()

			_notify.TextMessageAssignmentEvent(Me, Notifications.EventAction.Added, value)
			LogEvent("TextMessageAssignment " & value.DBID & " added", EventLogEntryType.Information, False, Me)

		Catch ex As Exception
			LogEvent("AddTextMessageAssignment: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			Try
				If myOleDbDataTable IsNot Nothing Then myOleDbDataTable.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbCommand IsNot Nothing Then myOleDbCommand.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbDataAdapter IsNot Nothing Then myOleDbDataAdapter.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbCommandBuilder IsNot Nothing Then myOleDbCommandBuilder.Dispose()
			Catch ex As Exception
			End Try
		End Try
	End Sub

	''' <summary>
	''' Updates an existing assignment, resolving the player name to an ID first. It confirms the
	''' DBID exists, then rewrites every column.
	''' </summary>
	Public Sub EditTextMessageAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessageAssignment) Implements IServer.EditTextMessageAssignment
		Dim myOleDbCommand As OleDbCommand = Nothing
		Dim myOleDbDataAdapter As OleDbDataAdapter = Nothing
		Dim myOleDbCommandBuilder As OleDbCommandBuilder = Nothing
		Dim myOleDbDataTable As DataTable = Nothing

		Try
			' check if logged in
			If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")


			' get player ID
			Dim playerID As Double = Me.GetPlayerID(value.Player)

			' The existence check loads all assignments, which calls GetPlayerName for every row.
			' Its cost grows with the size of the table.
			Dim found As Boolean = False
			For Each text As TextMessageAssignment In TextMessageAssignments(ConnectionID)
				If text.DBID = value.DBID Then
					found = True
					Exit For
				End If
			Next

			If Not found Then Throw New Exception("TextMessageAssignment " & value.DBID & " does not exist.")


			' edit wl in DB
			myOleDbCommand = New OleDbCommand()

			myOleDbCommand.CommandType = CommandType.Text
			myOleDbCommand.CommandText = "SELECT * FROM tblTextMessageAssignments WHERE ID=?"
			myOleDbCommand.Parameters.AddWithValue("@ID", value.DBID)
			myOleDbCommand.Connection = New OleDbConnection(_DatabaseConnstr)

			myOleDbDataAdapter = New OleDbDataAdapter(myOleDbCommand)
			myOleDbCommandBuilder = New OleDbCommandBuilder(myOleDbDataAdapter)
			myOleDbCommandBuilder.QuotePrefix = "["
			myOleDbCommandBuilder.QuoteSuffix = "]"

			myOleDbDataTable = New DataTable()
			myOleDbDataAdapter.Fill(myOleDbDataTable)

			' If the row vanished between the check and this query, Rows(0) throws and the error
			' path logs and rethrows.
			Dim myDataRow As DataRow = myOleDbDataTable.Rows(0)
			myDataRow("ID") = value.DBID
			myDataRow("ID") = value.DBID
			myDataRow("TextMessageID") = value.TextMessageID
			' The player column is rewritten on every edit, so passing a different player name
			' moves the assignment to that player.
			myDataRow("PlayerID") = playerID
			myDataRow("Arrived") = value.Arrived
			myDataRow("Displayed") = value.Displayed
			myDataRow("Acknowledged") = value.Acknowledged
			myDataRow("Closed") = value.Closed

			myOleDbDataAdapter.Update(myOleDbDataTable)

			myOleDbCommand.Connection.Close()
			myOleDbCommand.Connection.Dispose()

			' A Changed event is raised only after the UPDATE succeeded.
			_notify.TextMessageAssignmentEvent(Me, Notifications.EventAction.Changed, value)
			LogEvent("TextMessageAssignment " & value.DBID & " changed", EventLogEntryType.Information, False, Me)

		Catch ex As Exception
			LogEvent("EditTextMessageAssignment: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			Try
				If myOleDbDataTable IsNot Nothing Then myOleDbDataTable.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbCommand IsNot Nothing Then myOleDbCommand.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbDataAdapter IsNot Nothing Then myOleDbDataAdapter.Dispose()
			Catch ex As Exception
			End Try
			Try
				If myOleDbCommandBuilder IsNot Nothing Then myOleDbCommandBuilder.Dispose()
			Catch ex As Exception
			End Try
		End Try

	End Sub

#End Region

End Class
