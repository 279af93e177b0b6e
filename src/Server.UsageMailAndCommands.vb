Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation

Imports System.Threading

Imports System.Xml.XPath
Imports System.Xml.Serialization


Imports System.Configuration.ConfigurationSettings
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Reflection.Emit

Imports System.Net.Dns

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

    <Serializable()> Partial Public Class Player
        Implements IServer.Player

        ''' <summary>
        ''' Player is Serializable and does not derive from MarshalByRefObject, so over remoting a
        ''' caller gets its own copy, and its changes reach the server only when the object is
        ''' passed back. The initializers give a new player sound on at volume 100, the
        ''' dedicated-player program type, capture of the active monitor, display on all monitors,
        ''' an hourly sync schedule and cable TV input. Auto logon, folder sync, PowerPoint resize
        ''' and usage logging start off.
        ''' </summary>
        Private _DBID As Double
        Private _Name As String
        Private _Description As String
        Private _SoundEnabled As Boolean = True
        Private _SoundVolume As Double = 100
        Private _ProgramType As PlayerProgramType = PlayerProgramType.DedicatedPlayer
        Private _HideRecycleBin As Boolean
        Private _AutoLogon As Boolean = False
        Private _AutoLogonUsername As String = ""
        Private _AutoLogonPassword As String = ""
        Private _MonitorEnergySaveMode As Boolean
        Private _MonitorScreenCapture As PlayerScreenCapture = PlayerScreenCapture.ActiveMonitor
        Private _DisplayMonitor As PlayerDisplayMonitor = PlayerDisplayMonitor.AllMonitors
        Private _PowerPointObjectResize As Boolean = False
        Private _FolderSynchronization As Boolean = False
        Private _RemoteFolder As String = ""
        Private _LocalFolder As String = ""
        Private _SynchronizeSchedule As PlayerSynchronizeSchedule = PlayerSynchronizeSchedule.EveryHour
        Private _SynchronizeAt As Double
        Private _TVInput As Server.TVInput = Server.TVInput.Cable
        Private _FTPUpload As String
        Private _FTPServer As String
        Private _FTPFolder As String
        Private _FTPUsername As String
        Private _FTPPassword As String
        Private _FTPFilename As String
        Private _LogUsage As Boolean = False
        Private _HomeFolder As String
        Private _TempFolder As String
        Private _BackColor As System.Drawing.Color
        Private _Version As String
        Private _ScreenWidth As Integer
        Private _ScreenHeight As Integer
        Private _CurrentPlaylistName As String
        Private _CurrentPlaylistFilename As String
        Private _CurrentPlaylistSequence As String
        Private _NextPlaylistName As String
        Private _NextPlaylistAt As Date

        Public Property DBID() As Double Implements IServer.Player.DBID
            Get
                Return _DBID
            End Get
            Set(ByVal value As Double)
                _DBID = value
            End Set
        End Property

        Public Property Name() As String Implements IServer.Player.Name
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Public Property Description() As String Implements IServer.Player.Description
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property

        ''' <summary>
        ''' The public names differ from the fields here: CurrentPlaylist and NextPlaylist are
        ''' backed by _CurrentPlaylistName and _NextPlaylistName.
        ''' </summary>
        Public Property CurrentPlaylist() As String Implements IServer.Player.CurrentPlaylist
            Get
                Return _CurrentPlaylistName
            End Get
            Set(ByVal value As String)
                _CurrentPlaylistName = value
            End Set
        End Property

        Public Property CurrentPlaylistFilename() As String Implements IServer.Player.CurrentPlaylistFilename
            Get
                Return _CurrentPlaylistFilename
            End Get
            Set(ByVal value As String)
                _CurrentPlaylistFilename = value
            End Set
        End Property

        Public Property CurrentPlaylistSequence() As String Implements IServer.Player.CurrentPlaylistSequence
            Get
                Return _CurrentPlaylistSequence
            End Get
            Set(ByVal value As String)
                _CurrentPlaylistSequence = value
            End Set
        End Property

        Public Property NextPlaylist() As String Implements IServer.Player.NextPlaylist
            Get
                Return _NextPlaylistName
            End Get
            Set(ByVal value As String)
                _NextPlaylistName = value
            End Set
        End Property

        Public Property NextPlaylistAt() As Date Implements IServer.Player.NextPlaylistAt
            Get
                Return _NextPlaylistAt
            End Get
            Set(ByVal value As Date)
                _NextPlaylistAt = value
            End Set
        End Property

        Public Property SoundEnabled() As Boolean Implements IServer.Player.SoundEnabled
            Get
                Return _SoundEnabled
            End Get
            Set(ByVal value As Boolean)
                _SoundEnabled = value
            End Set
        End Property

        Public Property SoundVolume() As Double Implements IServer.Player.SoundVolume
            Get
                Return _SoundVolume
            End Get
            Set(ByVal value As Double)
                _SoundVolume = value
            End Set
        End Property

        ''' <summary>
        ''' The interface exposes this enum field as a Double. The getter widens the enum value, and
        ''' the setter narrows with CInt, which rounds half to even: 1.5 stores 2 and 2.5 also
        ''' stores 2. No check is made that the number is a defined member of the enum.
        ''' </summary>
        Public Property ProgramType() As Double Implements IServer.Player.ProgramType
            Get
                Return _ProgramType
            End Get
            Set(ByVal value As Double)
                _ProgramType = CInt(value)
            End Set
        End Property

        Public Property HideRecycleBin() As Boolean Implements IServer.Player.HideRecycleBin
            Get
                Return _HideRecycleBin
            End Get
            Set(ByVal value As Boolean)
                _HideRecycleBin = value
            End Set
        End Property

        Public Property AutoLogon() As Boolean Implements IServer.Player.AutoLogon
            Get
                Return _AutoLogon
            End Get
            Set(ByVal value As Boolean)
                _AutoLogon = value
            End Set
        End Property

        Public Property AutoLogonUsername() As String Implements IServer.Player.AutoLogonUsername
            Get
                Return _AutoLogonUsername
            End Get
            Set(ByVal value As String)
                _AutoLogonUsername = value
            End Set
        End Property

        Public Property AutoLogonPassword() As String Implements IServer.Player.AutoLogonPassword
            Get
                Return _AutoLogonPassword
            End Get
            Set(ByVal value As String)
                _AutoLogonPassword = value
            End Set
        End Property

        ''' <summary>
        ''' As with ProgramType, the Double is rounded by CInt and stored as the enum, here and in
        ''' DisplayMonitor below.
        ''' </summary>
        Public Property MonitorScreenCapture() As Double Implements IServer.Player.MonitorScreenCapture
            Get
                Return _MonitorScreenCapture
            End Get
            Set(ByVal value As Double)
                _MonitorScreenCapture = CInt(value)
            End Set
        End Property

        Public Property DisplayMonitor() As Double Implements IServer.Player.DisplayMonitor
            Get
                Return _DisplayMonitor
            End Get
            Set(ByVal value As Double)
                _DisplayMonitor = CInt(value)
            End Set
        End Property
    End Class

#Region "Ticker texts"

    ''' <summary>
    ''' Each pass refreshes only tickers whose NextRefresh has come and rebuilds their text. It
    ''' raises a change event only when the text differs from before.
    ''' </summary>
    Private Sub _tmrTickers_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrTickers.Elapsed
        Try

            Dim t As Hashtable
            ' Iterating a clone lets the loop write back into _tickertexts without disturbing the
            ' enumeration.
            t = _tickertexts.Clone

            For Each item In t
                ' The per-ticker Try logs a failure for that ticker and carries on with the rest.
                Try

                    Dim trt As TickerRuntime = item.value
                    If trt.NextRefresh <= Now Then
                        ' Appending "" turns a Nothing text into an empty string, so the
                        ' comparison below always has two strings.
                        Dim oldText As String = trt.RuntimeText & ""
                        ' Fixed tickers take the configured text, and database tickers read it
                        ' fresh. Any other mode keeps its previous runtime text, which is still
                        ' flattened and rescheduled below.
                        Select Case trt.Ticker.Mode
                            Case TickerDisplayMode.FixedText
                                trt.RuntimeText = trt.Ticker.Text & ""
                            Case TickerDisplayMode.DatabaseText
                                trt.RuntimeText = GetDatabaseTickerText(trt.Ticker.Name, trt.Ticker.Database, trt.Ticker.DataObject, trt.Ticker.DataField, trt.Ticker.RecordSeparator)
                        End Select
                        trt.RuntimeText = OneLineText(trt.RuntimeText) & ""
                        ' The next refresh counts from now, not from the planned time. Example:
                        ' with RefreshRate 30, a pass at 10:00:07 schedules the next refresh for
                        ' 10:00:37, whatever NextRefresh was.
                        trt.NextRefresh = Now.AddSeconds(trt.Ticker.RefreshRate)
                        ' Only a changed text is stored back under the ticker's DBID and
                        ' announced, so unchanged tickers cause no notification and no log entry.
                        If trt.RuntimeText <> oldText Then
                            _tickertexts(trt.DBID) = trt
                            _notify.TickerTextChangedEvent(Me, trt.DBID, trt.RuntimeText)
                            LogEvent("Ticker " & trt.Ticker.Name & " text updated to: " & trt.RuntimeText, EventLogEntryType.Information, False, False, Me)
                        End If
                    End If
                Catch ex As Exception
                    LogEvent("Ticker timer error: " & ex.Message, EventLogEntryType.Error, False, Me)
                End Try
            Next

        Catch ex As Exception
            LogEvent("Ticker timer error: " & ex.Message, EventLogEntryType.Error, False, Me)
        Finally
            ' Restarting in Finally keeps the ticker refresh running after a failed pass.
            _tmrTickers.Start()
        End Try
    End Sub
#End Region


#Region "Usage logging"

    ''' <summary>
    ''' Usage rows are written synchronously on the caller's thread through tUsageLog. Failures are
    ''' only logged, so a caller never sees an error.
    ''' </summary>
    Public Sub UsageLog(ByVal ConnectionID As Guid, ByVal Player As String, ByVal Playlist As String, ByVal Type As Double, ByVal Item As String, ByVal Start As Date, ByVal [Stop] As Date) Implements IServer.UsageLog
        Try

            If Not _UsageConn Is Nothing Then
                ' The shared usage connection is recycled by count. After 100 successful writes
                ' the counter reads 100, so the 101st call closes, disposes and reopens it before
                ' writing. The counter is also 0 when the first write on a fresh connection
                ' failed, so the next call reopens it too.
                If _UsageConnWritten Mod 100 = 0 Then
                    _UsageConn.Close()
                    _UsageConn.Dispose()
                    _UsageConn = Nothing
                    _UsageConnWritten = 0
                End If
            End If
            If _UsageConn Is Nothing Then
                _UsageConn = New OleDbConnection(_UsageConnstr)
                _UsageConn.Open()
                _UsageConnWritten = 0
            End If

            Dim tUsage As New tUsageLog
            tUsage.ConnectionID = ConnectionID
            tUsage.Player = Player
            tUsage.Playlist = Playlist
            tUsage.Type = Type
            tUsage.Item = Item
            tUsage.Start = Start
            tUsage.Stop = [Stop]
            ' The counter rises only after Run returns, so a failed write does not count toward
            ' the 100.
            tUsage.Run()
            _UsageConnWritten += 1

        Catch ex As Exception
            LogEvent("UsageLog: " & ex.Message, EventLogEntryType.Error, False, Me)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' The close request runs on a background thread at lowest priority, so the call returns at
    ''' once and the thread does not keep the process alive. Errors inside Run are not reported to
    ''' the caller, and an error while starting the thread is swallowed.
    ''' </summary>
    Public Sub UsageCloseFile(ByVal ConnectionID As Guid, ByVal Player As String, ByVal Playlist As String, ByVal Type As Double, ByVal Item As String) Implements IServer.UsageCloseFile
        Try
            Dim tUsage As New tUsageCloseFile
            tUsage.ConnectionID = ConnectionID
            tUsage.Player = Player
            tUsage.Playlist = Playlist
            tUsage.Type = Type
            tUsage.Item = Item
            Dim thrUsageClose As New Thread(AddressOf tUsage.Run)
            thrUsageClose.IsBackground = True
            thrUsageClose.Priority = ThreadPriority.Lowest
            thrUsageClose.Start()
        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Builds one SQL text with #-delimited date literals for the usage table. It selects rows
    ''' overlapping the date range, optionally narrowed to the given players and types, ordered by
    ''' player and start. A logged-on connection is required.
    ''' </summary>
    Public Function GetUsage(ByVal ConnectionID As Guid, ByVal Players() As String, ByVal Types() As Double, ByVal Start As Date, ByVal [Stop] As Date) As DataTable Implements IServer.GetUsage
        If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
        ' Moving Stop one day on makes the range include the whole of its last day, because only
        ' the date part is used below. Example: a Stop on the 5th becomes the 6th, so a row
        ' starting at 18:00 on the 5th passes "NOT Start > #…6th#".
        [Stop] = [Stop].AddDays(1)

        Dim strSQL As String = "SELECT * FROM TblUsage "

        ' The literals are written month/day/year from the date parts, with the time dropped. A
        ' row is kept unless it stopped before midnight at the start of Start's day, or started
        ' after midnight at the start of the day after the original Stop.
        Dim dStart As String = Start.Month & "/" & Start.Day & "/" & Start.Year
        strSQL &= " WHERE NOT Stop < #" & dStart & "#"
        Dim dStop As String = [Stop].Month & "/" & [Stop].Day & "/" & [Stop].Year
        strSQL &= " AND NOT Start > #" & dStop & "# "

        Dim strPlayers As String = ""
        Dim i As Integer, c As Integer
        ' Empty names are skipped, and each quote in a name is doubled so it stays inside the
        ' string literal. Each kept name adds "Player = '…' OR ", and the last 4 characters, the
        ' trailing " OR ", are cut off below.
        For i = Players.GetLowerBound(0) To Players.GetUpperBound(0)
            If Players(i) <> "" Then
                strPlayers &= "Player = '" & Players(i).Replace("'", "''") & "' OR "
            End If
        Next
        If strPlayers.Length > 0 Then strPlayers = strPlayers.Substring(0, strPlayers.Length - 4)
        ' When no non-empty name is given, no player condition is added and all players are
        ' returned.
        If strPlayers.Length > 0 Then
            strSQL &= " AND (" & strPlayers & ") "
        End If

        ' strPlayers is reused for the type list. A type value of 0 is skipped, so an array of
        ' only zeros adds no type condition. Example: Types {1, 0, 3} yields " AND (Type = 1 OR
        ' Type = 3) ".
        strPlayers = ""
        For c = Types.GetLowerBound(0) To Types.GetUpperBound(0)
            If Types(c) <> 0 Then
                strPlayers &= "Type = " & Types(c) & " OR "
            End If
        Next
        If strPlayers.Length > 0 Then strPlayers = strPlayers.Substring(0, strPlayers.Length - 4)
        If strPlayers.Length > 0 Then
            strSQL &= " AND (" & strPlayers & ") "
        End If

        strSQL &= " ORDER BY Player, Start"

        Return GetDataText(_UsageConnstr, "tblusage", strSQL)
    End Function

    ''' <summary>
    ''' Sends one message synchronously, leaving empty From, To or Cc values unset. Credentials are
    ''' attached only when RequiresAuthentication is True. Any failure is logged, and is passed to
    ''' the caller only when RaiseErrors is True.
    ''' </summary>
    Public Sub SendMail(ByVal ConnectionID As Guid, ByVal FromAddress As String, ByVal ToAddress As String, ByVal CcAddress As String, ByVal SMTPServer As String, ByVal Subject As String, ByVal Body As String, ByVal Port As Integer, ByVal RequiresAuthentication As Boolean, ByVal Username As String, ByVal Password As String, ByVal SSL As Boolean, ByVal RaiseErrors As Boolean) Implements IServer.SendMail

        Dim msg As New System.Net.Mail.MailMessage
        Dim client As System.Net.Mail.SmtpClient = Nothing
        Try
            With msg

                ' The sender is shown with ccProgramGroupName as its display name. To and Cc go
                ' through the address collections' Add, which accepts a comma-separated list.
                If FromAddress <> "" Then .From = New System.Net.Mail.MailAddress(FromAddress, ccProgramGroupName)
                If ToAddress <> "" Then .To.Add(ToAddress)
                If CcAddress <> "" Then .CC.Add(CcAddress)

                .Subject = Subject
                .Body = Body

            End With
            client = New System.Net.Mail.SmtpClient(SMTPServer)
            With client

                .Port = Port
                If RequiresAuthentication Then
                    .Credentials = New System.Net.NetworkCredential(Username, Password)
                End If
                .EnableSsl = SSL
                .Send(msg)

            End With

            ' The debug log records the full body text.
            LogDebug("Mail sent with text " & Body)
        Catch ex As Exception
            LogEvent("SendMail error: " & ex.Message, EventLogEntryType.Error, False, Me)
            If RaiseErrors Then Throw ex
        Finally
            ' Sent or not, the message and the client release what they hold.
            msg.Dispose()
            If client IsNot Nothing Then client.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Queues a line for the next alert mail instead of sending it, keyed by the current time. A
    ''' second message with exactly the same key is appended to the first with a space, because a
    ''' SortedList key holds one entry. Errors are swallowed.
    ''' </summary>
    Public Sub AddMail(ByVal ConnectionID As Guid, ByVal Body As String)
        Try

            Dim mMail As New MailMessage
            mMail.ConnectionID = ConnectionID
            mMail.Body = Body

            Dim key As Date = Now
            ' _MailLock guards _MailMessages, which FlushMailMessages swaps for a new list under
            ' the same lock.
            SyncLock _MailLock
                If _MailMessages.ContainsKey(key) Then
                    Dim v As MailMessage = _MailMessages(key)
                    v.Body &= " " & Body
                    _MailMessages(key) = v
                Else
                    _MailMessages.Add(key, mMail)
                End If
            End SyncLock

        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Takes all queued lines, joins them in time order into one body and sends them as a single
    ''' alert using the mail settings. The queue is emptied before the settings are checked. When
    ''' alerts are off or the From, To or server setting is missing, the taken lines are dropped,
    ''' not kept for later.
    ''' </summary>
    Private Sub FlushMailMessages()
        Try

            ' The count is read without the lock only as a quick skip; the real take happens
            ' inside the lock.
            If _MailMessages.Count > 0 Then

                Dim c As SortedList
                SyncLock _MailLock
                    ' Cloning and replacing under the lock lets AddMail keep queueing into the new
                    ' list while this pass builds and sends the mail.
                    c = _MailMessages.Clone
                    _MailMessages = New SortedList
                End SyncLock
                Dim strMailEnabled As String = GetSetting(_SystemGuid, "Mail Alert Enabled")
                If strMailEnabled Is Nothing Then Exit Sub
                If strMailEnabled = "" Then Exit Sub
                ' The enabled setting is parsed with CBool, so "True" or a non-zero number enables
                ' alerts. Text that CBool cannot parse throws and is logged by the outer Catch.
                If Not CBool(strMailEnabled) Then Exit Sub

                Dim MailAlertFromAddress As String = GetSetting(_SystemGuid, "Mail Alert From Address")
                Dim MailAlertToAddress As String = GetSetting(_SystemGuid, "Mail Alert To Address")
                Dim MailAlertCcAddress As String = GetSetting(_SystemGuid, "Mail Alert Cc Address")
                Dim MailAlertSMTPServer As String = GetSetting(_SystemGuid, "Mail Alert SMTP Server")
                Dim MailAlertSMTPPort As String = GetSetting(_SystemGuid, "Mail Alert SMTP Port")
                Dim MailAlertSMTPRequiresAuthentication As Boolean = False
                Dim MailAlertSMTPUsername As String = GetSetting(_SystemGuid, "Mail Alert SMTP Username")
                Dim MailAlertSMTPPassword As String = GetSetting(_SystemGuid, "Mail Alert SMTP Password")
                Dim MailAlertSSL As Boolean = False

                Dim MailAlertSubject As String = ccProgramGroupName & " system message from server " & My.Computer.Name
                ' A missing or empty port setting means port 25.
                If MailAlertSMTPPort Is Nothing Or MailAlertSMTPPort = "" Then
                    MailAlertSMTPPort = 25
                End If
                ' SSL and authentication stay False unless their settings hold a value that CBool
                ' accepts.
                If GetSetting(_SystemGuid, "Mail Alert SMTP SSL") & "" <> "" Then
                    MailAlertSSL = CBool(GetSetting(_SystemGuid, "Mail Alert SMTP SSL"))
                End If
                If GetSetting(_SystemGuid, "Mail Alert SMTP Requires Authentication") & "" <> "" Then
                    MailAlertSMTPRequiresAuthentication = CBool(GetSetting(_SystemGuid, "Mail Alert SMTP Requires Authentication"))
                End If

                If MailAlertFromAddress Is Nothing Then Exit Sub
                If MailAlertToAddress Is Nothing Then Exit Sub
                If MailAlertSMTPServer Is Nothing Then Exit Sub

                If MailAlertFromAddress = "" Then Exit Sub
                If MailAlertToAddress = "" Then Exit Sub
                If MailAlertSMTPServer = "" Then Exit Sub

                Dim strBody As String = ""
                Dim connectionID As Guid
                ' SortedList keeps its keys in order, so lines come out oldest first, each
                ' prefixed with its queue time and separated by new lines. The connection ID
                ' passed on is that of the last queued line.
                For i = 0 To c.Count - 1
                    Dim key As Date = c.GetKey(i)
                    Dim value As MailMessage = c.GetByIndex(i)
                    If strBody = "" Then
                        strBody = key.ToString & " " & value.Body
                    Else
                        strBody &= ControlChars.NewLine & key.ToString & " " & value.Body
                    End If
                    connectionID = value.ConnectionID
                Next
                ' RaiseErrors is False here, so a send failure is logged by SendMail and this pass
                ' ends normally. The lines it took are not requeued.
                SendMail(connectionID, MailAlertFromAddress, MailAlertToAddress, MailAlertCcAddress, MailAlertSMTPServer, MailAlertSubject, strBody, CInt(MailAlertSMTPPort), MailAlertSMTPRequiresAuthentication, MailAlertSMTPUsername, MailAlertSMTPPassword, MailAlertSSL, False)

            End If
        Catch ex As Exception
            LogEvent("Flush mail messages error: " & ex.Message, EventLogEntryType.Error, False, Me)
        End Try
    End Sub
    ''' <summary>
    ''' Each tick flushes the mail queue. Restarting in Finally keeps flushing after a failed pass.
    ''' </summary>
    Private Sub _tmrMail_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrMail.Elapsed
        Try
            FlushMailMessages()
        Catch ex As Exception
            LogEvent("Mail timer error: " & ex.Message, EventLogEntryType.Error, False, Me)
        Finally
            _tmrMail.Start()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' One record per connected application, stored as the value in the scheduler, player and SDK
    ''' connection tables under the connection key. The command classes below call through
    ''' PlayerApplication, while the connection timer and SendErrorOnPlayer read Name.
    ''' </summary>
    <Serializable()> Public Class ConnectionInfo
        Public Site As String
        Public Name As String
        Public ActiveConnection As Boolean
        Public SchedulerApplication As ISchedulerApplication
        Public PlayerApplication As IPlayerApplication
        Public SDKApplication As ISDKApplication
        Public Notifications As ArrayList
        Public Properties As Hashtable

    End Class

    ''' <summary>
    ''' Each command class below wraps one call on the player's remote interface in a parameterless
    ''' Send, and conninfo must be set before Send runs. A failed call is logged and, when Parent is
    ''' set, the player is dropped from the player connection list through SendErrorOnPlayer.
    ''' </summary>
    <Serializable()> Public Class tRebootPlayer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        Public Sub Send()
            Try
                conninfo.PlayerApplication.Reboot()
            Catch ex As Exception
                LogEvent("tRebootPlayer.Send: " & ex.Message, EventLogEntryType.Error, False, Nothing)
                If Not Parent Is Nothing Then
                    ' SendErrorOnPlayer matches by name, so every connection registered under this
                    ' player's name is removed, not only this one.
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tShutdownPlayer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        Public Sub Send()
            Try
                conninfo.PlayerApplication.Shutdown()
            Catch ex As Exception
                LogEvent("tShutdownPlayer.Send: " & ex.Message, EventLogEntryType.Error, False, Nothing)
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tLogoffPlayer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        Public Sub Send()
            Try
                conninfo.PlayerApplication.Logoff()
            Catch ex As Exception
                LogEvent("tLogoffPlayer.Send: " & ex.Message, EventLogEntryType.Error, False, Nothing)
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Unlike the other commands, a failed restart is not logged here. It only reaches
    ''' SendErrorOnPlayer, and only when Parent is set.
    ''' </summary>
    <Serializable()> Public Class tRestartPlayer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        Public Sub Send()
            Try
                conninfo.PlayerApplication.Restart()
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tStartViewer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        Public Sub Send()
            Try
                conninfo.PlayerApplication.StartViewer()
            Catch ex As Exception
                LogEvent("tStartViewer.Send: " & ex.Message, EventLogEntryType.Error, False, Nothing)
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tStopViewer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        Public Sub Send()
            Try
                conninfo.PlayerApplication.StopViewer()
            Catch ex As Exception
                LogEvent("tStopViewer.Send: " & ex.Message, EventLogEntryType.Error, False, Nothing)
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tExitPlayer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        Public Sub Send()
            Try
                conninfo.PlayerApplication.Exit()
            Catch ex As Exception
                LogEvent("tExitPlayer.Send: " & ex.Message, EventLogEntryType.Error, False, Nothing)
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tSynchronizeFolder
        Public Parent As Server
        Public conninfo As ConnectionInfo
        Public Sub Send()
            Try
                conninfo.PlayerApplication.SynchronizeNow()
            Catch ex As Exception
                LogEvent("tSynchronizeFolder.Send: " & ex.Message, EventLogEntryType.Error, False, Nothing)
                If Not Parent Is Nothing Then
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Walks the player table and reads each player's name and last alive time. A player without a
    ''' timestamp falls back to a fixed early date.
    ''' </summary>
    Private Sub ListAllPlayerConnections()
        Try
            ' A missing table is created empty so the clone below has something to copy.
            If _playerapplications Is Nothing Then
                _playerapplications = New Hashtable
            End If
            Dim t As Hashtable
            Try
                t = _playerapplications.Clone
            Catch ex As Exception
                LogDebug("ListAllPlayerConnections clone error. Rebuilding required. ")
                _playerapplications = New Hashtable
                t = _playerapplications.Clone
            End Try
            For Each item In t
                ' Contains is checked against the live table because entries may have been removed
                ' since the clone was taken.
                If _playerapplications.Contains(item.key) Then

                    Dim conninfo As ConnectionInfo = _playerapplications(item.key)
                    If Not conninfo Is Nothing Then

                        Dim strName As String = conninfo.Name
                        Dim wDate As Date = #1/1/2000#
                        If _alivetimestamps.Contains(item.key) Then
                            wDate = _alivetimestamps(item.key)
                        End If

                    End If

                End If
            Next
        Catch ex As Exception
            LogDebug("ListAllPlayerConnections err " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes from the player list every connection whose name equals PlayerName, ignoring case,
    ''' so a name registered under several keys loses all of them. It works on a clone, so entries
    ''' can be removed while iterating.
    ''' </summary>
    Public Sub SendErrorOnPlayer(ByVal PlayerName As String)
        Try

            Dim conninfo As ConnectionInfo
            Dim t As Hashtable
            t = _playerapplications.Clone

            For Each item In t
                conninfo = item.value
                If conninfo.Name.ToLower = PlayerName.ToLower Then
                    LogDebug("SendErrorOnPlayer " & PlayerName & " player found")
                    ' The Contains check skips a key that was already removed from the live table
                    ' after the clone was taken.
                    If _playerapplications.Contains(item.key) Then
                        _playerapplications.Remove(item.key)
                        LogEvent("Player " & conninfo.Name & " removed from list due to send error. ", EventLogEntryType.Information, True, Me)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors, including one from a Nothing PlayerName, are only written to the debug log.
            LogDebug("SendErrorOnPlayer 5 " & ex.Message)
        End Try
    End Sub

End Class
