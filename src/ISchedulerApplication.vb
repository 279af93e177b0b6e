''' <summary>
''' Declares what a scheduler program must accept. It gets added, changed and deleted notices for
''' the same IServer record types a player gets, and again group members get only added and deleted.
''' It also gets severity-tagged log messages for the server and for named players, player status
''' reports and setting values. Unlike IPlayerApplication it carries no machine commands or file
''' delivery, and it learns of player liveness and connection changes by numeric id. An object of
''' this type is what the scheduler overload of IServer.Connect receives.
''' </summary>
Public Interface ISchedulerApplication

    ReadOnly Property SchedulerName() As String

    Sub LogServerMessage(ByVal EventType As Diagnostics.EventLogEntryType, ByVal s As String)
    Sub LogPlayerMessage(ByVal EventType As Diagnostics.EventLogEntryType, ByVal name As String, ByVal s As String)

    Sub SetSystemTime(ByVal value As Date)

    Sub PlayerAdded(ByVal value As IServer.Player)
    Sub PlayerChanged(ByVal value As IServer.Player)
    Sub PlayerDeleted(ByVal value As IServer.Player)

    ''' <summary>
    ''' Takes the same playlist status values as IServer.UpdatePlaylistInfo except
    ''' CurrentTelevisionChannel, together with the player record they belong to.
    ''' </summary>
    Sub PlayerPlaylistInfo(ByVal value As IServer.Player, ByVal CurrentPlaylistName As String, ByVal CurrentPlaylistFilename As String, ByVal CurrentPlaylistSequence As String, ByVal NextPlaylistName As String, ByVal NextPlaylistAt As Date)
    Sub PlayerThumbnail(ByVal value As IServer.Player, ByVal Thumbnail() As Byte)

    Sub GroupAdded(ByVal value As IServer.Group)
    Sub GroupChanged(ByVal value As IServer.Group)
    Sub GroupDeleted(ByVal value As IServer.Group)

    Sub GroupPlayerAdded(ByVal value As IServer.GroupPlayer)
    Sub GroupPlayerDeleted(ByVal value As IServer.GroupPlayer)

    Sub PlaylistAdded(ByVal value As IServer.Playlist)
    Sub PlaylistChanged(ByVal value As IServer.Playlist)
    Sub PlaylistDeleted(ByVal value As IServer.Playlist)

    Sub TickerAdded(ByVal value As IServer.Ticker)
    Sub TickerChanged(ByVal value As IServer.Ticker)
    Sub TickerDeleted(ByVal value As IServer.Ticker)

    Sub TextMessageAdded(ByVal value As IServer.TextMessage)
    Sub TextMessageChanged(ByVal value As IServer.TextMessage)
    Sub TextMessageDeleted(ByVal value As IServer.TextMessage)

    Sub TextMessageAssignmentAdded(ByVal value As IServer.TextMessageAssignment)
    Sub TextMessageAssignmentChanged(ByVal value As IServer.TextMessageAssignment)
    Sub TextMessageAssignmentDeleted(ByVal value As IServer.TextMessageAssignment)

    Sub PlaylistItemAdded(ByVal value As IServer.PlayListItem)
    Sub PlaylistItemChanged(ByVal value As IServer.PlayListItem)
    Sub PlaylistItemDeleted(ByVal value As IServer.PlayListItem)

    Sub AssignmentAdded(ByVal value As IServer.Assignment)
    Sub AssignmentChanged(ByVal value As IServer.Assignment)
    Sub AssignmentDeleted(ByVal value As IServer.Assignment)

    Sub ServerSetting(ByVal name As String, ByVal value As Object)

    ''' <summary>
    ''' The id is a Double, the same type as the DBID of IServer.Player.
    ''' </summary>
    Sub PlayerIsAlive(ByVal id As Double)
    Sub PlayerConnected(ByVal id As Double)
    Sub PlayerDisconnected(ByVal id As Double)

End Interface
