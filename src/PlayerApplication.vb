Imports System.Data.SqlClient

''' <summary>
''' Abstract base for the player side of the IPlayerApplication contract: every interface member
''' except lifetime handling is MustOverride, so a concrete subclass supplies all behaviour, and
''' deriving from MarshalByRefObject lets a remoting client call an instance by reference across
''' process or AppDomain boundaries.
''' </summary>
<Serializable()> _
Public MustInherit Class PlayerApplication
    Inherits MarshalByRefObject
    Implements ValneRio.IPoint.IPlayerApplication

    ''' <summary>
    ''' Each Implements clause binds a MustOverride member to its IPlayerApplication counterpart, so
    ''' a subclass that overrides it satisfies the interface, and callers typed against the
    ''' interface reach the override.
    ''' </summary>
    Public MustOverride ReadOnly Property PlayerName() As String Implements IPlayerApplication.PlayerName
    Public MustOverride Sub LogServerMessage(ByVal s As String) Implements IPlayerApplication.LogServerMessage
    Public MustOverride Sub SetSystemTime(ByVal value As System.DateTime) Implements IPlayerApplication.SetSystemTime
    ''' <summary>
    ''' Record notifications come in Added/Changed/Deleted sets per IServer type, both here and
    ''' after PutFile; group players are the exception, with only Added and Deleted. Each call
    ''' carries a single object describing the affected record.
    ''' </summary>
    Public MustOverride Sub PlayerAdded(ByVal value As IServer.Player) Implements IPlayerApplication.PlayerAdded
    Public MustOverride Sub PlayerChanged(ByVal value As IServer.Player) Implements IPlayerApplication.PlayerChanged
    Public MustOverride Sub PlayerDeleted(ByVal value As IServer.Player) Implements IPlayerApplication.PlayerDeleted
    ''' <summary>
    ''' Reboot through StopViewer are parameterless commands whose behaviour lies entirely in the
    ''' subclass. [Exit] and [Stop] are bracketed because Exit and Stop are Visual Basic keywords.
    ''' </summary>
    Public MustOverride Sub Reboot() Implements IPlayerApplication.Reboot
    Public MustOverride Sub Shutdown() Implements IPlayerApplication.Shutdown
    Public MustOverride Sub Logoff() Implements IPlayerApplication.Logoff
    Public MustOverride Sub Restart() Implements IPlayerApplication.Restart
    Public MustOverride Sub [Exit]() Implements IPlayerApplication.[Exit]
    Public MustOverride Sub Start() Implements IPlayerApplication.Start
    Public MustOverride Sub [Stop]() Implements IPlayerApplication.[Stop]
    Public MustOverride Sub StartViewer() Implements IPlayerApplication.StartViewer
    Public MustOverride Sub StopViewer() Implements IPlayerApplication.StopViewer
    Public MustOverride Sub SynchronizeNow() Implements IPlayerApplication.SynchronizeNow
    ''' <summary>
    ''' PutFile receives a file's name together with its entire contents as one byte array, so the
    ''' whole file crosses the call boundary in a single invocation.
    ''' </summary>
    Public MustOverride Sub PutFile(ByVal name As String, ByVal file() As Byte) Implements IPlayerApplication.PutFile
    Public MustOverride Sub GroupAdded(ByVal value As IServer.Group) Implements IPlayerApplication.GroupAdded
    Public MustOverride Sub GroupChanged(ByVal value As IServer.Group) Implements IPlayerApplication.GroupChanged
    Public MustOverride Sub GroupDeleted(ByVal value As IServer.Group) Implements IPlayerApplication.GroupDeleted
    ''' <summary>
    ''' Group membership has no Changed member; a membership is only ever added or deleted.
    ''' </summary>
    Public MustOverride Sub GroupPlayerAdded(ByVal value As IServer.GroupPlayer) Implements IPlayerApplication.GroupPlayerAdded
    Public MustOverride Sub GroupPlayerDeleted(ByVal value As IServer.GroupPlayer) Implements IPlayerApplication.GroupPlayerDeleted
    Public MustOverride Sub PlaylistAdded(ByVal value As IServer.Playlist) Implements IPlayerApplication.PlaylistAdded
    Public MustOverride Sub PlaylistChanged(ByVal value As IServer.Playlist) Implements IPlayerApplication.PlaylistChanged
    Public MustOverride Sub PlaylistDeleted(ByVal value As IServer.Playlist) Implements IPlayerApplication.PlaylistDeleted
    Public MustOverride Sub TickerAdded(ByVal value As IServer.Ticker) Implements IPlayerApplication.TickerAdded
    Public MustOverride Sub TickerChanged(ByVal value As IServer.Ticker) Implements IPlayerApplication.TickerChanged
    Public MustOverride Sub TickerDeleted(ByVal value As IServer.Ticker) Implements IPlayerApplication.TickerDeleted
    Public MustOverride Sub TextMessageAdded(ByVal value As IServer.TextMessage) Implements IPlayerApplication.TextMessageAdded
    Public MustOverride Sub TextMessageChanged(ByVal value As IServer.TextMessage) Implements IPlayerApplication.TextMessageChanged
    Public MustOverride Sub TextMessageDeleted(ByVal value As IServer.TextMessage) Implements IPlayerApplication.TextMessageDeleted
    Public MustOverride Sub TextMessageAssignmentAdded(ByVal value As IServer.TextMessageAssignment) Implements IPlayerApplication.TextMessageAssignmentAdded
    Public MustOverride Sub TextMessageAssignmentChanged(ByVal value As IServer.TextMessageAssignment) Implements IPlayerApplication.TextMessageAssignmentChanged
    Public MustOverride Sub TextMessageAssignmentDeleted(ByVal value As IServer.TextMessageAssignment) Implements IPlayerApplication.TextMessageAssignmentDeleted
    Public MustOverride Sub PlaylistItemAdded(ByVal value As IServer.PlayListItem) Implements IPlayerApplication.PlaylistItemAdded
    Public MustOverride Sub PlaylistItemChanged(ByVal value As IServer.PlayListItem) Implements IPlayerApplication.PlaylistItemChanged
    Public MustOverride Sub PlaylistItemDeleted(ByVal value As IServer.PlayListItem) Implements IPlayerApplication.PlaylistItemDeleted
    Public MustOverride Sub AssignmentAdded(ByVal value As IServer.Assignment) Implements IPlayerApplication.AssignmentAdded
    Public MustOverride Sub AssignmentChanged(ByVal value As IServer.Assignment) Implements IPlayerApplication.AssignmentChanged
    Public MustOverride Sub AssignmentDeleted(ByVal value As IServer.Assignment) Implements IPlayerApplication.AssignmentDeleted

    ''' <summary>
    ''' The setting value is typed Object, so the override has to inspect or convert it according to
    ''' the setting name it arrives with.
    ''' </summary>
    Public MustOverride Sub ServerSetting(ByVal name As String, ByVal value As Object) Implements IPlayerApplication.ServerSetting
    ''' <summary>
    ''' Unlike the other ticker members, this passes only the ticker's numeric id, typed as Double,
    ''' and the new text, rather than a whole IServer.Ticker.
    ''' </summary>
    Public MustOverride Sub TickerTextChanged(ByVal tickerid As Double, ByVal text As String) Implements IPlayerApplication.TickerTextChanged

    ''' <summary>
    ''' Returning Nothing here gives the remoted object an infinite lease under .NET Remoting, so
    ''' the remote reference is not disconnected when a default lease would have run out.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Try
            InitializeLifetimeService = Nothing
        Catch ex As Exception
            ' Any exception is written to the event log under the source name EventsServer and
            ' then swallowed, so the function still returns Nothing to the remoting
            ' infrastructure.
            System.Diagnostics.EventLog.WriteEntry("EventsServer", ex.Message)
        End Try
    End Function
End Class
