' Stores server-side playlists in tblPlaylists and their items in tblPlaylistItems through OleDb,
' for callers whose ConnectionID is logged on. Adding, editing and deleting a playlist each
' re-read the playlists to check existence or name uniqueness. Each then writes through a data
' adapter whose command builder generates the SQL, sends a playlist notification and logs an
' event. Deleting a playlist first removes its assignments and items. SavePlaylistItems lines up a
' given item list with the stored items by position and calls the item add, edit and delete
' methods. Every method logs an error under its own name and rethrows it.
Imports System.IO
Imports System.Net.Mail
Imports system.Data.OleDb
Imports System.Security.Cryptography
Imports System.Security

Partial Public Class Server
	Inherits MarshalByRefObject 
	Implements IServer

#Region "Playlists"
	''' <summary>
	''' Builds one Playlist per row of tblPlaylists in name order; the returned Collection is
	''' indexed from 1.
	''' </summary>
	Public Function Playlists(ByVal ConnectionID As Guid) As Collection Implements IServer.Playlists
		Dim tbl As DataTable
		Try
			If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
			Dim coll As New Collection
			tbl = Database.GetDataText(_DatabaseConnstr, "tblplaylists", "select * from tblplaylists order by name")
			For Each dr As DataRow In tbl.Rows
				Dim o As New Playlist
				o.DBID = dr("ID")
				' Appending an empty string turns a null Name or Description into an empty string;
				' the other columns are assigned as they are.
				o.Name = dr("Name") & ""
				o.Description = dr("Description") & ""
				o.Type = dr("Type")
				o.Selection = dr("Selection")
				o.FolderFiles = dr("FolderFiles")
				o.CopyLocal = dr("CopyLocal")
				o.Randomize = dr("Randomize")
				o.AdvanceTime = dr("AdvanceTime")
				o.Animation = dr("Animation")
				o.AnimationSpeed = dr("AnimationSpeed")
				coll.Add(o)
			Next
			Return coll
		Catch ex As Exception
			LogEvent("Playlists: " & ex.Message, EventLogEntryType.Error, False, Me)
			' The rethrow is a new plain Exception, so callers get only the message, not the
			' original exception type or stack trace.
			Throw New Exception(ex.Message)
		Finally
			' tbl is still Nothing if the query threw, so Dispose sits in a Try whose empty Catch
			' swallows that failure.
			Try
				tbl.Dispose()
			Catch
			End Try
		End Try
	End Function
	''' <summary>
	''' Inserts value as a new row, sets value.DBID from the database, then notifies and logs.
	''' Throws if a stored playlist has the same name ignoring case, e.g. adding "Lobby" when
	''' "lobby" exists.
	''' </summary>
	Public Sub AddPlaylist(ByVal ConnectionID As Guid, ByVal value As IServer.Playlist) Implements IServer.AddPlaylist
		Dim cmd As OleDbCommand
		Dim da As OleDbDataAdapter
		Dim table As DataTable
		Dim cb As OleDbCommandBuilder
		Dim newdr As DataRow

		Try
			If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
			' Playlists is re-read on each pass to fetch item i, and names are compared in lower
			' case.
			For i As Integer = 1 To Playlists(ConnectionID).Count
				Dim o As Playlist = Playlists(ConnectionID)(i)
				If o.Name.ToLower = value.Name.ToLower Then Throw New Exception("Playlist " & value.Name & " does already exists.")
			Next

			' create a command object
			cmd = New OleDbCommand
			' TableDirect with the table name reads the whole table, giving the command builder a
			' single-table query from which it derives the INSERT used by Update.
			cmd.CommandType = CommandType.TableDirect
			cmd.CommandText = "tblplaylists"
			cmd.Connection = New OleDbConnection(_DatabaseConnstr)

			' create a command builder and a data adapter
			da = New OleDbDataAdapter(cmd)
			cb = New OleDbCommandBuilder(da)

			' Brackets make the builder quote column names in its generated SQL, so names such as
			' Name and Type are read as identifiers.
			cb.QuotePrefix = "["
			cb.QuoteSuffix = "]"

			' Get the table
			table = New DataTable

			' fill the datatable with the data from the datasource
			da.Fill(table)

			' update the data through the dataadapter, (the commandbuilder adds the insert statement to the dataadapter)
			newdr = table.NewRow
			newdr("Name") = value.Name
			newdr("Description") = value.Description
			newdr("Type") = value.Type
			newdr("Selection") = value.Selection
			newdr("FolderFiles") = value.FolderFiles
			newdr("CopyLocal") = value.CopyLocal
			newdr("Randomize") = value.Randomize
			newdr("AdvanceTime") = value.AdvanceTime
			newdr("Animation") = value.Animation
			newdr("AnimationSpeed") = value.AnimationSpeed
			table.Rows.Add(newdr)
			' Update sends the row added above as an INSERT; Fill and Update open and close the
			' connection themselves when it is closed.
			da.Update(table)

			' do the clean up
			cmd.Connection.Close()
			cmd.Connection.Dispose()

			' get the id
			cmd.CommandType = CommandType.Text
			' The name check above keeps names unique, so selecting by name finds the row just
			' inserted and its ID; Rows(0) throws if no row comes back.
			cmd.CommandText = "SELECT * FROM tblPlaylists WHERE Name=?"
			cmd.Parameters.AddWithValue("Name", value.Name)
			cmd.Connection = New OleDbConnection(_DatabaseConnstr)
			da = New OleDbDataAdapter(cmd)
			table = New DataTable
			da.Fill(table)
			value.DBID = table.Rows(0)("ID")

			' notify everyone
			_notify.PlaylistEvent(Me, Notifications.EventAction.Added, value)

			' add to event log
			LogEvent("Playlist " & value.Name & " added", EventLogEntryType.Information, False, Me)
		Catch ex As Exception
			LogEvent("AddPlaylist: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			' do the cleanup
			Try
				' Each object is disposed in its own Try, so one left as Nothing by an early
				' failure does not stop the others from being disposed.
				table.Dispose()
			Catch
			End Try
			Try
				cmd.Dispose()
			Catch
			End Try
			Try
				da.Dispose()
			Catch
			End Try
			Try
				cb.Dispose()
			Catch
			End Try
		End Try
	End Sub
	''' <summary>
	''' Overwrites every column of the stored row whose ID equals value.DBID, after checking that
	''' the ID exists and that no other playlist has the same name ignoring case.
	''' </summary>
	Public Sub EditPlaylist(ByVal ConnectionID As Guid, ByVal value As IServer.Playlist) Implements IServer.EditPlaylist
		Dim cmd As OleDbCommand
		Dim da As OleDbDataAdapter
		Dim table As DataTable
		Dim cb As OleDbCommandBuilder
		Dim dr As DataRow

		Try
			If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
			Dim bFound As Boolean = False
			Dim colPlaylists As Collection = Playlists(ConnectionID)
			For i As Integer = 1 To colPlaylists.Count
				Dim o As Playlist = colPlaylists(i)
				If o.DBID = value.DBID Then
					bFound = True
					Exit For
				End If
			Next
			If bFound = False Then Throw New Exception("Playlist " & value.Name & " does not exist.")
			' As in AddPlaylist, no other playlist may have the name, in any case.
			For Each o As Playlist In colPlaylists
				' Example: renaming playlist 3 to "news" fails if playlist 7 is named "News";
				' keeping its own name passes because its own DBID is skipped.
				If o.DBID <> value.DBID AndAlso o.Name.ToLower = value.Name.ToLower Then Throw New Exception("Playlist " & value.Name & " does already exists.")
			Next

			' create the command
			cmd = New OleDbCommand
			cmd.CommandType = CommandType.Text
			' Selecting one row by ID gives the command builder a single-table query from which it
			' derives the UPDATE statement.
			cmd.CommandText = "SELECT * FROM tblPlaylists WHERE ID=" & value.DBID
			cmd.Connection = New OleDbConnection(_DatabaseConnstr)

			' create the dataadapter and commandbuilder
			da = New OleDbDataAdapter(cmd)
			cb = New OleDbCommandBuilder(da)

			cb.QuotePrefix = "["
			cb.QuoteSuffix = "]"

			' fill the datatable
			table = New DataTable
			da.Fill(table)

			' update the row
			dr = table.Rows(0) ' Should be only one row
			dr("Name") = value.Name
			dr("Description") = value.Description
			dr("Type") = value.Type
			dr("Selection") = value.Selection
			dr("FolderFiles") = value.FolderFiles
			dr("CopyLocal") = value.CopyLocal
			dr("Randomize") = value.Randomize
			dr("AdvanceTime") = value.AdvanceTime
			dr("Animation") = value.Animation
			dr("AnimationSpeed") = value.AnimationSpeed

			' Update writes the modified row back through the builder-generated UPDATE.
			da.Update(table)

			' do the cleanup
			cmd.Connection.Close()
			cmd.Connection.Dispose()

			' notify everyone
			_notify.PlaylistEvent(Me, Notifications.EventAction.Changed, value)

			' add to event log
			LogEvent("Playlist " & value.Name & " changed", EventLogEntryType.Information, False, Me)
		Catch ex As Exception
			LogEvent("EditPlaylist: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			' do the cleanup
			Try
				table.Dispose()
			Catch
			End Try
			Try
				cmd.Dispose()
			Catch
			End Try
			Try
				da.Dispose()
			Catch
			End Try
			Try
				cb.Dispose()
			Catch
			End Try
		End Try
	End Sub
	''' <summary>
	''' Removes the playlist's video and audio assignments, then its items, then its own row, in
	''' that order, so no dependent row outlives the playlist.
	''' </summary>
	Public Sub DeletePlaylist(ByVal ConnectionID As Guid, ByVal value As IServer.Playlist) Implements IServer.DeletePlaylist
		Dim cmd As OleDbCommand
		Dim da As OleDbDataAdapter
		Dim table As DataTable
		Dim dr As DataRow
		Dim cb As OleDbCommandBuilder

		Try
			If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
			Dim bFound As Boolean = False
			Dim colPlaylists As Collection = Playlists(ConnectionID)
			For i As Integer = 1 To colPlaylists.Count
				Dim o As Playlist = colPlaylists(i)
				If o.DBID = value.DBID Then
					bFound = True
					Exit For
				End If
			Next
			If bFound = False Then Throw New Exception("Playlist " & value.Name & " does not exist.")

			' first, delete all assignments for this playlist
			Dim colAssignments As Collection = Assignments(ConnectionID)
			' Assignments refer to a playlist by name, not by ID, so they are matched against
			' value.Name.
			For Each a As Assignment In colAssignments
				If a.Type = AssignmentType.VideoPlaylist Then
					If value.Name = a.Playlist Then
						DeleteAssignment(ConnectionID, a)
					End If
				ElseIf a.Type = AssignmentType.AudioPlaylist Then
					If value.Name = a.Playlist Then
						DeleteAssignment(ConnectionID, a)
					End If
				End If
			Next

			' then delete all playlistitems left
			colAssignments = PlaylistItems(ConnectionID, value.DBID, False)
			For Each pi As PlaylistItem In colAssignments
				If value.DBID = pi.PlaylistID Then
					DeletePlaylistItem(ConnectionID, pi)
				End If
			Next

			' create the command
			cmd = New OleDbCommand
			cmd.CommandType = CommandType.Text
			cmd.CommandText = "SELECT * FROM tblPlaylists WHERE ID=" & value.DBID
			cmd.Connection = New OleDbConnection(_DatabaseConnstr)

			' create the dataadapter
			da = New OleDbDataAdapter(cmd)

			' create the commandbuilder
			cb = New OleDbCommandBuilder(da)
			cb.QuotePrefix = "["
			cb.QuoteSuffix = "]"

			' fill the datatable
			table = New DataTable
			da.Fill(table)

			' we only expect one row
			dr = table.Rows(0)
			' do the delete
			dr.Delete()

			' update the datasource
			da.Update(table)

			' do the cleanup
			cmd.Connection.Close()
			cmd.Connection.Dispose()

			' notify everyone
			_notify.PlaylistEvent(Me, Notifications.EventAction.Deleted, value)

			' add to event log
			LogEvent("Playlist " & value.Name & " deleted", EventLogEntryType.Information, False, Me)
		Catch ex As Exception
			LogEvent("DeletePlaylist: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			' do the cleanup
			Try
				table.Dispose()
			Catch
			End Try
			Try
				cmd.Dispose()
			Catch
			End Try
			Try
				da.Dispose()
			Catch
			End Try
			Try
				cb.Dispose()
			Catch
			End Try
		End Try
	End Sub
	''' <summary>
	''' Makes the stored items of playlist match value by position: the e-th given item overwrites
	''' the e-th stored item, which keeps its DBID. Example: with 5 stored and 3 given, items 1 to 3
	''' are edited where fields differ and 4 and 5 are deleted; with 2 stored and 4 given, items 1
	''' and 2 are edited and two new items are added.
	''' </summary>
	Public Sub SavePlaylistItems(ByVal ConnectionID As Guid, ByVal playlist As IServer.Playlist, ByVal value As Collection) Implements IServer.SavePlaylistItems
		Try
			Try
				' FoundFilesOnly False keeps positions lined up with every stored row, including
				' rows whose files are missing.
				Dim pllist As Collection = PlaylistItems(ConnectionID, playlist.DBID, False)
				For e As Double = 1 To value.Count
					Dim bEdit As Boolean = False
					Dim storedItem As PlaylistItem
					Dim givenItem As PlaylistItem
					If e <= pllist.Count Then
						storedItem = pllist(e)
						givenItem = value(e)
					Else
						storedItem = New PlaylistItem
						givenItem = value(e)
					End If
					' bEdit records whether any field differs, so an unchanged stored item causes
					' no database write.
					If storedItem.PlaylistID <> playlist.DBID Then storedItem.PlaylistID = playlist.DBID : bEdit = True
					If storedItem.Sequence <> givenItem.Sequence Then storedItem.Sequence = givenItem.Sequence : bEdit = True
					If storedItem.Folder <> givenItem.Folder Then storedItem.Folder = givenItem.Folder : bEdit = True
					If storedItem.Filename <> givenItem.Filename Then storedItem.Filename = givenItem.Filename : bEdit = True
					If storedItem.Description <> givenItem.Description Then storedItem.Description = givenItem.Description : bEdit = True
					If storedItem.Expiration <> givenItem.Expiration Then storedItem.Expiration = givenItem.Expiration : bEdit = True
					' Positions past the stored count always go through AddPlaylistItem, since
					' they have no stored row yet.
					If e <= pllist.Count Then
						If bEdit = True Then EditPlaylistItem(ConnectionID, storedItem)
					Else
						AddPlaylistItem(ConnectionID, storedItem)
					End If
				Next
				' Stored items beyond the length of value are deleted; the loop does nothing when
				' value is at least as long.
				For i As Double = value.Count + 1 To pllist.Count
					DeletePlaylistItem(ConnectionID, pllist(i))
				Next

			Catch ex As Exception
				LogEvent("SavePlaylistItems: " & ex.Message, EventLogEntryType.Error, False, Me)
				Throw New Exception(ex.Message)
			End Try
		Finally
		End Try
	End Sub
	''' <summary>
	''' Returns the items of every playlist in sequence order. Folder and Filename carry the path
	''' found on disk, as stored or as given by MappedName, and are blank when neither exists.
	''' </summary>
	Public Function PlaylistItems(ByVal ConnectionID As Guid, ByVal FoundFilesOnly As Boolean) As Collection Implements IServer.PlaylistItems
		Dim tbl As DataTable
		Try
			If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
			Dim items As New Collection
			tbl = Database.GetDataText(_DatabaseConnstr, "tblplaylistitems", "SELECT * FROM TblPlaylistItems ORDER BY SEQUENCE")
			Dim folder As String = ""
			Dim filename As String = ""
			For Each dr As DataRow In tbl.Rows
				Dim bAdd As Boolean = False
				' Reset for each row, so a path found for an earlier row is not carried into this
				' one.
				folder = ""
				filename = ""
				' Folder takes precedence: Filename is checked only when Folder is empty, and a
				' row with both empty never sets bAdd.
				If dr("Folder") & "" <> "" Then
					If Directory.Exists(dr("Folder")) = True Then
						bAdd = True : folder = dr("folder")
					ElseIf Directory.Exists(MappedName(dr("Folder"))) = True Then
						bAdd = True : folder = MappedName(dr("Folder"))
					Else
						LogEvent("Folder " & dr("Folder") & " was not found on the server. This item is removed from the playlist.", EventLogEntryType.Warning, False, Me)
					End If
				ElseIf dr("Filename") & "" <> "" Then
					If File.Exists(dr("FileName")) = True Then
						bAdd = True : filename = dr("filename")
					ElseIf File.Exists(MappedName(dr("filename"))) = True Then
						bAdd = True : filename = MappedName(dr("Filename"))
					Else
						Dim sFile As String = dr("Filename") & ""
						' Web addresses cannot be checked on disk, so they are kept as they are.
						If sFile.ToUpper.StartsWith("HTTP://") Then
							bAdd = True : filename = dr("Filename")
						Else
							LogEvent("File " & dr("Filename") & " was not found on the server. This item is removed from the playlist.", EventLogEntryType.Warning, False, Me)
						End If
					End If
				End If

				' And binds tighter than Or: with FoundFilesOnly True only rows with bAdd set are
				' added; with it False every row is added, found or not.
				If bAdd And FoundFilesOnly Or FoundFilesOnly = False Then
					Dim o As New PlaylistItem
					o.DBID = dr("ID")
					o.PlaylistID = dr("PlaylistID")
					o.Sequence = dr("Sequence")
					o.Folder = folder & ""
					o.Filename = filename & ""
					o.Description = dr("Description") & ""
					' A null Expiration is replaced by a fixed far-future date, so Expiration
					' always holds a Date.
					If IsDBNull(dr("Expiration")) Then
						o.Expiration = #12/31/9999#
					Else
						o.Expiration = dr("Expiration")
					End If
					items.Add(o)
				End If
			Next
			Return items
		Catch ex As Exception
			LogEvent("PlaylistItems: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			Try
				tbl.Dispose()
			Catch
			End Try
		End Try
	End Function
	''' <summary>
	''' Same as the other overload but limited to one playlist by ID. Here the found check only
	''' decides whether a row is returned; Folder and Filename come back as stored, not as resolved
	''' by MappedName.
	''' </summary>
	Public Function PlaylistItems(ByVal ConnectionID As Guid, ByVal playlistid As Double, ByVal FoundFilesOnly As Boolean) As Collection Implements IServer.PlaylistItems
		Dim tbl As DataTable
		Try
			If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
			Dim items As New Collection
			tbl = Database.GetDataText(_DatabaseConnstr, "tblplaylistitems", "SELECT * FROM TblPlaylistItems WHERE PlaylistID=" & playlistid & " ORDER BY SEQUENCE")
			Dim folder As String = ""
			Dim filename As String = ""
			For Each dr As DataRow In tbl.Rows
				Dim bAdd As Boolean = False
				If dr("Folder") & "" <> "" Then
					If Directory.Exists(dr("Folder")) = True Then
						bAdd = True : folder = dr("folder")
					ElseIf Directory.Exists(MappedName(dr("Folder"))) = True Then
						bAdd = True : folder = MappedName(dr("folder"))
					Else
						LogEvent("Folder " & dr("Folder") & " was not found on the server. This item is removed from the playlist.", EventLogEntryType.Warning, False, Me)
					End If
				ElseIf dr("Filename") & "" <> "" Then
					If File.Exists(dr("FileName")) = True Then
						bAdd = True : filename = dr("filename")
					ElseIf File.Exists(MappedName(dr("filename"))) = True Then
						bAdd = True : filename = MappedName(dr("filename"))
					ElseIf (dr("Filename") & "").ToUpper.StartsWith("HTTP://") Then
						' Web addresses cannot be checked on disk, so they are kept as they are.
						bAdd = True
					Else
						LogEvent("File " & dr("Filename") & " was not found on the server. This item is removed from the playlist.", EventLogEntryType.Warning, False, Me)
					End If
				End If

				' Same rule as the other overload: with FoundFilesOnly False, rows whose file or
				' folder is missing are still returned.
				If bAdd And FoundFilesOnly Or FoundFilesOnly = False Then
					Dim o As New PlaylistItem
					o.DBID = dr("ID")
					o.PlaylistID = dr("PlaylistID")
					o.Sequence = dr("Sequence")
					o.Folder = dr("Folder") & ""
					o.Filename = dr("Filename") & ""
					o.Description = dr("Description") & ""
					If IsDBNull(dr("Expiration")) Then
						o.Expiration = #12/31/9999#
					Else
						o.Expiration = dr("Expiration")
					End If
					items.Add(o)
				End If
			Next
			Return items
		Catch ex As Exception
			LogEvent("PlaylistItems: " & ex.Message, EventLogEntryType.Error, False, Me)
			Throw New Exception(ex.Message)
		Finally
			Try
				tbl.Dispose()
			Catch
			End Try
		End Try
	End Function
#End Region

End Class
