Imports System.Data.SqlClient

''' <summary>
''' Abstract scheduler-side base that implements ISchedulerApplication entirely through MustOverride
''' members. As a MarshalByRefObject, it is used by reference when a remoting client calls it, and
''' the subclass instance runs every call in its own process.
''' </summary>
<Serializable()> _
Public MustInherit Class SchedulerApplication
    Inherits MarshalByRefObject
    Implements ValneRio.IPoint.ISchedulerApplication

    ''' <summary>
    ''' Every member is bound to ISchedulerApplication with Implements, so a subclass must override
    ''' all of them before it can be instantiated.
    ''' </summary>
    Public MustOverride ReadOnly Property SchedulerName() As String Implements ISchedulerApplication.SchedulerName

    ''' <summary>
    ''' Server log messages carry an EventLogEntryType such as Error, Warning or Information, which
    ''' lets the override choose how to record each one.
    ''' </summary>
    Public MustOverride Sub LogServerMessage(ByVal EventType As System.Diagnostics.EventLogEntryType, ByVal s As String) Implements ISchedulerApplication.LogServerMessage

    ''' <summary>
    ''' Player messages add the player's name as a separate argument beside the entry type and text,
    ''' so the override can attribute the message without parsing it.
    ''' </summary>
    Public MustOverride Sub LogPlayerMessage(ByVal EventType As System.Diagnostics.EventLogEntryType, ByVal name As String, ByVal s As String) Implements ISchedulerApplication.LogPlayerMessage

    Public MustOverride Sub SetSystemTime(ByVal value As System.DateTime) Implements ISchedulerApplication.SetSystemTime
    ''' <summary>
    ''' Record notifications come in Added/Changed/Deleted sets per IServer type. Group players are
    ''' the exception, with only Added and Deleted; each call passes one object describing the
    ''' affected record.
    ''' </summary>
    Public MustOverride Sub PlayerAdded(ByVal value As IServer.Player) Implements ISchedulerApplication.PlayerAdded
    Public MustOverride Sub PlayerChanged(ByVal value As IServer.Player) Implements ISchedulerApplication.PlayerChanged
    Public MustOverride Sub PlayerDeleted(ByVal value As IServer.Player) Implements ISchedulerApplication.PlayerDeleted
    ''' <summary>
    ''' Reports one player's playback state in a single call. It gives the current playlist's name,
    ''' file name and sequence as strings, plus the next playlist's name and the Date it is due.
    ''' </summary>
    Public MustOverride Sub PlayerPlaylistInfo(ByVal value As IServer.Player, ByVal CurrentPlaylistName As String, ByVal CurrentPlaylistFilename As String, ByVal CurrentPlaylistSequence As String, ByVal NextPlaylistName As String, ByVal NextPlaylistAt As Date) Implements ISchedulerApplication.PlayerPlaylistInfo
    ''' <summary>
    ''' The thumbnail arrives as a raw byte array paired with its player; the signature fixes no
    ''' image format.
    ''' </summary>
    Public MustOverride Sub PlayerThumbnail(ByVal value As IServer.Player, ByVal Thumbnail() As Byte) Implements ISchedulerApplication.PlayerThumbnail
    Public MustOverride Sub GroupAdded(ByVal value As IServer.Group) Implements ISchedulerApplication.GroupAdded
    Public MustOverride Sub GroupChanged(ByVal value As IServer.Group) Implements ISchedulerApplication.GroupChanged
    Public MustOverride Sub GroupDeleted(ByVal value As IServer.Group) Implements ISchedulerApplication.GroupDeleted
    Public MustOverride Sub GroupPlayerAdded(ByVal value As IServer.GroupPlayer) Implements ISchedulerApplication.GroupPlayerAdded
    Public MustOverride Sub GroupPlayerDeleted(ByVal value As IServer.GroupPlayer) Implements ISchedulerApplication.GroupPlayerDeleted
    Public MustOverride Sub PlaylistAdded(ByVal value As IServer.Playlist) Implements ISchedulerApplication.PlaylistAdded
    Public MustOverride Sub PlaylistChanged(ByVal value As IServer.Playlist) Implements ISchedulerApplication.PlaylistChanged
    Public MustOverride Sub PlaylistDeleted(ByVal value As IServer.Playlist) Implements ISchedulerApplication.PlaylistDeleted
    Public MustOverride Sub TickerAdded(ByVal value As IServer.Ticker) Implements ISchedulerApplication.TickerAdded
    Public MustOverride Sub TickerChanged(ByVal value As IServer.Ticker) Implements ISchedulerApplication.TickerChanged
    Public MustOverride Sub TickerDeleted(ByVal value As IServer.Ticker) Implements ISchedulerApplication.TickerDeleted
    Public MustOverride Sub TextMessageAdded(ByVal value As IServer.TextMessage) Implements ISchedulerApplication.TextMessageAdded
    Public MustOverride Sub TextMessageChanged(ByVal value As IServer.TextMessage) Implements ISchedulerApplication.TextMessageChanged
    Public MustOverride Sub TextMessageDeleted(ByVal value As IServer.TextMessage) Implements ISchedulerApplication.TextMessageDeleted
    Public MustOverride Sub TextMessageAssignmentAdded(ByVal value As IServer.TextMessageAssignment) Implements ISchedulerApplication.TextMessageAssignmentAdded
    Public MustOverride Sub TextMessageAssignmentChanged(ByVal value As IServer.TextMessageAssignment) Implements ISchedulerApplication.TextMessageAssignmentChanged
    Public MustOverride Sub TextMessageAssignmentDeleted(ByVal value As IServer.TextMessageAssignment) Implements ISchedulerApplication.TextMessageAssignmentDeleted
    Public MustOverride Sub PlaylistItemAdded(ByVal value As IServer.PlayListItem) Implements ISchedulerApplication.PlaylistItemAdded
    Public MustOverride Sub PlaylistItemChanged(ByVal value As IServer.PlayListItem) Implements ISchedulerApplication.PlaylistItemChanged
    Public MustOverride Sub PlaylistItemDeleted(ByVal value As IServer.PlayListItem) Implements ISchedulerApplication.PlaylistItemDeleted
    Public MustOverride Sub AssignmentAdded(ByVal value As IServer.Assignment) Implements ISchedulerApplication.AssignmentAdded
    Public MustOverride Sub AssignmentChanged(ByVal value As IServer.Assignment) Implements ISchedulerApplication.AssignmentChanged
    Public MustOverride Sub AssignmentDeleted(ByVal value As IServer.Assignment) Implements ISchedulerApplication.AssignmentDeleted

    ''' <summary>
    ''' Setting values are typed Object, so the override converts each one according to the name
    ''' passed with it.
    ''' </summary>
    Public MustOverride Sub ServerSetting(ByVal name As String, ByVal value As Object) Implements ISchedulerApplication.ServerSetting
    ''' <summary>
    ''' These three identify the player only by its Double id, not by an IServer.Player. An override
    ''' needing more than the id has to look the player up itself.
    ''' </summary>
    Public MustOverride Sub PlayerIsAlive(ByVal id As Double) Implements ISchedulerApplication.PlayerIsAlive
    Public MustOverride Sub PlayerConnected(ByVal id As Double) Implements ISchedulerApplication.PlayerConnected
    Public MustOverride Sub PlayerDisconnected(ByVal id As Double) Implements ISchedulerApplication.PlayerDisconnected

    ''' <summary>
    ''' Returning Nothing from InitializeLifetimeService gives the object an infinite remoting
    ''' lease. Clients therefore keep a usable reference however long they go between calls.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Try
            InitializeLifetimeService = Nothing
        Catch ex As Exception
            ' Exceptions are logged under the EventsServer source and not rethrown; the function
            ' then returns Nothing as well.
            System.Diagnostics.EventLog.WriteEntry("EventsServer", ex.Message)
        End Try
    End Function
End Class
