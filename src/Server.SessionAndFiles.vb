#Region " Imports "

Imports System.IO
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports System.Runtime.Serialization.Formatters
Imports System.Data.SqlTypes
Imports System.Security.Cryptography

#End Region

#Region " Server "

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

    ''' <summary>
    ''' Removes a connection from whichever client table holds it (scheduler, player or SDK), drops
    ''' its alive timestamp and logs the departure. Every failure, including a caller that is not
    ''' logged on, is only written to the event log, so callers of Disconnect never receive an
    ''' exception.
    ''' </summary>
    Public Sub Disconnect(ByVal ConnectionID As System.Guid) Implements IServer.Disconnect
        Try
            ListAllPlayerConnections()

            ' The system Guid passes LoggedOn without being in any of the three tables, so for
            ' that ID neither If chain below matches and the call changes nothing.
            If Not Me.LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If

            ' find out if the client is a scheduler or a player
            Dim clientName As String = ""
            ' The name is captured before any removal because the log messages and the GetPlayerID
            ' lookup below still need it after the entry is gone. Both chains test the tables in
            ' the same order, so an ID present in several tables is handled only as a scheduler.
            If _schedulerapplications.Contains(ConnectionID) Then
                Dim c As ConnectionInfo = _schedulerapplications.Item(ConnectionID)
                clientName = c.Name
            ElseIf _playerapplications.Contains(ConnectionID) Then
                Dim c As ConnectionInfo = _playerapplications.Item(ConnectionID)
                clientName = c.Name
            ElseIf _sdkapplications.Contains(ConnectionID) Then
                Dim c As ConnectionInfo = _sdkapplications.Item(ConnectionID)
                clientName = c.Name
            End If
            If _schedulerapplications.Contains(ConnectionID) Then
                _schedulerapplications.Remove(ConnectionID)
                _alivetimestamps.Remove(ConnectionID)
                LogEvent("Scheduler " & clientName & " disconnected", EventLogEntryType.Information, False, Me)
            ElseIf _playerapplications.Contains(ConnectionID) Then
                _playerapplications.Remove(ConnectionID)
                LogEvent("Player " & clientName & " disconnected", EventLogEntryType.Information, True, Me)
                _alivetimestamps.Remove(ConnectionID)
                ' Failures of GetPlayerID or the notification are swallowed, so the player stays
                ' removed and the disconnect stays logged even when the notify side fails.
                Try
                    _notify.PlayerDisconnected(GetPlayerID(clientName))
                Catch
                End Try
            ElseIf _sdkapplications.Contains(ConnectionID) Then
                _sdkapplications.Remove(ConnectionID)
                LogEvent("SDK " & clientName & " disconnected", EventLogEntryType.Information, False, Me)
                _alivetimestamps.Remove(ConnectionID)
            End If
        Catch ex As Exception
            LogEvent("Disconnect: " & ex.Message, EventLogEntryType.Error, False, Me)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when the ID is in any of the three client tables or equals _SystemGuid,
    ''' compared through ToString. VB's And does not short-circuit, so all four tests always run.
    ''' Any exception while checking is reported as not logged on rather than thrown.
    ''' </summary>
    Private Function LoggedOn(ByVal ConnectionID As Guid) As Boolean
        Try
            If Not _schedulerapplications.Contains(ConnectionID) And Not _playerapplications.Contains(ConnectionID) _
             And Not _sdkapplications.Contains(ConnectionID) And _SystemGuid.ToString <> ConnectionID.ToString Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Only the catch path logs; like every public member here, it rethrows a plain Exception
    ''' carrying just the message.
    ''' </summary>
    Public Function SystemTime() As Date Implements IServer.SystemTime
        Try
            Return Date.UtcNow
        Catch ex As Exception
            LogEvent("SystemTime: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Pushes the current UTC time to each player connection whose name matches. Active connections
    ''' are called directly through their PlayerApplication; other connections are handed to
    ''' _notify. The method throws "not connected" when no matching connection completed its
    ''' hand-over.
    ''' </summary>
    Private Sub SendCurrentTime(ByVal playername As String)

        Try
            Dim playerfound As Boolean = False
            ' Enumerates a clone so that entries added or removed in _playerapplications during
            ' the loop, for example by Disconnect, cannot invalidate the enumerator.
            Dim h As Hashtable = _playerapplications.Clone
            For Each de As Object In h
                Try
                    ' Each item is a DictionaryEntry reached late-bound through Object. The
                    ' per-entry Try means one broken connection does not stop the others from
                    ' being tried.
                    Dim c As ConnectionInfo = de.value
                    Dim p As IPlayerApplication = c.PlayerApplication
                    ' The comparison is case-insensitive, so "Lobby" matches "lobby", and every
                    ' matching connection receives the time, not just the first.
                    If c.Name.ToLower = playername.ToLower Then
                        If c.ActiveConnection Then
                            LogDebug("SendCurrentTime " & playername & " UTC = " & Date.UtcNow)
                            p.SetSystemTime(Date.UtcNow)
                        Else
                            _notify.SetSystemTime(Me, c.Name, Date.UtcNow)
                        End If
                        ' Set after the hand-over, so a failed one leaves the player not found.
                        playerfound = True
                    End If
                Catch
                End Try
            Next
            If Not playerfound Then
                Throw New Exception("Player " & playername & " is not connected.")
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Heartbeat from a client. It checks the logon and the license end date, then refreshes the
    ''' connection's timestamp in _alivetimestamps. For a player, it also forwards the heartbeat to
    ''' _notify using the DBID of each Player record with the same name.
    ''' </summary>
    Public Sub IsAlive(ByVal ConnectionID As System.Guid) Implements IServer.IsAlive
        Try
            ListAllPlayerConnections()
            If Not Me.LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If

            ' The comparison is against local Today, so a license whose EndDate is today still
            ' passes and one that ended yesterday fails.
            If _licenseinfo.EndDate() < Today Then
                Throw New Exception("License problem. License has expired.")
            End If

            ' An ID that passes LoggedOn but has no stored timestamp, which includes the system
            ' Guid unless a timestamp was stored for it, falls through to the "not connected"
            ' exception.
            If _alivetimestamps.Contains(ConnectionID) Then
                _alivetimestamps.Item(ConnectionID) = Date.UtcNow
                ' if the client is a player, then notify that it is alive
                If _playerapplications.Contains(ConnectionID) Then
                    Dim c As ConnectionInfo = _playerapplications.Item(ConnectionID)
                    Dim playername As String = c.Name
                    ' Players returns a 1-based Collection, hence the loop from 1 to Count. Every
                    ' record whose name matches is notified, so two records with the same name
                    ' both produce an IsAlive call.
                    Dim allplayers As Collection = Me.Players(ConnectionID)
                    LogDebug("IsAlive " & ConnectionID.ToString & " Player " & c.Name)
                    For i As Integer = 1 To allplayers.Count
                        Dim vplayer As Player = allplayers(i)
                        If vplayer.Name.ToLower = playername.ToLower Then
                            _notify.IsAlive(vplayer.DBID)
                        End If
                    Next
                End If
            Else
                LogDebug("IsAlive _alivetimestamps does not contain clientid " & ConnectionID.ToString)
                Throw New Exception("Client " & ConnectionID.ToString & " is not connected to server.")
            End If

        Catch ex As Exception
            ' Unlike the other members, IsAlive records failures only through LogDebug and not in
            ' the event log before rethrowing.
            LogDebug("IsAlive: " & ex.Message)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub

    Public Sub LogPlayerMessage(ByVal ConnectionID As System.Guid, ByVal EventType As System.Diagnostics.EventLogEntryType, _
     ByVal name As String, ByVal s As String) Implements IServer.LogPlayerMessage
        Try
            ' Passes the entry to _notify unchanged. ConnectionID is not used.
            _notify.LogPlayerMessage(EventType, name, s)
        Catch ex As Exception
            LogEvent("LogPlayerMessage: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns one chunk of a server file. It opens the file read-only, seeks to offset and reads
    ''' up to count bytes. Near the end of the file ReadBytes returns fewer bytes: for a 100-byte
    ''' file, offset 90 and count 32 give 10 bytes, and an offset at or past the end gives an empty
    ''' array. A negative offset makes the Position setter throw.
    ''' </summary>
    Public Function GetFile(ByVal ConnectionID As System.Guid, ByVal FileName As String _
     , ByVal offset As Integer, ByVal count As Integer) As Byte() Implements IServer.GetFile
        Dim f As IO.FileStream = Nothing
        Try
            If Not Me.LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If
            f = New IO.FileStream(FileName, FileMode.Open, FileAccess.Read)
            Dim reader As New BinaryReader(f)
            reader.BaseStream.Position = offset
            Dim t() As Byte = reader.ReadBytes(count)
            ' The stream is closed here on success and again in Finally. Closing a FileStream
            ' twice has no further effect.
            f.Close()

            Return t
        Catch ex As Exception
            LogEvent("GetFile: " & FileName & " " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            ' Closed here as well, for a read that failed.
            If f IsNot Nothing Then f.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delivers a file's bytes to each player connection whose name matches case-insensitively.
    ''' Active connections are called directly; others go through _notify. Success requires at least
    ''' one delivery that did not throw.
    ''' </summary>
    Public Sub PutFile(ByVal ConnectionID As System.Guid, ByVal playername As String, ByVal filename As String, ByVal file() As Byte) Implements IServer.PutFile
        Try
            If Not Me.LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If

            Dim playerfound As Boolean = False
            Dim h As Hashtable = _playerapplications.Clone
            For Each de As Object In h
                Try
                    ' The entry is read from the live table by key rather than taken from the
                    ' clone. If a Disconnect removed it in the meantime, Item returns Nothing, and
                    ' the resulting NullReferenceException is absorbed by the per-entry Catch.
                    Dim c As ConnectionInfo = _playerapplications.Item(de.key)
                    Dim p As IPlayerApplication = c.PlayerApplication
                    If c.Name.ToLower = playername.ToLower Then
                        ' Set after the hand-over, so a failed one leaves the player not found.
                        If c.ActiveConnection Then
                            p.PutFile(filename, file)
                            playerfound = True
                        Else
                            _notify.PutFile(Me, c.Name, filename, file)
                            playerfound = True
                        End If
                    End If
                Catch
                End Try
            Next
            If Not playerfound Then
                Throw New Exception("Player " & playername & " is not connected.")
            End If
            ' Only reached after at least one player accepted the file.
            LogEvent("Player " & playername & " file " & filename & " sent", EventLogEntryType.Information, False, Me)

        Catch ex As Exception
            LogEvent("PutFile: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub

    Public Function FileInfo(ByVal ConnectionID As System.Guid, ByVal filename As String) As IOFileInfo Implements IServer.FileInfo
        Try
            If Not Me.LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If
            If Not File.Exists(filename) Then
                If Not filename.ToUpper.StartsWith("HTTP://") Then
                    LogDebug("Cannot locate file " & filename & " on the server.")
                    Return Nothing
                End If
            End If
            Dim info As New IOFileInfo
            If Not filename.ToUpper.StartsWith("HTTP://") Then
                Dim vfile As New System.IO.FileInfo(filename)
                info.Name = vfile.Name
                info.FullName = vfile.FullName
                info.CreationTimeUTC = vfile.CreationTimeUtc
                info.LastAccessTimeUTC = vfile.LastAccessTimeUtc
                info.LastWriteTimeUTC = vfile.LastWriteTimeUtc
                info.Attributes = vfile.Attributes
            Else
                ' For URLs, Name and FullName both hold the whole URL; the timestamps and
                ' Attributes keep their default values.
                info.Name = filename
                info.FullName = filename
            End If
            Return info
        Catch ex As Exception
            LogEvent("FileInfo: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds a listing of one folder. Files come from AddFilesOfFolder and include files in all
    ''' subfolders when IncludeSubFolders is set. Directories are only the immediate children that
    ''' are neither hidden nor system, each named by its full path.
    ''' </summary>
    Public Function FolderInfo(ByVal ConnectionID As System.Guid, ByVal folder As String, ByVal IncludeSubFolders As Boolean) As IODirectoryInfo Implements IServer.FolderInfo
        Try
            If Not Me.LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If
            ' An empty folder argument lists the root of drive C.
            If folder = "" Then folder = "C:\"

            Dim info As New System.IO.DirectoryInfo(folder)
            Dim files As Collection = AddFilesOfFolder(folder, IncludeSubFolders)
            Dim ioinfo As New IODirectoryInfo
            ioinfo.Name = info.Name
            ioinfo.Exists = info.Exists
            ' The file array is sized exactly, because AddFilesOfFolder has already filtered the
            ' collection. The directory array is sized for every subdirectory and trimmed after
            ' filtering.
            Dim vfiles(files.Count - 1) As IOFileInfo
            ' For a folder that does not exist, AddFilesOfFolder returns an empty collection, but
            ' GetDirectories throws here, so the caller gets an error rather than a listing with
            ' Exists False.
            Dim vdirectories(info.GetDirectories.Length - 1) As IODirectoryInfo
            Dim nindex As Double = 0
            For Each fileitem As IOFileInfo In files
                vfiles(nindex) = fileitem
                nindex = nindex + 1
            Next
            ioinfo.Files = vfiles

            nindex = 0
            Dim d As System.IO.DirectoryInfo
            For Each d In info.GetDirectories
                ' Masks a single attribute bit. Hidden Or Directory, ANDed with Hidden, still
                ' equals Hidden, so that folder is skipped.
                Dim hidden As Boolean = (d.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden
                Dim systemfolder As Boolean = (d.Attributes And FileAttributes.System) = FileAttributes.System
                If Not (hidden Or systemfolder) Then
                    Dim d1 As New IODirectoryInfo
                    d1.Name = d.FullName
                    d1.Exists = d.Exists
                    d1.CreationTimeUtc = d.CreationTimeUtc
                    vdirectories(nindex) = d1
                    nindex = nindex + 1
                End If
            Next
            ' Keeps only the filled slots. With 5 subdirectories of which 2 are hidden, nindex is
            ' 3 and the array keeps indexes 0 to 2. With none kept, ReDim to -1 gives an empty
            ' array.
            ReDim Preserve vdirectories(nindex - 1)
            ioinfo.Directories = vdirectories
            Return ioinfo

        Catch ex As Exception
            LogEvent("FolderInfo: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Collects the non-hidden, non-system files of a folder depth-first, adding each folder's own
    ''' files before those of its subfolders. Errors in one folder, such as denied access, are
    ''' swallowed, so only that folder's files or subfolders are dropped and the rest of the walk
    ''' continues.
    ''' </summary>
    Private Function AddFilesOfFolder(ByVal folder As String, ByVal IncludeSubFolders As Boolean) As Collection
        Try
            Dim vfolder As New System.IO.DirectoryInfo(folder)
            Dim vfiles As New Collection
            Try
                Dim files As System.IO.FileInfo() = vfolder.GetFiles
                For Each fileitem As System.IO.FileInfo In files
                    Dim hidden As Boolean = (fileitem.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden
                    Dim systemfile As Boolean = (fileitem.Attributes And FileAttributes.System) = FileAttributes.System
                    If Not (hidden Or systemfile) Then
                        Dim vinfo As New IOFileInfo
                        vinfo.Name = fileitem.Name
                        vinfo.FullName = fileitem.FullName
                        vinfo.CreationTimeUTC = fileitem.CreationTimeUtc
                        vinfo.LastAccessTimeUTC = fileitem.LastAccessTimeUtc
                        vinfo.LastWriteTimeUTC = fileitem.LastWriteTimeUtc
                        vinfo.Attributes = fileitem.Attributes
                        vfiles.Add(vinfo)
                    End If
                Next
            Catch
            End Try
            Try
                If IncludeSubFolders Then
                    Dim f As System.IO.DirectoryInfo
                    ' The recursion enters every subdirectory, hidden and system ones included;
                    ' only the files themselves are filtered.
                    For Each f In vfolder.GetDirectories()
                        Dim vfilesoffolder As Collection = AddFilesOfFolder(f.FullName, IncludeSubFolders)
                        For Each x As Object In vfilesoffolder
                            vfiles.Add(x)
                        Next
                    Next
                End If
            Catch
            End Try
            Return vfiles
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' IsDemo and IsLicensed return _licenseinfo flags after the logon check.
    ''' </summary>
    Public ReadOnly Property IsDemo(ByVal ConnectionID As System.Guid) As Boolean
        Get
            If Not Me.LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If
            Return _licenseinfo.IsDemo
        End Get
    End Property
    Public ReadOnly Property IsLicensed(ByVal ConnectionID As System.Guid) As Boolean Implements IServer.IsLicensed
        Get
            If Not Me.LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If
            Return _licenseinfo.IsLicensed
        End Get
    End Property
    ''' <summary>
    ''' EndDate, MaxSchedulers and MaxPlayers read _licenseinfo directly and do not use
    ''' ConnectionID.
    ''' </summary>
    Public ReadOnly Property EndDate(ByVal ConnectionID As System.Guid) As Date Implements IServer.EndDate
        Get
            Return _licenseinfo.EndDate
        End Get
    End Property
    Public ReadOnly Property MaxSchedulers(ByVal ConnectionID As System.Guid) As Double Implements IServer.MaxSchedulers
        Get
            Return _licenseinfo.MaxSchedulers
        End Get
    End Property
    Public ReadOnly Property MaxPlayers(ByVal ConnectionID As System.Guid) As Double Implements IServer.MaxPlayers
        Get
            Return _licenseinfo.MaxPlayers
        End Get
    End Property

    Public Sub ActivateLicense(ByVal code As String) Implements IServer.ActivateLicense
        Return
    End Sub

    Public Function DeactivateLicense() As String Implements IServer.DeactivateLicense
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the current runtime text of a ticker stored in _tickertexts under tickerid. An
    ''' unknown id returns Nothing rather than throwing.
    ''' </summary>
    Public Function TickerText(ByVal ConnectionID As System.Guid, ByVal tickerid As Double) As String Implements IServer.TickerText
        Try
            If Not Me.LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If
            If _tickertexts.Contains(tickerid) Then
                Dim t As TickerRuntime = _tickertexts(tickerid)
                Return t.RuntimeText
            Else
                Return Nothing
            End If
        Catch ex As Exception
            LogEvent("TickerText: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Function

End Class

#End Region
