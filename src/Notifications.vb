' Fans out server-side events to connected scheduler and player applications, with one notice
' object per connection. Each public event method takes a snapshot copy of the scheduler table,
' the player table or both. For each selected Server.ConnectionInfo it builds the matching nested
' notice type. It then runs that notice's Send on a new thread when the connection is active, or
' appends the notice under a lock to the connection's Notifications list for later delivery. Each
' Send makes the remote call and absorbs any failure: scheduler-side failures are dropped, and
' player-side failures go to Server.SendErrorOnPlayer when a Server was supplied. The notice types
' are Serializable and hold only public fields, so a queued notice keeps everything it needs to be
' delivered later.
Imports System.Threading

''' <summary>
''' _schedulerapplications and _playerapplications are the state shared by every method here. Their
''' values must be Server.ConnectionInfo, because every loop casts each value to that type. A value
''' of another type throws InvalidCastException, and the surrounding Catch swallows it, which also
''' ends the broadcast at that entry.
''' </summary>
Public Class Notifications


    ''' <summary>
    ''' Tells a notice's Send which remote method to call. The members take the default values 0, 1
    ''' and 2 in declaration order. A notice whose Action holds any other integer matches no Case,
    ''' so it sends nothing and raises no error.
    ''' </summary>
    Public Enum EventAction
        Added
        Changed
        Deleted
    End Enum

    ''' <summary>
    ''' Relays a server log entry, made of a severity and its text, to the connections in both
    ''' tables. The remote side receives only EventType and s. srv is stored only on the notices
    ''' built from the player table.
    ''' </summary>
    Public Sub LogServerMessage(ByVal srv As Server, ByVal EventType As System.Diagnostics.EventLogEntryType, ByVal s As String)

        ' One Try spans both loops. An exception anywhere, such as a failing cast, silently
        ' abandons the rest of the broadcast. Connections not yet visited then get no notice, and
        ' a failure in the scheduler loop also skips the whole player table.
        Try

            ' Clone makes a shallow copy of the table, so enumerating it is not broken when
            ' another thread adds or removes a connection meanwhile. The ConnectionInfo objects
            ' are still the live instances, so ActiveConnection and Notifications are read as they
            ' are right now.
            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                ' The hashtable key is never read; only the ConnectionInfo value matters. If two
                ' keys point to the same ConnectionInfo, that connection gets two notices.
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim app As ISchedulerApplication = conninfo.SchedulerApplication
                ' A new notice is built for each connection, so a queued notice shares no fields
                ' with a notice already running on another connection's thread.
                Dim notice As New tLogServerMessage()
                notice.SchedulerApp = app
                notice.EventType = EventType
                notice.Message = s
                ' ActiveConnection decides between immediate delivery and queueing. When it is
                ' true, each notice gets its own thread, so a slow or stuck remote call holds up
                ' neither this caller nor the other connections. When it is false, the notice
                ' waits on the connection's own list.
                If conninfo.ActiveConnection Then
                    ' New threads are foreground by default, so a Send blocked on a remote call
                    ' can keep the process from exiting until it returns. Threads started for one
                    ' connection finish in no fixed order, so two quick events may arrive at the
                    ' remote side swapped.
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    ' Locking the Notifications object itself serializes this Add with any other
                    ' code that locks the same object. Code that reads or drains the list must
                    ' take this same lock, or it may see the list while it is being changed.
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While


            ' The same variables are reused for the player table. A second, separate clone is
            ' taken here, so a connection registered between the two clones can appear in this
            ' pass even though it was missing from the first.
            tmp = CType(_playerapplications.Clone, Hashtable)
            d = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim app As IPlayerApplication = conninfo.PlayerApplication
                Dim notice As New tLogServerMessage()
                ' Parent is set only on the notices built in this loop; the scheduler-loop notices
                ' above leave it Nothing.
                notice.Parent = srv
                notice.PlayerApp = app
                notice.EventType = EventType
                notice.Message = s
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Delivery record for LogServerMessage. Send reads SchedulerApp, EventType and Message. When
    ''' SchedulerApp is Nothing, Send makes no call.
    ''' </summary>
    <Serializable()> Public Class tLogServerMessage
        Public Parent As Server 'only Not Serializable when there is no connection, but that is overkill for this event
        Public SchedulerApp As ISchedulerApplication
        Public PlayerApp As IPlayerApplication
        Public EventType As System.Diagnostics.EventLogEntryType
        Public Message As String


        ''' <summary>
        ''' Any exception from the remote call is swallowed, including one caused by a dropped
        ''' connection. Nothing is reported or retried, and the thread simply ends.
        ''' </summary>
        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then
                    SchedulerApp.LogServerMessage(EventType, Message)
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Relays a log entry tied to a player name to scheduler connections only; player applications
    ''' get nothing from this method. name is passed on without any check and may be Nothing.
    ''' </summary>
    Public Sub LogPlayerMessage(ByVal EventType As System.Diagnostics.EventLogEntryType, ByVal name As String, ByVal s As String)

        Try

            ' Only the scheduler table is cloned here, so a failure in this loop skips no other
            ' table.
            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim app As ISchedulerApplication = conninfo.SchedulerApplication
                Dim notice As New tLogPlayerMessage()
                notice.SchedulerApp = app
                notice.EventType = EventType
                notice.Player = name
                notice.Message = s
                ' A connection that is inactive now keeps the entry on its list. Whatever drains
                ' that list later delivers the entry, with the same fields it had at the time of
                ' this call.
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Delivery record for LogPlayerMessage. Player holds the player's name as a string, not a
    ''' Server.Player object.
    ''' </summary>
    <Serializable()> Public Class tLogPlayerMessage
        Public SchedulerApp As ISchedulerApplication
        Public EventType As System.Diagnostics.EventLogEntryType
        Public Player As String
        Public Message As String


        ''' <summary>
        ''' Calls LogPlayerMessage with EventType, Player and Message in that order. A failure is
        ''' dropped, just as in the other scheduler-only notices.
        ''' </summary>
        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then
                    SchedulerApp.LogPlayerMessage(EventType, Player, Message)
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Broadcasts a named setting and its value to both tables. value is typed Object and is passed
    ''' on unchanged, so this code does not check whether the value fits the name.
    ''' </summary>
    Public Sub ServerSettingEvent(ByVal srv As Server, ByVal name As String, ByVal value As Object)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                ' This notice keeps the whole ConnectionInfo rather than a single application
                ' reference. Send therefore reads SchedulerApplication and PlayerApplication at
                ' delivery time, which for a queued notice may come well after this call.
                Dim notice As New tServerSettingEvent()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.Name = name
                notice.Value = value
                ' The two loops differ only in the table they read. Both build the same notice
                ' type, and that notice tries both application references of its connection.
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

            ' Worked example: with 2 scheduler entries, 1 of them active, and 3 player entries, 2
            ' of them active, 5 notices are built. 3 of them start threads, and 2 are queued, one
            ' on each inactive connection's list.
            tmp = CType(_playerapplications.Clone, Hashtable)
            d = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tServerSettingEvent()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.Name = name
                notice.Value = value
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record that holds the connection, so one notice can reach both the scheduler
    ''' application and the player application on that connection.
    ''' </summary>
    <Serializable()> Public Class tServerSettingEvent
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Name As String
        Public Value As Object


        ''' <summary>
        ''' conninfo must be set. The player-side Catch reads conninfo.Name, so a Nothing conninfo
        ''' would throw again inside that Catch, and the exception would leave Send on its thread.
        ''' </summary>
        Public Sub Send()
            Try
                ' The scheduler-side Catch reports nothing, so a scheduler that failed to take the
                ' setting cannot be told apart from one that took it.
                If Not conninfo.SchedulerApplication Is Nothing Then
                    conninfo.SchedulerApplication.ServerSetting(Name, Value)
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try

            ' The player call has its own Try, so it still runs when the scheduler call above
            ' threw. If a single ConnectionInfo holds both applications, each one receives the
            ' setting from this one notice.
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    conninfo.PlayerApplication.ServerSetting(Name, Value)
                End If
            Catch ex As Exception
                ' SendErrorOnPlayer receives only the connection's name; the exception object and
                ' its message are discarded. A notice built with Parent Nothing fails silently.
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Forwards a liveness signal for the player with this id to scheduler connections only, by
    ''' calling PlayerIsAlive. id is a Double, passed on unchanged and with no range check.
    ''' </summary>
    Public Sub IsAlive(ByVal id As Double)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim app As ISchedulerApplication = conninfo.SchedulerApplication
                ' The notice captures the application reference now. If the connection later swaps
                ' its SchedulerApplication, a queued notice still uses the reference captured
                ' here.
                Dim notice As New tIsAlive()
                notice.SchedulerApp = app
                notice.ID = id
                ' Same active-or-queued choice as the other broadcasts. A stream of IsAlive calls
                ' to an inactive connection adds one list entry per call, with no merging of
                ' repeats.
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for IsAlive; ID is its only payload.
    ''' </summary>
    <Serializable()> Public Class tIsAlive
        Public SchedulerApp As ISchedulerApplication
        Public ID As Double


        ''' <summary>
        ''' The single-line If makes no call when SchedulerApp is Nothing. Nothing is reported in
        ''' that case, and nothing is reported when the call fails either.
        ''' </summary>
        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then SchedulerApp.PlayerIsAlive(ID)
            Catch ex As Exception
                ' Did not work: who cares
            End Try

        End Sub
    End Class
    ''' <summary>
    ''' Tells each scheduler connection, through PlayerConnected, that the player with this id has
    ''' connected. Player applications are not told.
    ''' </summary>
    Public Sub PlayerConnected(ByVal id As Double)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim app As ISchedulerApplication = conninfo.SchedulerApplication
                Dim notice As New tPlayerConnected()
                notice.SchedulerApp = app
                notice.ID = id
                ' Queued notices for an inactive connection stay in the order they were added. An
                ' active connection has no such ordering, because each notice runs on its own
                ' thread.
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for PlayerConnected, with the same shape as tIsAlive.
    ''' </summary>
    <Serializable()> Public Class tPlayerConnected
        Public SchedulerApp As ISchedulerApplication
        Public ID As Double


        ''' <summary>
        ''' Any failure is dropped, so a scheduler that missed the connect notice gets no second
        ''' attempt from this code.
        ''' </summary>
        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then SchedulerApp.PlayerConnected(ID)
            Catch ex As Exception
                ' Did not work: who cares
            End Try

        End Sub
    End Class

    ''' <summary>
    ''' Counterpart of PlayerConnected. For an active scheduler connection, the connect and
    ''' disconnect notices run on separate threads, and nothing here makes the disconnect arrive
    ''' after the connect.
    ''' </summary>
    Public Sub PlayerDisconnected(ByVal id As Double)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim app As ISchedulerApplication = conninfo.SchedulerApplication
                Dim notice As New tPlayerDisconnected()
                notice.SchedulerApp = app
                notice.ID = id
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for PlayerDisconnected; ID is the only payload.
    ''' </summary>
    <Serializable()> Public Class tPlayerDisconnected
        Public SchedulerApp As ISchedulerApplication
        Public ID As Double


        ''' <summary>
        ''' Calls PlayerDisconnected on the captured scheduler application; any exception ends the
        ''' thread quietly.
        ''' </summary>
        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then SchedulerApp.PlayerDisconnected(ID)
            Catch ex As Exception
                ' Did not work: who cares
            End Try

        End Sub
    End Class

    ''' <summary>
    ''' Broadcasts the addition, change or deletion of a Server.Player to both tables. action
    ''' selects the remote method inside tPlayer.Send, not here, so this method builds the same
    ''' notice whatever the action.
    ''' </summary>
    Public Sub PlayerEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.Player)

        Try

            ' The scheduler pass comes first. If it throws, the player pass below never runs,
            ' because the one Catch covers both.
            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tPlayer()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.Player = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

            ' In the player pass srv is set too, as it is in the scheduler pass, so a failing
            ' player call in either notice can be reported through Parent.
            tmp = CType(_playerapplications.Clone, Hashtable)
            d = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tPlayer()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.Player = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for PlayerEvent. Action maps Added, Changed and Deleted to PlayerAdded,
    ''' PlayerChanged and PlayerDeleted on whichever applications the connection holds.
    ''' </summary>
    <Serializable()> Public Class tPlayer
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Player As Server.Player
        Public Action As EventAction


        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    ' Example: Action = EventAction.Changed, whose value is 1, selects
                    ' PlayerChanged(Player). A value outside the enum matches no Case, so the
                    ' block ends with no call and no error.
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.PlayerAdded(Player)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.PlayerChanged(Player)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.PlayerDeleted(Player)
                    End Select
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try

            ' The player side uses the same Action mapping. It runs even when the scheduler side
            ' threw, because each side has its own Try.
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.PlayerAdded(Player)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.PlayerChanged(Player)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.PlayerDeleted(Player)
                    End Select
                End If
            Catch ex As Exception
                ' The Parent check keeps this Catch from throwing when a notice was built without
                ' a Server. Without it, a NullReferenceException would leave Send on a thread that
                ' has no handler for it.
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Same two-pass broadcast as PlayerEvent, for a Server.Group, built on tGroup notices.
    ''' </summary>
    Public Sub GroupEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.Group)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tGroup()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.Group = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

            ' A fresh clone of the player table is taken here, after the whole scheduler pass has
            ' run.
            tmp = CType(_playerapplications.Clone, Hashtable)
            d = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tGroup()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.Group = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for GroupEvent. Action maps to GroupAdded, GroupChanged or GroupDeleted on
    ''' each application the connection holds.
    ''' </summary>
    <Serializable()> Public Class tGroup
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Group As Server.Group
        Public Action As EventAction


        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    ' Scheduler side first. A failure here is swallowed and does not stop the
                    ' player side below.
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.GroupAdded(Group)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.GroupChanged(Group)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.GroupDeleted(Group)
                    End Select
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try

            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.GroupAdded(Group)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.GroupChanged(Group)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.GroupDeleted(Group)
                    End Select
                End If
            Catch ex As Exception
                ' Player-side failures are reported by connection name only, and only when Parent
                ' is set.
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Broadcasts a group-membership record, a Server.GroupPlayer, to both tables. Only Added and
    ''' Deleted have remote methods in tGroupPlayer.Send. With EventAction.Changed, one notice per
    ''' connection is still built and then started or queued, but none of them delivers anything.
    ''' </summary>
    Public Sub GroupPlayerEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.GroupPlayer)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tGroupPlayer()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.GroupPlayer = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

            ' The player pass mirrors the scheduler pass; each pass builds its own notice objects,
            ' even for the same value.
            tmp = CType(_playerapplications.Clone, Hashtable)
            d = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tGroupPlayer()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.GroupPlayer = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for GroupPlayerEvent. Only Added and Deleted map to remote calls.
    ''' </summary>
    <Serializable()> Public Class tGroupPlayer
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public GroupPlayer As Server.GroupPlayer
        Public Action As EventAction


        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    ' There is no Changed case, so Changed leaves the Select with no call, on both
                    ' sides.
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.GroupPlayerAdded(GroupPlayer)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.GroupPlayerDeleted(GroupPlayer)

                    End Select
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try

            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    ' The same two cases apply on the player side, so a Changed notice reaches
                    ' neither application.
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.GroupPlayerAdded(GroupPlayer)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.GroupPlayerDeleted(GroupPlayer)
                    End Select
                End If
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Same two-pass broadcast, for a Server.Playlist, built on tPlaylist notices.
    ''' </summary>
    Public Sub PlaylistEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.Playlist)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tPlaylist()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.Playlist = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

            ' The player pass is reached only if the scheduler pass finished without an exception.
            tmp = CType(_playerapplications.Clone, Hashtable)
            d = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tPlaylist()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.Playlist = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for PlaylistEvent. Action maps to PlaylistAdded, PlaylistChanged or
    ''' PlaylistDeleted.
    ''' </summary>
    <Serializable()> Public Class tPlaylist
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Playlist As Server.Playlist
        Public Action As EventAction


        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.PlaylistAdded(Playlist)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.PlaylistChanged(Playlist)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.PlaylistDeleted(Playlist)
                    End Select
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try

            ' Player side; it runs even when the scheduler side failed.
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.PlaylistAdded(Playlist)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.PlaylistChanged(Playlist)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.PlaylistDeleted(Playlist)
                    End Select
                End If
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Same two-pass broadcast, for a single Server.PlaylistItem, built on tPlaylistItem notices.
    ''' </summary>
    Public Sub PlaylistItemEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.PlaylistItem)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tPlaylistItem()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.PlaylistItem = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

            ' Second clone, for the player table; the notices here carry the same value and action
            ' as the scheduler pass.
            tmp = CType(_playerapplications.Clone, Hashtable)
            d = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tPlaylistItem()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.PlaylistItem = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for PlaylistItemEvent. Action maps to PlaylistItemAdded, PlaylistItemChanged
    ''' or PlaylistItemDeleted.
    ''' </summary>
    <Serializable()> Public Class tPlaylistItem
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public PlaylistItem As Server.PlaylistItem
        Public Action As EventAction


        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.PlaylistItemAdded(PlaylistItem)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.PlaylistItemChanged(PlaylistItem)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.PlaylistItemDeleted(PlaylistItem)
                    End Select
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try

            ' The player-side call is kept apart from the scheduler side so that each side's
            ' failure handling applies only to its own call.
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.PlaylistItemAdded(PlaylistItem)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.PlaylistItemChanged(PlaylistItem)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.PlaylistItemDeleted(PlaylistItem)
                    End Select
                End If
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Reports a player's current and next playlist to scheduler connections only. The playlist
    ''' details are copied into each notice one field at a time. NextPlaylistAt is a Date value and
    ''' the strings are immutable, so later changes by the caller cannot alter these fields in a
    ''' queued notice.
    ''' </summary>
    Public Sub PlayerPlaylistInfoEvent(ByVal value As Server.Player, ByVal CurrentPlaylistName As String, ByVal CurrentPlaylistFilename As String, ByVal CurrentPlaylistSequence As String, ByVal NextPlaylistName As String, ByVal NextPlaylistAt As Date)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim app As ISchedulerApplication = conninfo.SchedulerApplication
                Dim notice As New tPlayerPlaylistInfo()
                notice.SchedulerApp = app
                notice.Player = value
                notice.CurrentPlaylistName = CurrentPlaylistName
                notice.CurrentPlaylistFilename = CurrentPlaylistFilename
                notice.CurrentPlaylistSequence = CurrentPlaylistSequence
                notice.NextPlaylistName = NextPlaylistName
                notice.NextPlaylistAt = NextPlaylistAt
                ' An inactive scheduler connection may build up several playlist reports for the
                ' same player. Each is kept, and none replaces an earlier one.
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for PlayerPlaylistInfoEvent. Send uses SchedulerApp, Player and the five
    ''' playlist fields.
    ''' </summary>
    <Serializable()> Public Class tPlayerPlaylistInfo
        Public SchedulerApp As ISchedulerApplication
        Public PlayerApp As IPlayerApplication
        Public Player As Server.Player
        Public CurrentPlaylistName As String
        Public CurrentPlaylistFilename As String
        Public CurrentPlaylistSequence As String
        Public NextPlaylistName As String
        Public NextPlaylistAt As Date


        ''' <summary>
        ''' Passes Player and then the five playlist fields in declaration order. The remote
        ''' method's parameters must keep this order, because the strings would otherwise be swapped
        ''' without any error.
        ''' </summary>
        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then SchedulerApp.PlayerPlaylistInfo(Player, CurrentPlaylistName, CurrentPlaylistFilename, CurrentPlaylistSequence, NextPlaylistName, NextPlaylistAt)
            Catch ex As Exception
                ' Did not work: who cares
            End Try

        End Sub
    End Class


    ''' <summary>
    ''' Same two-pass broadcast, for a Server.Ticker, built on tTicker notices.
    ''' TickerTextChangedEvent, further down, carries only the text of a ticker and reaches player
    ''' connections only.
    ''' </summary>
    Public Sub TickerEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.Ticker)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tTicker()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.Ticker = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

            ' Player-table pass; its notices hold the Server so that failures can be reported.
            tmp = CType(_playerapplications.Clone, Hashtable)
            d = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tTicker()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.Ticker = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for TickerEvent. Action maps to TickerAdded, TickerChanged or TickerDeleted.
    ''' </summary>
    <Serializable()> Public Class tTicker
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Ticker As Server.Ticker
        Public Action As EventAction


        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.TickerAdded(Ticker)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.TickerChanged(Ticker)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.TickerDeleted(Ticker)
                    End Select
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try

            ' Player side; it is reached whatever happened on the scheduler side.
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.TickerAdded(Ticker)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.TickerChanged(Ticker)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.TickerDeleted(Ticker)
                    End Select
                End If
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Same two-pass broadcast, for a Server.TextMessage, built on tTextMessage notices.
    ''' </summary>
    Public Sub TextMessageEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.TextMessage)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tTextMessage()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.TextMessage = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

            ' Fresh clone for the player pass; an entry that was removed after the first clone is
            ' no longer seen here.
            tmp = CType(_playerapplications.Clone, Hashtable)
            d = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tTextMessage()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.TextMessage = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for TextMessageEvent. Action maps to TextMessageAdded, TextMessageChanged or
    ''' TextMessageDeleted.
    ''' </summary>
    <Serializable()> Public Class tTextMessage
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public TextMessage As Server.TextMessage
        Public Action As EventAction


        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.TextMessageAdded(TextMessage)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.TextMessageChanged(TextMessage)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.TextMessageDeleted(TextMessage)
                    End Select
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try

            ' Player side, in its own Try so that it runs after a scheduler failure.
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.TextMessageAdded(TextMessage)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.TextMessageChanged(TextMessage)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.TextMessageDeleted(TextMessage)
                    End Select
                End If
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Same two-pass broadcast, for a Server.TextMessageAssignment, built on tTextMessageAssignment
    ''' notices.
    ''' </summary>
    Public Sub TextMessageAssignmentEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.TextMessageAssignment)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tTextMessageAssignment()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.TextMessageAssignment = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

            ' Player pass; it is skipped entirely when the scheduler pass threw.
            tmp = CType(_playerapplications.Clone, Hashtable)
            d = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tTextMessageAssignment()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.TextMessageAssignment = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for TextMessageAssignmentEvent. Action maps to the Added, Changed or Deleted
    ''' variant of TextMessageAssignment.
    ''' </summary>
    <Serializable()> Public Class tTextMessageAssignment
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public TextMessageAssignment As Server.TextMessageAssignment
        Public Action As EventAction


        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.TextMessageAssignmentAdded(TextMessageAssignment)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.TextMessageAssignmentChanged(TextMessageAssignment)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.TextMessageAssignmentDeleted(TextMessageAssignment)

                    End Select
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try

            ' Player side; its failure goes to Parent.SendErrorOnPlayer instead of being dropped.
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.TextMessageAssignmentAdded(TextMessageAssignment)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.TextMessageAssignmentChanged(TextMessageAssignment)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.TextMessageAssignmentDeleted(TextMessageAssignment)
                    End Select
                End If
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Pushes new ticker text for ticker id to player connections only. Unlike the other
    ''' broadcasts, it writes numbered LogDebug markers as it goes, and it reports a failure through
    ''' modFunctions.LogEvent instead of swallowing it.
    ''' </summary>
    Public Sub TickerTextChangedEvent(ByVal srv As Server, ByVal id As Double, ByVal text As String)

        Try
            ' Marker 1 is written before the table is touched. Markers 3 and 4 show, for each
            ' connection, whether its notice went to a thread or to the queue.
            modLogging.LogDebug("TickerTextChangedEvent 1")
            Dim tmp As Hashtable

            'The collection does not heal itself, afther an error
            Try
                ' Only this clone is guarded. A failure here falls to the inner Catch, not to the
                ' outer one.
                tmp = CType(_playerapplications.Clone, Hashtable)
            Catch ex As Exception
                modLogging.LogDebug("TickerTextChangedEvent clone error. Rebuilding required. ")
                ' This replaces the live player table with an empty one, so every registered
                ' player connection is dropped, not just the copy. From then on, every method here
                ' that reads the player table sees no player connections until entries are added
                ' again. This call itself then enumerates the empty clone and sends nothing.
                _playerapplications = New Hashtable
                tmp = CType(_playerapplications.Clone, Hashtable)
            End Try

            ' Marker 2 below is reached on both the normal path and the rebuild path.
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator

            modLogging.LogDebug("TickerTextChangedEvent 2")
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tTickerTextChanged()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.ID = id
                notice.text = text
                ' Marker 3 logs before the thread starts, so it shows that a delivery was
                ' attempted, not that it succeeded.
                If conninfo.ActiveConnection Then
                    modLogging.LogDebug("TickerTextChangedEvent 3")
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        ' Marker 4 is written while the list lock is held, so the log call briefly
                        ' delays any other code waiting on that lock.
                        modLogging.LogDebug("TickerTextChangedEvent 4")
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception
            ' Failures are written to the event log at Error level with the exception message, for
            ' example a value in the player table that is not a ConnectionInfo. The loop still
            ' stops at the failing entry, so later connections get no notice.
            modFunctions.LogEvent("TickerTextChangedEvent Error: " & ex.Message, EventLogEntryType.Error, False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for TickerTextChangedEvent. Its payload is the ticker ID and the new text.
    ''' </summary>
    <Serializable()> Public Class tTickerTextChanged
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public ID As Double
        Public text As String

        ''' <summary>
        ''' Calls only the player application, so a scheduler application on the same connection is
        ''' not told of the text change.
        ''' </summary>
        Public Sub Send()

            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    ' The debug line includes the whole text, so a long ticker makes a long log
                    ' entry. ID.ToString uses the current culture, so a fractional id such as 1.5
                    ' may be logged as 1,5.
                    modLogging.LogDebug("TickerTextChangedEvent send " & ID.ToString & " " & text)
                    conninfo.PlayerApplication.TickerTextChanged(ID, text)
                End If
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Sends a player's thumbnail bytes to scheduler connections only. An array is a reference
    ''' type, so every notice, whether running or queued, shares the caller's one array, and
    ''' changing its contents after this call changes what later sends carry.
    ''' </summary>
    Public Sub PlayerThumbnailEvent(ByVal value As Server.Player, ByVal Thumbnail As Byte())


        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim app As ISchedulerApplication = conninfo.SchedulerApplication
                Dim notice As New tPlayerThumbnail()
                notice.SchedulerApp = app
                notice.Player = value
                notice.Thumbnail = Thumbnail
                ' A large thumbnail queued for an inactive connection stays in memory for as long
                ' as the list holds its notice.
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for PlayerThumbnailEvent. Send uses SchedulerApp, Player and Thumbnail.
    ''' </summary>
    <Serializable()> Public Class tPlayerThumbnail
        Public SchedulerApp As ISchedulerApplication
        Public PlayerApp As IPlayerApplication
        Public Player As Server.Player
        Public Thumbnail() As Byte


        ''' <summary>
        ''' Passes Player and the shared byte array to PlayerThumbnail; a failure is dropped with no
        ''' report.
        ''' </summary>
        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then
                    SchedulerApp.PlayerThumbnail(Player, Thumbnail)
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Same two-pass broadcast, for a Server.Assignment, built on tAssignment notices.
    ''' </summary>
    Public Sub AssignmentEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.Assignment)

        Try

            Dim tmp As Hashtable = CType(_schedulerapplications.Clone, Hashtable)
            Dim d As IDictionaryEnumerator = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tAssignment()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.Assignment = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

            ' Player pass, from its own clone taken after the scheduler pass has finished.
            tmp = CType(_playerapplications.Clone, Hashtable)
            d = tmp.GetEnumerator
            While d.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(d.Value, Server.ConnectionInfo)
                Dim notice As New tAssignment()
                notice.Parent = srv
                notice.conninfo = conninfo
                notice.Assignment = value
                notice.Action = action
                If conninfo.ActiveConnection Then
                    Dim t As New Thread(AddressOf notice.Send)
                    t.Start()
                Else
                    SyncLock conninfo.Notifications
                        conninfo.Notifications.Add(notice)
                    End SyncLock

                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for AssignmentEvent. Action maps to AssignmentAdded, AssignmentChanged or
    ''' AssignmentDeleted.
    ''' </summary>
    <Serializable()> Public Class tAssignment
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Assignment As Server.Assignment
        Public Action As EventAction


        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.AssignmentAdded(Assignment)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.AssignmentChanged(Assignment)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.AssignmentDeleted(Assignment)

                    End Select
                End If
            Catch ex As Exception
                ' Did not work: who cares
            End Try

            ' Player side; its errors are reported by connection name when Parent is set.
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.AssignmentAdded(Assignment)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.AssignmentChanged(Assignment)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.AssignmentDeleted(Assignment)
                    End Select
                End If
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Sends a clock value to the player connections whose Name equals name, ignoring case;
    ''' scheduler connections are never targeted. Each matching entry gets its own notice, so
    ''' duplicate names each receive the time. When nothing matches, nothing is sent and nothing is
    ''' reported.
    ''' </summary>
    Public Sub SetSystemTime(ByVal srv As Server, ByVal name As String, ByVal d As Date)

        Try

            Dim tmp As Hashtable = CType(_playerapplications.Clone, Hashtable)
            ' The enumerator has its own name here because d is already taken by the Date
            ' parameter.
            Dim enumerator As IDictionaryEnumerator = tmp.GetEnumerator
            While enumerator.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(enumerator.Value, Server.ConnectionInfo)
                ' Example: name "Lobby" and a connection named "LOBBY" both lower-case to "lobby",
                ' so they match. ToLower follows the current culture. A Nothing name, or a
                ' connection whose Name is Nothing, throws here, and the outer Catch swallows it
                ' and ends the scan.
                If conninfo.Name.ToLower = name.ToLower Then
                    Dim notice As New tSetSystemTime()
                    notice.Parent = srv
                    notice.conninfo = conninfo
                    notice.Time = d
                    ' The matched connection still follows the active-or-queued rule, so an
                    ' inactive player gets the time later, when its list is drained, and the clock
                    ' value may be stale by then.
                    If conninfo.ActiveConnection Then
                        Dim t As New Thread(AddressOf notice.Send)
                        t.Start()
                    Else
                        SyncLock conninfo.Notifications
                            conninfo.Notifications.Add(notice)
                        End SyncLock

                    End If
                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delivery record for SetSystemTime. Time is the only payload, and it goes to the player
    ''' application alone.
    ''' </summary>
    <Serializable()> Public Class tSetSystemTime
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Time As Date


        ''' <summary>
        ''' Hands Time to the player application unchanged. A failure is reported by connection name
        ''' when Parent is set.
        ''' </summary>
        Public Sub Send()
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    conninfo.PlayerApplication.SetSystemTime(Time)
                End If
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Sends a file name and its bytes to the player connections whose Name matches name, ignoring
    ''' case, picking its targets the same way as SetSystemTime. The byte array is shared by
    ''' reference with every notice built, including queued ones, so it stays in memory while any
    ''' queued notice holds it.
    ''' </summary>
    Public Sub PutFile(ByVal srv As Server, ByVal name As String, ByVal filename As String, ByVal file As Byte())

        Try

            Dim tmp As Hashtable = CType(_playerapplications.Clone, Hashtable)
            Dim enumerator As IDictionaryEnumerator = tmp.GetEnumerator
            While enumerator.MoveNext
                Dim conninfo As Server.ConnectionInfo = CType(enumerator.Value, Server.ConnectionInfo)
                ' Every connection that matches receives the file, so two entries with names that
                ' differ only in case both receive it.
                If conninfo.Name.ToLower = name.ToLower Then
                    Dim notice As New tPutFile()
                    notice.Parent = srv
                    notice.conninfo = conninfo
                    notice.FileName = filename
                    notice.File = file
                    ' For an active connection the file is sent at once on a new thread; the
                    ' caller does not wait for the transfer to finish.
                    If conninfo.ActiveConnection Then
                        Dim t As New Thread(AddressOf notice.Send)
                        t.Start()
                    Else
                        SyncLock conninfo.Notifications
                            conninfo.Notifications.Add(notice)
                        End SyncLock

                    End If
                End If
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Notice built by PutFile. A failure is reported through Parent.SendErrorOnPlayer with the
    ''' connection name.
    ''' </summary>
    <Serializable()> Public Class tPutFile
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        ''' <summary>
        ''' Passed to the remote side exactly as the caller gave it.
        ''' </summary>
        Public FileName As String
        ''' <summary>
        ''' Shared with the caller's array and with any other notices built by the same PutFile
        ''' call.
        ''' </summary>
        Public File As Byte()


        ''' <summary>
        ''' The name and the bytes go to the player application in one call, with no size limit,
        ''' path check or retry here.
        ''' </summary>
        Public Sub Send()
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    conninfo.PlayerApplication.PutFile(FileName, File)
                End If
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

End Class
