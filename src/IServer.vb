''' <summary>
''' Defines the server contract for scheduler, player and SDK programs. It covers connection setup
''' and testing, notification polling, file and home-folder transfer, settings and licensing. It
''' also has list, add, edit and delete operations for players, groups, playlists, tickers,
''' assignments and text messages, plus player commands, usage logging and mail. Connect returns a
''' Guid, and all members except Connect, the connection tests, SystemTime and the license
''' activation pair take that Guid as ConnectionID, so a caller gets it from Connect and passes it
''' on until Disconnect. The nested interfaces are the records these operations pass; each has a
''' Double DBID and refers to others by numeric id or by name string.
''' </summary>
Public Interface IServer

    'Connection management
    Function TestConnectScheduler(ByVal Site As String, ByVal AuthenticationString As String) As Boolean
    ''' <summary>
    ''' Like the neighbouring tests, this takes the site and authentication string that Connect uses
    ''' and returns only a Boolean, no connection id.
    ''' </summary>
    Function TestConnectPlayer(ByVal Site As String, ByVal AuthenticationString As String) As Boolean
    Function TestConnectSDK(ByVal Site As String, ByVal AuthenticationString As String) As Boolean

    ''' <summary>
    ''' The three Connect overloads differ only in the client interface they accept (scheduler,
    ''' player or SDK), and the client object itself is handed over with the call. Properties
    ''' carries extra name/value pairs in a Hashtable.
    ''' </summary>
    Function Connect(ByVal Site As String, ByVal Name As String, ByVal ActiveConnection As Boolean, ByVal client As ISchedulerApplication, ByVal AuthenticationString As String, ByVal Properties As Hashtable) As System.Guid
    Function Connect(ByVal Site As String, ByVal Name As String, ByVal ActiveConnection As Boolean, ByVal client As IPlayerApplication, ByVal AuthenticationString As String, ByVal Properties As Hashtable) As System.Guid
    Function Connect(ByVal Site As String, ByVal Name As String, ByVal ActiveConnection As Boolean, ByVal client As ISDKApplication, ByVal AuthenticationString As String, ByVal Properties As Hashtable) As System.Guid

    Sub Disconnect(ByVal ConnectionID As System.Guid)
    Sub IsAlive(ByVal ConnectionID As System.Guid)
    ''' <summary>
    ''' Uses the same EventLogEntryType severity as ISchedulerApplication.LogPlayerMessage, with the
    ''' player name passed separately from the text.
    ''' </summary>
    Sub LogPlayerMessage(ByVal ConnectionID As System.Guid, ByVal EventType As Diagnostics.EventLogEntryType, ByVal name As String, ByVal s As String)

    'Notifications
    Function GetNotifications(ByVal ConnectionID As System.Guid) As ArrayList

    'File management
    Function GetFile(ByVal ConnectionID As System.Guid, ByVal filename As String, ByVal offset As Integer, ByVal count As Integer) As Byte()
    ''' <summary>
    ''' GetFile reads a window given by offset and count, so a large file can be fetched in pieces,
    ''' for example offsets 0, 100000 and 200000 with count 100000 for a 250000-byte file. PutFile
    ''' sends a whole file in one array for the named player, the same name-and-bytes pair that
    ''' IPlayerApplication.PutFile receives.
    ''' </summary>
    Sub PutFile(ByVal ConnectionID As System.Guid, ByVal playername As String, ByVal filename As String, ByVal file() As Byte)
    Function FileInfo(ByVal ConnectionID As System.Guid, ByVal filename As String) As IOFileInfo
    ''' <summary>
    ''' IncludeSubFolders chooses whether the result covers the folder alone or its subfolders too.
    ''' </summary>
    Function FolderInfo(ByVal ConnectionID As System.Guid, ByVal folder As String, ByVal IncludeSubFolders As Boolean) As IODirectoryInfo
    ''' <summary>
    ''' Takes no ConnectionID; its Date matches the SetSystemTime value that both application
    ''' interfaces accept.
    ''' </summary>
    Function SystemTime() As Date

    'Home drive
    Function HomeDriveInfo(ByVal ConnectionID As System.Guid) As Collection
    ''' <summary>
    ''' Home-folder calls name the folder and the file separately; renames pass the old and new
    ''' name, and HomeAddFile carries the whole content as one byte array rather than in ranged
    ''' pieces like GetFile.
    ''' </summary>
    Sub HomeCreateFolder(ByVal ConnectionID As System.Guid, ByVal folder As String)
    Sub HomeRenameFolder(ByVal ConnectionID As System.Guid, ByVal OldFolder As String, ByVal NewFolder As String)
    Sub HomeDeleteFolder(ByVal ConnectionID As System.Guid, ByVal folder As String)
    Sub HomeAddFile(ByVal ConnectionID As System.Guid, ByVal folder As String, ByVal filename As String, ByVal file() As Byte)
    Sub HomeRenameFile(ByVal ConnectionID As System.Guid, ByVal folder As String, ByVal oldfilename As String, ByVal newfilename As String)
    Sub HomeDeleteFile(ByVal ConnectionID As System.Guid, ByVal folder As String, ByVal filename As String)

    'settings manangement
    Function GetSetting(ByVal ConnectionID As System.Guid, ByVal Name As String) As String
    ''' <summary>
    ''' Settings travel here as name/string pairs, while IPlayerApplication.ServerSetting hands a
    ''' value over as Object.
    ''' </summary>
    Sub SaveSetting(ByVal ConnectionID As System.Guid, ByVal Name As String, ByVal Value As String)

    'License
    ReadOnly Property IsLicensed(ByVal ConnectionID As System.Guid) As Boolean
    ''' <summary>
    ''' The license properties are indexed by ConnectionID and read as IsLicensed(id); MaxSchedulers
    ''' and MaxPlayers are Double counts. ActivateLicense and DeactivateLicense take no
    ''' ConnectionID, and deactivation returns a String.
    ''' </summary>
    ReadOnly Property EndDate(ByVal ConnectionID As System.Guid) As Date
    ReadOnly Property MaxSchedulers(ByVal ConnectionID As System.Guid) As Double
    ReadOnly Property MaxPlayers(ByVal ConnectionID As System.Guid) As Double
    Sub ActivateLicense(ByVal code As String)
    Function DeactivateLicense() As String

    'Player unit management
    Function Players(ByVal ConnectionID As System.Guid) As Collection
    ''' <summary>
    ''' Add, edit and delete each pass a whole Player record, the same type the application
    ''' interfaces receive in PlayerAdded, PlayerChanged and PlayerDeleted.
    ''' </summary>
    Sub AddPlayer(ByVal ConnectionID As System.Guid, ByVal value As IServer.Player)
    Sub EditPlayer(ByVal ConnectionID As System.Guid, ByVal value As IServer.Player)
    Sub DeletePlayer(ByVal ConnectionID As System.Guid, ByVal value As IServer.Player)
    ''' <summary>
    ''' Its string and date parameters line up with Player's CurrentPlaylist,
    ''' CurrentPlaylistFilename, CurrentPlaylistSequence, NextPlaylist and NextPlaylistAt.
    ''' CurrentTelevisionChannel has no Player property, and
    ''' ISchedulerApplication.PlayerPlaylistInfo omits it.
    ''' </summary>
    Sub UpdatePlaylistInfo(ByVal ConnectionID As System.Guid, ByVal value As IServer.Player, ByVal CurrentPlaylist As String, ByVal CurrentPlaylistFilename As String, ByVal CurrentPlaylistSequence As String, ByVal CurrentTelevisionChannel As Double, ByVal NextPlaylist As String, ByVal NextPlaylistAt As Date)
    Sub UpdateThumbnail(ByVal ConnectionID As System.Guid, ByVal value As IServer.Player, ByVal Thumbnail() As Byte)
    Function ThumbnailNeeded(ByVal ConnectionID As System.Guid) As Boolean

    ''' <summary>
    ''' These commands name a player by its Name string, not its DBID. IPlayerApplication has
    ''' members with matching names (Reboot, Shutdown, Logoff, Restart, Exit, StartViewer,
    ''' StopViewer) and a SynchronizeNow.
    ''' </summary>
    Sub RebootPlayer(ByVal ConnectionID As System.Guid, ByVal name As String)
    Sub ShutdownPlayer(ByVal ConnectionID As System.Guid, ByVal name As String)
    Sub LogoffPlayer(ByVal ConnectionID As System.Guid, ByVal name As String)
    Sub RestartPlayer(ByVal ConnectionID As System.Guid, ByVal name As String)
    Sub ExitPlayer(ByVal ConnectionID As System.Guid, ByVal name As String)
    Sub SynchronizeFolder(ByVal ConnectionID As System.Guid, ByVal name As String)
    Sub StartViewer(ByVal ConnectionID As System.Guid, ByVal name As String)
    Sub StopViewer(ByVal ConnectionID As System.Guid, ByVal name As String)

    'Player grouping management
    Function Groups(ByVal ConnectionID As System.Guid) As Collection
    Sub AddGroup(ByVal ConnectionID As System.Guid, ByVal value As IServer.Group)
    Sub EditGroup(ByVal ConnectionID As System.Guid, ByVal value As IServer.Group)
    Sub DeleteGroup(ByVal ConnectionID As System.Guid, ByVal value As IServer.Group)

    ''' <summary>
    ''' Sets a group's members from one Collection in a single call, while AddGroupPlayer and
    ''' DeleteGroupPlayer handle one GroupPlayer record each.
    ''' </summary>
    Sub SaveGroupPlayers(ByVal ConnectionID As System.Guid, ByVal group As IServer.Group, ByVal value As Collection)
    ''' <summary>
    ''' This overload has no group filter; the next one narrows the result to one group by numeric
    ''' id.
    ''' </summary>
    Function GroupPlayers(ByVal ConnectionID As System.Guid) As Collection
    Function GroupPlayers(ByVal ConnectionID As System.Guid, ByVal groupid As Double) As Collection
    Sub AddGroupPlayer(ByVal ConnectionID As System.Guid, ByVal value As IServer.GroupPlayer)
    Sub DeleteGroupPlayer(ByVal ConnectionID As System.Guid, ByVal value As IServer.GroupPlayer)

    'Playlist management
    Function Playlists(ByVal ConnectionID As System.Guid) As Collection
    Sub AddPlaylist(ByVal ConnectionID As System.Guid, ByVal value As IServer.Playlist)
    Sub EditPlaylist(ByVal ConnectionID As System.Guid, ByVal value As IServer.Playlist)
    Sub DeletePlaylist(ByVal ConnectionID As System.Guid, ByVal value As IServer.Playlist)

    ''' <summary>
    ''' Works like SaveGroupPlayers, taking a playlist and a Collection of its items in one call.
    ''' </summary>
    Sub SavePlaylistItems(ByVal ConnectionID As System.Guid, ByVal playlist As IServer.Playlist, ByVal value As Collection)
    ''' <summary>
    ''' Both PlaylistItems overloads carry FoundFilesOnly; the second narrows to one playlist by a
    ''' numeric id like PlayListItem's PlaylistID field.
    ''' </summary>
    Function PlaylistItems(ByVal ConnectionID As System.Guid, ByVal FoundFilesOnly As Boolean) As Collection
    Function PlaylistItems(ByVal ConnectionID As System.Guid, ByVal playlistid As Double, ByVal FoundFilesOnly As Boolean) As Collection
    Sub AddPlaylistItem(ByVal ConnectionID As System.Guid, ByVal value As IServer.PlayListItem)
    Sub EditPlaylistItem(ByVal ConnectionID As System.Guid, ByVal value As IServer.PlayListItem)
    Sub DeletePlaylistItem(ByVal ConnectionID As System.Guid, ByVal value As IServer.PlayListItem)

    'Ticker management
    Function Tickers(ByVal ConnectionID As System.Guid) As Collection
    Sub AddTicker(ByVal ConnectionID As System.Guid, ByVal value As IServer.Ticker)
    Sub EditTicker(ByVal ConnectionID As System.Guid, ByVal value As IServer.Ticker)
    Sub DeleteTicker(ByVal ConnectionID As System.Guid, ByVal value As IServer.Ticker)
    ''' <summary>
    ''' Looks up a ticker's text by numeric id, the same key that
    ''' IPlayerApplication.TickerTextChanged uses.
    ''' </summary>
    Function TickerText(ByVal ConnectionID As System.Guid, ByVal tickerid As Double) As String

    'Assignments
    Function Assignments(ByVal ConnectionID As System.Guid) As Collection
    ''' <summary>
    ''' Assignments can be listed for all, for one group id, or for one player id, and the player
    ''' overload also takes IncludeGroupAssignments. These filters use numeric ids even though
    ''' Assignment names its group and player as strings.
    ''' </summary>
    Function Assignments(ByVal ConnectionID As System.Guid, ByVal groupid As Double) As Collection
    Function Assignments(ByVal ConnectionID As System.Guid, ByVal playerid As Double, ByVal IncludeGroupAssignments As Boolean) As Collection
    Sub AddAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.Assignment)
    Sub EditAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.Assignment)
    Sub DeleteAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.Assignment)
    ''' <summary>
    ''' Takes a GroupID and a PlayerID together with one Collection of assignments in a single call.
    ''' </summary>
    Sub SaveAssignments(ByVal ConnectionID As System.Guid, ByVal GroupID As Double, ByVal PlayerID As Double, ByVal value As Collection)

    'Message Management
    Function TextMessages(ByVal ConnectionID As System.Guid) As Collection
    Sub AddTextMessage(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessage)
    Sub EditTextMessage(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessage)
    Sub DeleteTextMessage(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessage)
    ''' <summary>
    ''' Reports on a message by its numeric id and a numeric Type code rather than passing a
    ''' TextMessageAssignment record.
    ''' </summary>
    Sub StatusTextMessage(ByVal ConnectionID As System.Guid, ByVal TextMessageID As Double, ByVal Type As Double)

    Function TextMessageAssignments(ByVal ConnectionID As System.Guid) As Collection
    Sub AddTextMessageAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessageAssignment)
    Sub EditTextMessageAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessageAssignment)
    Sub DeleteTextMessageAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessageAssignment)

    'Logging
    Sub UsageLog(ByVal ConnectionID As System.Guid, ByVal Player As String, ByVal Playlist As String, ByVal Type As Double, ByVal Item As String, ByVal Start As Date, ByVal [Stop] As Date)
    ''' <summary>
    ''' Takes the same player, playlist, type and item as UsageLog, without the Start and Stop
    ''' times.
    ''' </summary>
    Sub UsageCloseFile(ByVal ConnectionID As System.Guid, ByVal Player As String, ByVal Playlist As String, ByVal Type As Double, ByVal Item As String)
    ''' <summary>
    ''' Player and Type are arrays, so one query covers several players and types over the Start to
    ''' Stop range, and the result is a DataTable rather than a Collection.
    ''' </summary>
    Function GetUsage(ByVal ConnectionID As System.Guid, ByVal Player() As String, ByVal Type() As Double, ByVal Start As Date, ByVal [Stop] As Date) As System.Data.DataTable

    'Mail
    Sub SendMail(ByVal ConnectionID As System.Guid, ByVal FromAddress As String, ByVal ToAddress As String, ByVal CcAddress As String, ByVal SMTPServer As String, ByVal Subject As String, ByVal Body As String, ByVal Port As Integer, ByVal RequiresAuthentication As Boolean, ByVal Username As String, ByVal Password As String, ByVal SSL As Boolean, ByVal RaiseErrors As Boolean)

    ''' <summary>
    ''' Holds one player unit's settings and status, passed whole by AddPlayer, EditPlayer,
    ''' DeletePlayer and the Player callbacks of both application interfaces.
    ''' </summary>
    Interface Player
        Property DBID() As Double
        Property Name() As String
        Property Description() As String
        Property SoundEnabled() As Boolean
        Property SoundVolume() As Double
        Property HideRecycleBin() As Boolean
        Property ProgramType() As Double
        Property AutoLogon() As Boolean
        Property AutoLogonUsername() As String
        Property AutoLogonPassword() As String
        Property MonitorEnergySaveMode() As Boolean
        Property MonitorScreenCapture() As Double
        Property DisplayMonitor() As Double
        Property PowerPointObjectResize() As Boolean
        Property FolderSynchronization() As Boolean
        Property SynchronizeSchedule() As Double
        Property SynchronizeAt() As Double
        Property RemoteFolder() As String
        Property LocalFolder() As String
        Property TVInput() As Double
        Property LogUsage() As Boolean
        Property HomeFolder() As String
        Property TempFolder() As String
        Property BackColor() As System.Drawing.Color
        Property Version() As String
        Property ScreenWidth() As Integer
        Property ScreenHeight() As Integer
        Property FTPUpload() As Boolean
        Property FTPServer() As String
        Property FTPFolder() As String
        Property FTPUsername() As String
        Property FTPPassword() As String
        Property FTPFilename() As String
        ''' <summary>
        ''' These five status fields match the UpdatePlaylistInfo parameters of the same names.
        ''' </summary>
        Property CurrentPlaylist() As String
        Property CurrentPlaylistFilename() As String
        Property CurrentPlaylistSequence() As String
        Property NextPlaylist() As String
        Property NextPlaylistAt() As Date
    End Interface

    Interface Group
        Property DBID() As Double
        Property Name() As String
        Property Description() As String
    End Interface

    ''' <summary>
    ''' Links a group and a player by name strings, not by DBID.
    ''' </summary>
    Interface GroupPlayer
        Property DBID() As Double
        Property Group() As String
        Property Player() As String
    End Interface

    ''' <summary>
    ''' PlaylistID ties the item to a playlist by number, unlike GroupPlayer and Assignment, which
    ''' use names; Sequence is a Double and Expiration a Date.
    ''' </summary>
    Interface PlayListItem
        Property DBID() As Double
        Property PlaylistID() As Double
        Property Sequence() As Double
        Property Folder() As String
        Property Filename() As String
        Property Description() As String
        Property Expiration() As Date
    End Interface

    Interface Playlist
        Property DBID() As Double
        Property Name() As String
        Property Description() As String
        Property Type() As Double
        Property Selection() As Double
        Property FolderFiles() As Double
        Property CopyLocal() As Boolean
        Property Randomize() As Boolean
        Property AdvanceTime() As Double
        Property Animation() As Double
        Property AnimationSpeed() As Double
    End Interface

    Interface TextMessage
        Property DBID() As Double
        Property Title() As String
        Property Message() As String
        Property SendAt() As Date
        Property AutoClose() As Double
        Property RequestAcknowledgement() As Boolean
        Property UserClose() As Boolean
    End Interface

    ''' <summary>
    ''' Joins a message, by numeric TextMessageID, to a player, by name, and carries four Date
    ''' stamps.
    ''' </summary>
    Interface TextMessageAssignment
        Property DBID() As Double
        Property TextMessageID() As Double
        Property Player() As String
        Property Arrived() As Date
        Property Displayed() As Date
        Property Acknowledged() As Date
        Property Closed() As Date
    End Interface

    ''' <summary>
    ''' Text holds fixed content, while Database, DataObject, DataField and RecordSeparator share
    ''' their names with the parameters of GetDatabaseTickerText in modTicker.
    ''' </summary>
    Interface Ticker
        Property DBID() As Double
        Property Name() As String
        Property Description() As String
        Property Mode() As Double
        Property Text() As String
        Property BackColor() As System.Drawing.Color
        Property FontColor() As System.Drawing.Color
        Property Font() As String
        Property Location() As Double
        Property Size() As Integer
        Property Speed() As Integer
        Property Direction() As Double
        Property Database() As String
        Property DataObject() As String
        Property DataField() As String
        Property RecordSeparator() As String
        Property RefreshRate() As Double
    End Interface

    ''' <summary>
    ''' Group and Player are name strings. Dates are bounded by DateFrom and DateTo, times by the
    ''' TimeSpan pair, and each weekday has its own Boolean flag.
    ''' </summary>
    Interface Assignment
        Property DBID() As Double
        Property Group() As String
        Property Player() As String
        Property Type() As Double
        Property Playlist() As String
        Property Ticker() As String
        Property Priority() As Double
        Property DateFrom() As Date
        Property DateTo() As Date
        Property TimeFrom() As TimeSpan
        Property TimeTo() As TimeSpan
        Property Mondays() As Boolean
        Property Tuesdays() As Boolean
        Property Wednesdays() As Boolean
        Property Thursdays() As Boolean
        Property Fridays() As Boolean
        Property Saturdays() As Boolean
        Property Sundays() As Boolean

        ''' <summary>
        ''' The TV and MMS settings come in parallel blocks of mode, position, size and channel;
        ''' TVChannel is a Double while MMSChannel is a String.
        ''' </summary>
        Property TVMode() As Double
        Property TVLeft() As Double
        Property TVTop() As Double
        Property TVWidth() As Double
        Property TVHeight() As Double
        Property TVChannel() As Double

        Property MMSMode() As Double
        Property MMSLeft() As Double
        Property MMSTop() As Double
        Property MMSWidth() As Double
        Property MMSHeight() As Double
        Property MMSChannel() As String
    End Interface

End Interface
