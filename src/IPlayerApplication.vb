''' <summary>
''' Declares what a player program must accept from the server side. It takes added, changed and
''' deleted notices for each IServer record type it follows; group members get only added and
''' deleted. It also takes machine and viewer commands whose names parallel IServer's RebootPlayer
''' through StopViewer, a clock setting, file delivery and setting values. An object of this type is
''' what the player overload of IServer.Connect receives. Record notices pass the whole nested
''' IServer record; only TickerTextChanged uses a bare ticker id.
''' </summary>
Public Interface IPlayerApplication
    ReadOnly Property PlayerName() As String

    Sub LogServerMessage(ByVal s As String)

    Sub SetSystemTime(ByVal value As Date)

    Sub PlayerAdded(ByVal value As IServer.Player)
    Sub PlayerChanged(ByVal value As IServer.Player)
    Sub PlayerDeleted(ByVal value As IServer.Player)

    Sub Reboot()
    Sub Shutdown()
    Sub Logoff()
    Sub Restart()
    Sub [Exit]()

    Sub Start()
    Sub [Stop]()

    Sub StartViewer()
    Sub StopViewer()

    Sub SynchronizeNow()

    ''' <summary>
    ''' Receives a file as one complete byte array with its name; IServer.PutFile takes the same
    ''' pair plus a player name.
    ''' </summary>
    Sub PutFile(ByVal name As String, ByVal file() As Byte)

    Sub GroupAdded(ByVal value As IServer.Group)
    Sub GroupChanged(ByVal value As IServer.Group)
    Sub GroupDeleted(ByVal value As IServer.Group)

    Sub GroupPlayerAdded(ByVal value As IServer.GroupPlayer)
    Sub GroupPlayerDeleted(ByVal value As IServer.GroupPlayer)

    Sub PlaylistAdded(ByVal value As IServer.Playlist)
    Sub PlaylistChanged(ByVal value As IServer.Playlist)
    Sub PlaylistDeleted(ByVal value As IServer.Playlist)

    Sub PlaylistItemAdded(ByVal value As IServer.PlayListItem)
    Sub PlaylistItemChanged(ByVal value As IServer.PlayListItem)
    Sub PlaylistItemDeleted(ByVal value As IServer.PlayListItem)

    Sub AssignmentAdded(ByVal value As IServer.Assignment)
    Sub AssignmentChanged(ByVal value As IServer.Assignment)
    Sub AssignmentDeleted(ByVal value As IServer.Assignment)

    Sub TickerAdded(ByVal value As IServer.Ticker)
    Sub TickerChanged(ByVal value As IServer.Ticker)
    Sub TickerDeleted(ByVal value As IServer.Ticker)
    Sub TickerTextChanged(ByVal tickerid As Double, ByVal text As String)

    Sub TextMessageAdded(ByVal value As IServer.TextMessage)
    Sub TextMessageChanged(ByVal value As IServer.TextMessage)
    Sub TextMessageDeleted(ByVal value As IServer.TextMessage)

    Sub TextMessageAssignmentAdded(ByVal value As IServer.TextMessageAssignment)
    Sub TextMessageAssignmentChanged(ByVal value As IServer.TextMessageAssignment)
    Sub TextMessageAssignmentDeleted(ByVal value As IServer.TextMessageAssignment)

    Sub ServerSetting(ByVal name As String, ByVal value As Object)

End Interface
