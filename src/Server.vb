' Server is a remotable object that, when built, picks the database locations, moves an older
' database file into the shared location, builds OLE DB connection strings and starts staggered
' one-shot timers. Scheduler, player and SDK clients then authenticate with Connect. Each is given
' a new Guid that keys its ConnectionInfo in a per-kind hashtable and its entry in
' _alivetimestamps. GetNotifications uses that Guid to drain the notifications queued for the
' connection. The Connect overloads read _licenseinfo, so they rely on the constructor having got
' as far as building it.
Imports System.IO
Imports System.Xml
Imports System.Data
Imports System.Data.OleDb
Imports System.Threading
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Collections
Imports System.Timers

<Serializable()>
Partial Public Class Server
	Inherits MarshalByRefObject
	Implements IServer


	Public Shared _UsageConn As OleDbConnection
	Public _UsageConnWritten As Double
	''' <summary>
	''' Built by the constructor from the system database path; the Connect overloads read its end
	''' date and scheduler and player limits.
	''' </summary>
	Private _licenseinfo As clsLicense

	''' <summary>
	''' Shared, so every Server instance writes these strings and all of them read the last value
	''' written.
	''' </summary>
	Public Shared _DatabaseConnstr As String = ""
	Public Shared _UsageConnstr As String = ""

	''' <summary>
	''' All five timers are started with AutoReset off, so each one fires once for each Start call.
	''' </summary>
	Private WithEvents _tmrConnections As System.Timers.Timer
	Private WithEvents _tmrCurrentTime As System.Timers.Timer
	Private WithEvents _tmrArchive As System.Timers.Timer
	Private WithEvents _tmrTickers As System.Timers.Timer
	Private WithEvents _tmrMail As System.Timers.Timer
	''' <summary>
	''' Set one hour after this instance is created.
	''' </summary>
	Private NextArchive As Date = Now.AddMinutes(60)
	Private _MailMessages As New SortedList
	''' <summary>
	''' Guards _MailMessages, which FlushMailMessages replaces while AddMail may be writing.
	''' </summary>
	Private ReadOnly _MailLock As New Object
	Private _ReloadTblPlayers As Boolean = True
	Private _CachedTblPlayers As System.Data.DataTable = Nothing
	Private _settingsCache As SortedList

	Private _thumbnailNeeded As Boolean

	''' <summary>
	''' Steps run in order: resolve paths, apply the site.xml layout, migrate the database, build
	''' connection strings, check that both files exist, update the schema, log drives, load the
	''' license, mapped drives and tickers, start the timers and queue a mail. Any exception is
	''' logged and swallowed, so the object still exists but every later step is skipped.
	''' </summary>
	Public Sub New()
		MyBase.New()

		Try

			' Folder of the running assembly, used to find site.xml and, when that file exists,
			' the databases and log folder.
			_EnvironmentVariable_ExecutingAssemblyLocation = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
			_EnvironmentVariable_LogFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & ccProgramCompany & "\" & ccProgramName & "\"
			' Default path is CommonApplicationData\company[\group]\database.mdb, and the group
			' segment is added only when it is non-empty; the usage database path below is built
			' the same way.
			_EnvironmentVariable_SystemDatabase = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ccProgramCompany
			If ccProgramFullGroupName <> "" Then _EnvironmentVariable_SystemDatabase &= "\" & ccProgramFullGroupName
			_EnvironmentVariable_SystemDatabase &= "\database.mdb"
			_EnvironmentVariable_UsageDatabase = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ccProgramCompany
			If ccProgramFullGroupName <> "" Then _EnvironmentVariable_UsageDatabase &= "\" & ccProgramFullGroupName
			_EnvironmentVariable_UsageDatabase &= "\usage.mdb"

			' When site.xml sits beside the assembly, logs and both databases are taken from the
			' assembly folder instead, and a missing database throws into the outer Catch, which
			' ends construction early.
			Dim _site As String = _EnvironmentVariable_ExecutingAssemblyLocation & "\site.xml"
			If File.Exists(_site) Then
				LogEvent("Site node found at " & _site, EventLogEntryType.Information, False, Me)
				_EnvironmentVariable_LogFolder = _EnvironmentVariable_ExecutingAssemblyLocation & "\"
				_EnvironmentVariable_SystemDatabase = _EnvironmentVariable_ExecutingAssemblyLocation & "\database.mdb"
				_EnvironmentVariable_UsageDatabase = _EnvironmentVariable_ExecutingAssemblyLocation & "\usage.mdb"
				If Not File.Exists(_EnvironmentVariable_SystemDatabase) Then Throw New Exception("Cannot locate database " & _EnvironmentVariable_SystemDatabase)
				If Not File.Exists(_EnvironmentVariable_UsageDatabase) Then Throw New Exception("Cannot locate database " & _EnvironmentVariable_UsageDatabase)
			End If

			LogEvent("Starting server", EventLogEntryType.Information, False, Me)
			LogEvent("Detailed log information is written to " & _EnvironmentVariable_LogFolder, EventLogEntryType.Information, False, Me)

			' These are the two older locations a database may still sit in: the assembly folder
			' and the per-user ApplicationData folder.
			Dim sExecutablePath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
			Dim dbfile As String = Path.GetDirectoryName(sExecutablePath) & "\database.mdb"
			Dim dbfileNew As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & ccProgramCompany
			If ccProgramFullGroupName <> "" Then dbfileNew = dbfileNew & "\" & ccProgramFullGroupName
			dbfileNew &= "\database.mdb"

			' The destination is the same path as the default system database built above, so a
			' moved file becomes the one that is then opened.
			Dim dbfileCommon As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ccProgramCompany
			If ccProgramFullGroupName <> "" Then dbfileCommon = dbfileCommon & "\" & ccProgramFullGroupName
			dbfileCommon &= "\database.mdb"

			Dim foldercommon As Object
			' Migration runs only without site.xml. The per-user copy takes priority, and at most
			' one file is moved. An existing destination is deleted first because File.Move fails
			' when the target exists. A failed move is logged and construction goes on.
			If Not File.Exists(_site) Then
				'Try to find the db on outdated places to the common appdata.
				If File.Exists(dbfileNew) Then
					Try
						foldercommon = Path.GetDirectoryName(dbfileCommon)
						LogDebug("olddatabasename: " & dbfileNew)
						LogDebug("databasename: " & dbfileCommon)
						LogDebug("folderpath: " & foldercommon)
						If Not Directory.Exists(foldercommon) Then
							Directory.CreateDirectory(foldercommon)
						End If
						If File.Exists(dbfileCommon) Then
							File.Delete(dbfileCommon)
						End If
						File.Move(dbfileNew, dbfileCommon)
					Catch ex As Exception
						LogEvent("Failed to move database " & dbfileNew & " to " & dbfileCommon & ": " & ex.Message, EventLogEntryType.Error, False, Me)
					End Try
				ElseIf File.Exists(dbfile) Then
					Try
						foldercommon = Path.GetDirectoryName(dbfileCommon)
						LogDebug("olddatabasename: " & dbfile)
						LogDebug("databasename: " & dbfileCommon)
						LogDebug("folderpath: " & foldercommon)
						If Not Directory.Exists(foldercommon) Then
							Directory.CreateDirectory(foldercommon)
						End If
						If File.Exists(dbfileCommon) Then
							File.Delete(dbfileCommon)
						End If
						File.Move(dbfile, dbfileCommon)
					Catch ex As Exception
						LogEvent("Failed to move database " & dbfile & " to " & dbfileCommon & ": " & ex.Message, EventLogEntryType.Error, False, Me)
					End Try
				End If
			End If

			'now use the new db file which is present in the common appdata
			_DatabaseConnstr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _EnvironmentVariable_SystemDatabase & ";"
			LogEvent("Using database " & _EnvironmentVariable_SystemDatabase, EventLogEntryType.Information, False, Me)
			' These checks throw into the outer Catch, so a missing file leaves the usage
			' connection string, the license and the timers unset.
			If Not File.Exists(_EnvironmentVariable_SystemDatabase) Then Throw New Exception("Database " & _EnvironmentVariable_SystemDatabase & " does not exist.")
			If Not File.Exists(_EnvironmentVariable_UsageDatabase) Then Throw New Exception("Database " & _EnvironmentVariable_UsageDatabase & " does not exist.")
			_UsageConnstr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _EnvironmentVariable_UsageDatabase & ";"

			' Runs only after both connection strings are set and both files have been found.
			DBCheckForUpdates()

			Dim sDrives As String = ""
			' Drive names are joined with ", ", for example "C:\, D:\".
			For Each cDrive As DriveInfo In DriveInfo.GetDrives
				If sDrives = "" Then
					sDrives = cDrive.Name
				Else
					sDrives &= ", " & cDrive.Name
				End If
			Next
			LogEvent("This service can access the following drives: " & sDrives, EventLogEntryType.Information, False, Me)

			_licenseinfo = New clsLicense(_EnvironmentVariable_SystemDatabase)

			'Add mapped network drives to database
			LoadMappedDrives()

			LoadTickerInfo()

			' The start delays are staggered: tickers after 1 s, connections after 10 s, mail
			' after 20 s, current time after 60 s and archive after 15 minutes.
			_tmrConnections = New System.Timers.Timer
			With _tmrConnections
				.AutoReset = False
				.Interval = 10000 '10 seconds
				.Start()
			End With
			_tmrCurrentTime = New System.Timers.Timer
			With _tmrCurrentTime
				.AutoReset = False
				' if you start the server very soon after the change of day, the timer is not started at 0.
				.Interval = 60000 ' 60 seconds
				.Start()
			End With
			_tmrArchive = New System.Timers.Timer
			With _tmrArchive
				.AutoReset = False
				.Interval = 900000 ' Start 15 minutes after server start
				.Start()
			End With
			_tmrTickers = New System.Timers.Timer
			With _tmrTickers
				.AutoReset = False
				.Interval = 1000 ' Start 1 second after server start
				.Start()
			End With
			_tmrMail = New System.Timers.Timer
			With _tmrMail
				.AutoReset = False
				.Interval = 20000 ' Start 20 seconds after server start
				.Start()
			End With

			AddMail(_SystemGuid, "Server started")

			LogDebug("Server started")
		Catch ex As Exception
			LogEvent("Error (new): " & ex.Message, EventLogEntryType.Error, False, Me)
		End Try

	End Sub

	''' <summary>
	''' A mismatch throws inside the Try and is turned into False, so no detail of the failure
	''' reaches the caller. Appending "" turns a missing setting into an empty string.
	''' </summary>
	Public Function TestConnectScheduler(ByVal Site As String, ByVal AuthenticationString As String) As Boolean Implements IServer.TestConnectScheduler
		Try
			LogDebug("TestConnectScheduler")
			Dim s As String = GetSetting(_SystemGuid, "Authentication string scheduler") & ""

			If s <> AuthenticationString Then
				Throw New Exception("Invalid authentication string.")
			Else
				Return True
			End If
		Catch ex As Exception
			' Logging of precise error muss be done in calling application becaue other credentials apply.
			Return False
		Finally
			LogDebug("TestConnectScheduler ended")
		End Try
	End Function

	''' <summary>
	''' Works like TestConnectScheduler but reads the player authentication setting.
	''' </summary>
	Public Function TestConnectPlayer(ByVal Site As String, ByVal AuthenticationString As String) As Boolean Implements IServer.TestConnectPlayer
		Try
			Dim s As String = GetSetting(_SystemGuid, "Authentication string player")

			If s <> AuthenticationString Then
				Throw New Exception("Invalid authentication string.")
			Else
				Return True
			End If
		Catch ex As Exception
			' Logging of precise error muss be done in calling application becaue other credentials apply.
			Return False
		Finally
		End Try
	End Function

	''' <summary>
	''' Works like TestConnectScheduler but reads the SDK authentication setting.
	''' </summary>
	Public Function TestConnectSDK(ByVal Site As String, ByVal AuthenticationString As String) As Boolean Implements IServer.TestConnectSDK
		Try
			Dim s As String = GetSetting(_SystemGuid, "Authentication string sdk")

			If s <> AuthenticationString Then
				Throw New Exception("Invalid authentication string.")
			Else
				Return True
			End If
		Catch ex As Exception
			' Logging of precise error muss be done in calling application becaue other credentials apply.
			Return False
		Finally
		End Try
	End Function

	''' <summary>
	''' Checks run in order: license expiry, the scheduler count against MaxSchedulers, then the
	''' authentication string. For example, with a limit of 3 and 3 schedulers registered, a fourth
	''' is refused. An active connection takes its name from the client callback and keeps the
	''' client for callbacks, while a passive one uses Name.
	''' </summary>
	Public Function Connect(ByVal Site As String, ByVal Name As String, ByVal ActiveConnection As Boolean, ByVal client As ISchedulerApplication, ByVal AuthenticationString As String, ByVal Properties As Hashtable) As System.Guid Implements IServer.Connect
		Try
			Dim s As String
			Try
				If _licenseinfo.EndDate() < Today Then Throw New Exception("License problem. License has expired.")
				Dim copyschedulerapplications As Hashtable
				Try
					copyschedulerapplications = _playerapplications.Clone
				Catch ex As Exception
					LogDebug("Connect Scheduler clone error. Rebuilding required. ")
					_schedulerapplications = New Hashtable
				End Try
				' The rejection message names the caller from the callback when active and from
				' Name when passive.
				If _schedulerapplications.Count >= _licenseinfo.MaxSchedulers() Then
					s = "License problem. There are already " & _schedulerapplications.Count & " schedulers logged on this server. Please try again later. "
					If ActiveConnection Then
						s &= "Attempt from computer " & client.SchedulerName & ". "
					Else
						s &= "Attempt from computer " & Name & ". "
					End If
					Throw New Exception(s)
				End If

				s = GetSetting(_SystemGuid, "Authentication string scheduler")

				If s <> AuthenticationString Then
					Throw New Exception("Invalid authentication string.")
				End If

				Dim cg As Guid = Guid.NewGuid

				Dim ci As New ConnectionInfo
				ci.Site = Site
				If ActiveConnection Then
					ci.Name = client.SchedulerName
					ci.SchedulerApplication = client
				Else
					ci.Name = Name
				End If
				ci.ActiveConnection = ActiveConnection
				ci.Notifications = New ArrayList()
				ci.Properties = Properties

				_schedulerapplications.Add(cg, ci)

				' Stored as UTC; the same Guid keys both tables.
				_alivetimestamps.Add(cg, DateTime.UtcNow)

				LogEvent("Scheduler connected from " & ci.Name, EventLogEntryType.Information, False, Me)

				Return cg
			Catch ex As Exception
				LogEvent("Connect: " & ex.Message, EventLogEntryType.Error, False, Me)

				' The error is rethrown as a plain Exception that carries only the message, so
				' remote callers get the text without the original exception type.
				Throw New Exception(ex.Message)
			End Try
		Finally
		End Try
	End Function

	''' <summary>
	''' Calls ListAllPlayerConnections first, then checks license expiry and the player limit, then
	''' the authentication string. A Name containing "/" skips the limit, and such connections are
	''' not counted toward it.
	''' </summary>
	Public Function Connect(ByVal Site As String, ByVal Name As String, ByVal ActiveConnection As Boolean, ByVal client As IPlayerApplication, ByVal AuthenticationString As String, ByVal Properties As Hashtable) As System.Guid Implements IServer.Connect
		Try
			Dim s As String

			Try
				'Check what other players are logged on 
				ListAllPlayerConnections()

				If _licenseinfo.EndDate() < Today Then Throw New Exception("License problem. License has expired.")

				If Not Name.Contains("/") Then ' Skip license check for internal server to server connections
					Dim pbc As Double = 0
					Dim copyplayerapplications As Hashtable
					' The count runs over a clone, so registrations made meanwhile don't break the
					' loop. If cloning fails, the table is replaced by an empty one, which drops
					' every existing player connection.
					Try
						copyplayerapplications = _playerapplications.Clone
					Catch ex As Exception
						LogDebug("Connect Player clone error. Rebuilding required. ")
						_playerapplications = New Hashtable
						copyplayerapplications = _playerapplications.Clone
					End Try
					' Example: with MaxPlayers 5 and registered names "a", "b/c", "d", "e", "f"
					' and "g", pbc is 5, so the new player is refused.
					For Each de In copyplayerapplications
						Dim pai As ConnectionInfo = de.value
						Dim player As IPlayerApplication = pai.PlayerApplication
						If Not pai.Name.Contains("/") Then pbc += 1
					Next
					If pbc >= _licenseinfo.MaxPlayers() Then
						Try
							' Logs each registered player's last alive time for diagnosis only,
							' and any error here is swallowed so the license error below still
							' gets thrown.
							Dim copyalivetimestamps As Hashtable = _alivetimestamps.Clone
							If copyalivetimestamps.Count > 0 Then
								For Each d In copyalivetimestamps
									Try
										If _playerapplications.Contains(d.key) Then
											Dim ts As Date = d.Value
											Dim pai As ConnectionInfo = _playerapplications.Item(d.key)
											LogDebug("Player " & pai.Name & " is connected. Last alive signal: " & ts.ToLocalTime.ToString & ". ")
										End If
									Catch ex As Exception

									End Try
								Next
							End If
						Catch ex As Exception
						End Try
						s = "License problem. There are already " & pbc & " players logged on this server. Please try again later. "
						If ActiveConnection Then
							s &= "Attempt from computer " & client.PlayerName & ". "
						Else
							s &= "Attempt from computer " & Name & ". "
						End If
						Throw New Exception(s)
					End If
				End If

				' Authentication string should also be checked.
				s = GetSetting(_SystemGuid, "Authentication string player")

				If s <> AuthenticationString Then
					Throw New Exception("Invalid authentication string.")
				End If

				Dim cg As Guid = Guid.NewGuid

				Dim ci As New ConnectionInfo
				ci.Site = Site
				If ActiveConnection Then ci.PlayerApplication = client
				' Unlike the scheduler overload, Name always comes from the parameter, even for an
				' active connection.
				ci.Name = Name
				ci.ActiveConnection = ActiveConnection
				ci.Notifications = New ArrayList()
				ci.Properties = Properties

				_playerapplications.Add(cg, ci)

				_alivetimestamps.Add(cg, DateTime.UtcNow)
				If ActiveConnection Then
					LogEvent("Player connected (active) from " & ci.Name & ". ", EventLogEntryType.Information, True, Me)
				Else
					LogEvent("Player connected (passive) from " & ci.Name & ". ", EventLogEntryType.Information, True, Me)
				End If

				' -1 marks an unknown player ID. If GetPlayerID fails, the properties are not
				' stored, but the connection stays registered and its Guid is still returned.
				Dim pid As Double = -1
				Try
					pid = GetPlayerID(ci.Name)
					_notify.PlayerConnected(pid)
				Catch ex As Exception
				End Try
				Try
					' If the playerid is known, set the new properties
					'  Otherwise, all playerproperties wille be wasted
					If pid <> -1 Then EditPlayerProperties(pid, Properties)
				Catch ex As Exception
				End Try


				Return cg
			Catch ex As Exception
				LogEvent("Connect: " & ex.Message, EventLogEntryType.Error, True, Me)

				Throw New Exception(ex.Message)
			End Try
		Finally
		End Try
	End Function

	''' <summary>
	''' SDK clients have no connection limit; only license expiry and the authentication string are
	''' checked.
	''' </summary>
	Public Function Connect(ByVal Site As String, ByVal Name As String, ByVal ActiveConnection As Boolean, ByVal client As ISDKApplication, ByVal AuthenticationString As String, ByVal Properties As Hashtable) As System.Guid Implements IServer.Connect
		Try
			If _licenseinfo.EndDate() < Today Then Throw New Exception("License problem. License has expired.")

			Dim s As String = GetSetting(_SystemGuid, "Authentication string sdk")

			If s <> AuthenticationString Then
				Throw New Exception("Invalid authentication string.")
			End If

			Dim cg As Guid = Guid.NewGuid

			Dim ci As New ConnectionInfo
			ci.Site = Site
			If ActiveConnection Then
				ci.Name = client.SDKName
				ci.SDKApplication = client
			Else
				ci.Name = Name
			End If
			ci.ActiveConnection = ActiveConnection
			ci.Notifications = New ArrayList()
			ci.Properties = Properties

			_sdkapplications.Add(cg, ci)

			_alivetimestamps.Add(cg, DateTime.UtcNow)

			LogEvent("SDK connected from " & ci.Name, EventLogEntryType.Information, False, Me)

			Return cg
		Catch ex As Exception
			LogEvent("Connect: " & ex.Message, EventLogEntryType.Error, False, Me)

			Throw New Exception(ex.Message)
		Finally
		End Try
	End Function

	''' <summary>
	''' Looks the Guid up in the scheduler, player and SDK tables in that order and drains the first
	''' match. A logged-on Guid found in none of them falls through and returns Nothing.
	''' </summary>
	Public Function GetNotifications(ByVal ConnectionID As Guid) As ArrayList Implements IServer.GetNotifications
		Try
			If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
			Dim ar As ArrayList
			If _schedulerapplications.Contains(ConnectionID) Then
				Dim ci As ConnectionInfo = CType(_schedulerapplications.Item(ConnectionID), ConnectionInfo)
				' Copying the list and then replacing it with a fresh one empties the queue, so
				' each notification is returned by one call.
				ar = ci.Notifications.Clone
				ci.Notifications = New ArrayList()
				If ar.Count > 0 Then
					Return ar
				Else
					' An empty queue returns Nothing rather than an empty list.
					Return Nothing
				End If
			End If

			If _playerapplications.Contains(ConnectionID) Then
				Dim ci As ConnectionInfo = CType(_playerapplications.Item(ConnectionID), ConnectionInfo)
				ar = ci.Notifications.Clone
				ci.Notifications = New ArrayList()
				If ar.Count > 0 Then
					Return ar
				Else
					Return Nothing
				End If
			End If

			If _sdkapplications.Contains(ConnectionID) Then
				Dim ci As ConnectionInfo = CType(_sdkapplications.Item(ConnectionID), ConnectionInfo)
				ar = ci.Notifications.Clone
				ci.Notifications = New ArrayList()
				If ar.Count > 0 Then
					Return ar
				Else
					Return Nothing
				End If
			End If
		Catch ex As Exception
			' Errors, including a caller that is not logged on, are written to the debug log and
			' passed on, so the caller can tell them from an empty queue.
			LogDebug("GetNotifications: " & ex.Message)
			Throw New Exception(ex.Message)
		Finally
		End Try
	End Function

End Class
