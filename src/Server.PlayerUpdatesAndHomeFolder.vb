' Server methods for a display system: the ones players call to report playlist state and send
' thumbnails, the ones that create, rename and delete folders and files under a configured home
' folder, and a group list read from the database. Thumbnails arrive as a serialized Bitmap, are
' saved as a JPG-named file in a temp folder, and may be pushed to or removed from an FTP server
' on background threads. The same FTP settings choice appears in saving, deleting and expiring
' thumbnails. Most public methods check LoggedOn first. On failure they rethrow a plain Exception
' that carries only the message.
#Region "Imports"

Imports System
Imports System.DirectoryServices
Imports System.Security
Imports System.Security.Principal
Imports System.Threading.Thread
Imports System.Net.Mail
Imports System.Diagnostics
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Data
Imports System.Math
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Threading
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports System.Text.RegularExpressions
Imports System.Text.Encoding
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic
Imports System.Guid
Imports Microsoft.Win32
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Globalization.CultureInfo
#End Region
Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

#Region "Private Variables"

    ''' <summary>
    ''' Suffix for both the local thumbnail file and its remote FTP name; CheckForThumbnailDeletes
    ''' searches with the literal "*.jpg", so the two must agree.
    ''' </summary>
    Private Const ccThumbnailExtension As String = ".jpg"

#End Region

#Region "Player Applications"

    ''' <summary>
    ''' Finds every player connection whose name matches, ignoring case, and gives each one its own
    ''' tSynchronizeFolder job. A connected player gets the job at once on a new thread; otherwise
    ''' the job waits in that connection's Notifications list. Throws "not connected" when no entry
    ''' matches at all.
    ''' </summary>
    Public Sub SynchronizeFolder(ByVal ConnectionID As Guid, ByVal name As String) Implements IServer.SynchronizeFolder
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim ok As Boolean = False
            Dim dt As IEnumerator
            ' Enumerates a shallow copy of the table, so connections added or removed on other
            ' threads during the loop cannot break the enumerator.
            Dim ht As Hashtable = _playerapplications.Clone
            dt = ht.GetEnumerator
            While dt.MoveNext
                Try
                    ' Errors for a single entry are swallowed, so one bad connection does not stop
                    ' the others from being matched.
                    Dim ci As ConnectionInfo = dt.Current.value
                    If ci.Name.ToLower = name.ToLower Then
                        ok = True
                        Dim ts As New tSynchronizeFolder
                        ts.Parent = Me
                        ts.conninfo = ci
                        'Does player have active connection?
                        If ci.ActiveConnection = True Then
                            ' Send runs on its own thread, so this call returns without waiting
                            ' for the synchronization.
                            Dim td As New System.Threading.Thread(AddressOf ts.Send)
                            td.Start()
                        Else
                            'Player does not have an active connection
                            ci.Notifications.Add(ts)
                        End If
                    End If
                Catch
                End Try
            End While
            'If player is not connected, throw error
            If Not ok Then Throw New Exception("Player " & name & " is not connected.")
            ' Logged as initiated, not as done: the work is on other threads or still queued.
            LogEvent("Player " & name & " folder synchronization initiated", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("SynchronizeFolder: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' Only the message passes on to the caller; the original exception type and stack
            ' trace are dropped.
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Accepts the update only if a player with the same DBID is registered under this connection,
    ''' then raises the notify event with the playlist details.
    ''' </summary>
    Public Sub UpdatePlaylistInfo(ByVal ConnectionID As System.Guid, ByVal value As IServer.Player, ByVal CurrentPlaylistName As String, ByVal CurrentPlaylistFilename As String, ByVal CurrentPlaylistSequence As String, ByVal CurrentTelevisionChannel As Double, ByVal NextPlaylistName As String, ByVal NextPlaylistAt As Date) Implements IServer.UpdatePlaylistInfo
        Try
            'Check Player identity
            Dim ok As Boolean
            Dim pla As Collection
            ' Locks on the player collection of this connection while it is searched.
            SyncLock Players(ConnectionID)
                pla = Players(ConnectionID)
                For i = 1 To pla.Count
                    Dim pl As Player = pla(i)
                    ' Matches by database ID, not by name, so renaming a player does not affect
                    ' the check.
                    If pl.DBID = value.DBID Then ok = True : Exit For
                Next
            End SyncLock
            If Not ok Then Throw New Exception("Player " & value.Name & " does not exist.")
            _notify.PlayerPlaylistInfoEvent(value, CurrentPlaylistName, CurrentPlaylistFilename, CurrentPlaylistSequence, NextPlaylistName, NextPlaylistAt)
        Catch ex As Exception
            LogEvent("UpdatePlaylistInfo: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' The debugger steps over this method.
    ''' </summary>
    <DebuggerNonUserCode()>
    Public Sub UpdateThumbnail(ByVal ConnectionID As System.Guid, ByVal value As IServer.Player, ByVal Thumbnail As Byte()) Implements IServer.UpdateThumbnail
        Try
            'Check Player identity
            Dim p As Collection
            Dim ok As Boolean
            Dim pl As Player
            p = Players(ConnectionID)
            ' The collection is 1-based, so the loop runs from 1 to Count.
            For i = 1 To p.Count
                pl = CType(p(i), Player)
                If pl.DBID = value.DBID Then ok = True : Exit For
            Next
            If Not ok Then Throw New Exception("Player " & value.Name & " does not exist.")
            Try
                ' Save and upload errors are swallowed here, so listeners still get the thumbnail
                ' even when writing the file fails.
                SaveThumbnailFile(ConnectionID, pl, Thumbnail)
            Catch
            End Try
            _notify.PlayerThumbnailEvent(value, Thumbnail)
        Catch ex As Exception
            LogEvent("UpdateThumbnail: " & ConnectionID.ToString & " " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns True for a logged-on caller while any scheduler application is registered; otherwise
    ''' it returns the cached flag set by CalculateThumbnailNeeded. Example: zero schedulers and no
    ''' FTP need gives False. A caller that is not logged on gets False.
    ''' </summary>
    Public Function ThumbnailNeeded(ByVal ConnectionID As System.Guid) As Boolean Implements IServer.ThumbnailNeeded
        Try
            If LoggedOn(ConnectionID) = True Then
                If _schedulerapplications.Count > 0 Then Return True Else Return _thumbnailNeeded
            Else
                Return False
            End If
        Catch ex As Exception
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Sets _thumbnailNeeded when some player of the connection uploads by FTP, or when the
    ''' system-wide mode is All. This method only ever sets the flag to True and never clears it.
    ''' </summary>
    Private Sub CalculateThumbnailNeeded(ByVal ConnectionID As System.Guid)
        Try
            'Calculate _thumbnailNeeded
            Dim p As Collection = Players(ConnectionID)
            For Each pl As Player In p
                If pl.FTPUpload Then _thumbnailNeeded = True
            Next
            ' The upload mode is read under _SystemGuid, so it is a system-wide setting, not a
            ' per-connection one.
            Select Case CType(GetSetting(_SystemGuid, "FTP upload mode"), FTPUploadPlayersMode)
                Case FTPUploadPlayersMode.All
                    _thumbnailNeeded = True
            End Select
        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Deserializes the Bitmap, writes it to Temp\company\program\Thumbnails under the player name,
    ''' then reads that file back and hands it to a background FTP upload when the mode calls for
    ''' one. Errors in the upload part are swallowed. Errors before that, such as bad bytes, reach
    ''' the caller as plain Exceptions.
    ''' </summary>
    Private Sub SaveThumbnailFile(ByVal ConnectionID As Guid, ByVal pl As Player, ByVal Thumbnail As Byte())
        Dim upload As Boolean
        Try
            Dim filename = String.Concat(My.Computer.FileSystem.SpecialDirectories.Temp, "\", ccProgramCompany, "\", ccProgramName, "\Thumbnails")
            If Not Directory.Exists(filename) Then Directory.CreateDirectory(filename)
            ' A "/" in the player name is turned into "_" so it cannot act as a path separator:
            ' "Lobby/Left" becomes "Lobby_Left.jpg".
            Dim fn As String = String.Concat(filename, "\", pl.Name.Replace("/", "_"), ccThumbnailExtension)
            If Directory.Exists(filename) Then
                Dim img As Bitmap = Nothing
                Dim ms As New MemoryStream(Thumbnail)
                Dim bf As New BinaryFormatter
                ' The binder resolves only the Bitmap type name. Any other type name in the stream
                ' makes Deserialize throw, and nothing is written.
                bf.Binder = New ThumbnailBinder
                img = CType(bf.Deserialize(ms), Bitmap)
                ' An old thumbnail is deleted first, so the new image replaces it.
                If File.Exists(fn) Then File.Delete(fn)
                ' The full path, because the image library takes the name as it is given.
                img.Save(Path.GetFullPath(fn))
                ' The image is released after saving, so the file can be read back below and
                ' replaced on the next update.
                img.Dispose()
                'Upload File
                Try
                    Dim t As New tCreateFTPThumbnail
                    ' Mode All uses the FTP settings stored for the connection. UsePlayerSettings
                    ' uploads only for players with FTPUpload set and uses their own server,
                    ' credentials and optional file name. Any other mode leaves upload False, so
                    ' nothing is sent.
                    Select Case CType(GetSetting(_SystemGuid, "FTP upload mode"), FTPUploadPlayersMode)
                        Case FTPUploadPlayersMode.All
                            t.Server = GetSetting(ConnectionID, "FTP server")
                            t.Folder = GetSetting(ConnectionID, "FTP folder")
                            t.Username = GetSetting(ConnectionID, "FTP username")
                            t.Password = GetSetting(ConnectionID, "FTP password")
                            Dim pn As String = pl.Name
                            If pn.Contains("/") Then pn = pn.Replace("/", "_")
                            ' GetFileNameWithoutExtension drops any text after the last dot. A
                            ' player named "Screen.1" is stored locally as "Screen.1.jpg" but sent
                            ' as "Screen.jpg".
                            t.Filename = String.Concat(Path.GetFileNameWithoutExtension(pn), Server.ccThumbnailExtension)
                            upload = True
                        Case FTPUploadPlayersMode.UsePlayerSettings
                            If pl.FTPUpload Then
                                t.Server = pl.FTPServer
                                t.Folder = pl.FTPFolder
                                t.Username = pl.FTPUsername
                                t.Password = pl.FTPPassword
                                If pl.FTPFilename <> "" Then
                                    ' A custom FTPFilename is used as given, with only the
                                    ' extension added.
                                    t.Filename = String.Concat(pl.FTPFilename, ccThumbnailExtension)
                                Else
                                    Dim fnm As String = pl.Name
                                    If fnm.Contains("/") Then fnm = fnm.Replace("/", "_")
                                    t.Filename = String.Concat(Path.GetFileNameWithoutExtension(fnm), Server.ccThumbnailExtension)
                                End If
                                upload = True
                            End If
                    End Select
                    'Commence with upload
                    If upload Then
                        ' The upload sends the bytes of the saved file, not the serialized bytes
                        ' that came in.
                        t.Thumbnail = System.IO.File.ReadAllBytes(fn)
                        Dim d As New System.Threading.Thread(AddressOf t.Create)
                        d.Start()
                    End If
                Catch
                End Try
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' SerializationBinder used by SaveThumbnailFile that maps only the Bitmap full type name and
    ''' throws a SerializationException for every other name.
    ''' </summary>
    Private NotInheritable Class ThumbnailBinder
        Inherits SerializationBinder

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            If typeName = GetType(Bitmap).FullName Then Return GetType(Bitmap)
            Throw New SerializationException("Unexpected type " & typeName & " in thumbnail.")
        End Function
    End Class

    ''' <summary>
    ''' Removes a player's thumbnail both locally and remotely, using the same path and FTP name
    ''' rules as SaveThumbnailFile so the same files are hit. The two parts sit in separate Try
    ''' blocks.
    ''' </summary>
    Private Sub DeleteThumbnailFile(ByVal ConnectionID As Guid, ByVal pl As Player)
        'Remove the thumbnail
        Dim upload As Boolean
        Try
            ' Errors in this block, the logon check included, are swallowed, and the remote delete
            ' below runs regardless.
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim filename = String.Concat(My.Computer.FileSystem.SpecialDirectories.Temp, "\", ccProgramCompany, "\", ccProgramName, "\Thumbnails")
            ' The folder is created here even though this method only deletes; the check on the
            ' next line then always passes.
            If Not Directory.Exists(filename) Then Directory.CreateDirectory(filename)
            Dim fn As String = String.Concat(filename, "\", pl.Name.Replace("/", "_"), Server.ccThumbnailExtension)
            If Directory.Exists(filename) Then
                'Delete local copy
                If File.Exists(fn) Then File.Delete(fn)
            End If
        Catch
        End Try
        Try
            'Delete  from FTP server
            Dim t As New tDeleteFTPThumbnail
            ' Chooses the server and name in the same way as the upload, so the remote file
            ' deleted is the one SaveThumbnailFile sent.
            Select Case CType(GetSetting(_SystemGuid, "FTP upload mode"), FTPUploadPlayersMode)
                Case FTPUploadPlayersMode.All
                    t.Server = GetSetting(ConnectionID, "FTP server")
                    t.Folder = GetSetting(ConnectionID, "FTP folder")
                    t.Username = GetSetting(ConnectionID, "FTP username")
                    t.Password = GetSetting(ConnectionID, "FTP password")
                    t.Filename = String.Concat(Path.GetFileNameWithoutExtension(pl.Name.Replace("/", "_")), Server.ccThumbnailExtension)
                    upload = True
                Case FTPUploadPlayersMode.UsePlayerSettings
                    If pl.FTPUpload Then
                        t.Server = pl.FTPServer
                        t.Folder = pl.FTPFolder
                        t.Username = pl.FTPUsername
                        t.Password = pl.FTPPassword
                        If pl.FTPFilename <> "" Then
                            t.Filename = String.Concat(pl.FTPFilename, Server.ccThumbnailExtension)
                        Else
                            t.Filename = String.Concat(Path.GetFileNameWithoutExtension(pl.Name.Replace("/", "_")), Server.ccThumbnailExtension)
                        End If
                        upload = True
                    End If
            End Select
            'Commence with delete 
            If upload Then
                ' The delete runs on a background thread; its result is not awaited or reported.
                Dim d As New System.Threading.Thread(AddressOf t.Delete)
                d.Start()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Deletes local JPGs in fldr whose last write is more than threshold seconds old, and removes
    ''' the matching remote file. Example: threshold 300 and last write at 10:00:00 make the file
    ''' expire after 10:05:00. Every path through an expired file ends in Exit Sub, so at most one
    ''' expired file is handled per call.
    ''' </summary>
    Private Sub CheckForThumbnailDeletes(ByVal ConnectionID As Guid, ByVal fldr As String, ByVal threshold As Double)
        'Check to see if any files have not been written to in over 1 * threshold
        Dim upload As Boolean
        Try
            Dim sdir As New DirectoryInfo(fldr)
            Dim sf As FileInfo
            ' Only the top folder is searched; subfolders are ignored.
            For Each sf In sdir.GetFiles("*.jpg", SearchOption.TopDirectoryOnly)
                Try
                    'Remove thumbnail if threshold is passed
                    If sf.LastWriteTime.AddSeconds(threshold) < Now Then
                        'Delete from local file
                        File.Delete(sf.FullName)
                        'Delete from FTP server
                        Try
                            ' Players are looked up under _SystemGuid, not under the ConnectionID
                            ' passed in. The ConnectionID only supplies the FTP settings in mode
                            ' All.
                            For Each pl As Player In Players(_SystemGuid)
                                ' The file name must equal the player name as
                                ' SaveThumbnailFile writes it, case included. The local file is already gone even if no player
                                ' matches.
                                If Path.GetFileNameWithoutExtension(sf.FullName) = pl.Name.Replace("/", "_") Then
                                    Dim t As New tDeleteFTPThumbnail
                                    Select Case CType(GetSetting(_SystemGuid, "FTP upload mode"), FTPUploadPlayersMode)
                                        Case FTPUploadPlayersMode.All
                                            t.Server = GetSetting(ConnectionID, "FTP server")
                                            t.Folder = GetSetting(ConnectionID, "FTP folder")
                                            t.Username = GetSetting(ConnectionID, "FTP username")
                                            t.Password = GetSetting(ConnectionID, "FTP password")
                                            ' In mode All the remote name comes from the local
                                            ' file name, which keeps the "_" replacement.
                                            t.Filename = String.Concat(Path.GetFileNameWithoutExtension(sf.FullName), Server.ccThumbnailExtension)
                                            upload = True
                                        Case FTPUploadPlayersMode.UsePlayerSettings
                                            If pl.FTPUpload Then
                                                t.Server = pl.FTPServer
                                                t.Folder = pl.FTPFolder
                                                t.Username = pl.FTPUsername
                                                t.Password = pl.FTPPassword
                                                If pl.FTPFilename <> "" Then
                                                    t.Filename = String.Concat(pl.FTPFilename, Server.ccThumbnailExtension)
                                                Else
                                                    t.Filename = String.Concat(Path.GetFileNameWithoutExtension(sf.FullName), Server.ccThumbnailExtension)
                                                End If
                                                upload = True
                                            End If
                                    End Select
                                    If upload Then
                                        Dim d As New System.Threading.Thread(AddressOf t.Delete)
                                        d.Start()
                                        ' The method returns as soon as one delete is started; any
                                        ' other expired files wait for a later call.
                                        Exit Sub
                                    Else
                                        ' A matching player without upload settings ends the
                                        ' player search; the Exit Sub that follows then ends the
                                        ' whole method.
                                        Exit For
                                    End If
                                End If
                            Next
                            ' Reached when no player matches; the local file is already deleted by
                            ' this point.
                            Exit Sub
                        Catch
                            Exit Sub
                        End Try
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

#End Region

#Region "Home Folder"

    ''' <summary>
    ''' Creates a subfolder under the configured home folder. Empty names, paths that resolve
    ''' outside home, and existing folders are all rejected.
    ''' </summary>
    Public Sub HomeCreateFolder(ByVal ConnectionID As Guid, ByVal folder As String) Implements IServer.HomeCreateFolder
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim f As String
            ' Appending "" turns a missing setting into an empty string, so the check below
            ' catches both cases.
            Dim home As String = GetSetting("*", "HomeFolder") & ""
            If home = "" Then Throw New Exception("No home folder set for your environment.")
            If folder & "" = "" Then Throw New Exception("Folder cannot be empty.")
            ' A trailing separator is added so that "C:\Home" plus "Sub" joins as "C:\Home\Sub",
            ' not "C:\HomeSub".
            If Not home.EndsWith("\") Then home += "\"
            f = home & folder
            ' The folder name comes from the caller and may hold "..", so the resolved path is
            ' checked before anything touches the disk.
            EnsureInsideHome(home, f)
            If Directory.Exists(f) Then Throw New Exception("Folder " & folder & " does already exist.")
            Directory.CreateDirectory(f)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Moves one home subfolder to a new name or place. The source and the target must both resolve
    ''' inside home, and the source must exist.
    ''' </summary>
    Public Sub HomeRenameFolder(ByVal ConnectionID As Guid, ByVal OldFolder As String, ByVal NewFolder As String) Implements IServer.HomeRenameFolder
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim f, n As String
            Dim home As String = GetSetting("*", "HomeFolder") & ""
            If home = "" Then Throw New Exception("No home folder set for your environment.")
            If OldFolder & "" = "" Or NewFolder & "" = "" Then Throw New Exception("Folder cannot be empty.")
            If Not home.EndsWith("\") Then home += "\"
            f = home & OldFolder
            n = home & NewFolder
            EnsureInsideHome(home, f)
            EnsureInsideHome(home, n)
            If Not Directory.Exists(f) Then Throw New Exception("Folder " & OldFolder & " does not exist.")
            ' Directory.Move throws when the target already exists, so an existing folder is never
            ' overwritten.
            Directory.Move(f, n)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes an existing folder under home. Directory.Delete without the recursive flag throws if
    ''' the folder is not empty.
    ''' </summary>
    Public Sub HomeDeleteFolder(ByVal ConnectionID As Guid, ByVal folder As String) Implements IServer.HomeDeleteFolder
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim f As String
            Dim home As String = GetSetting("*", "HomeFolder") & ""
            If home = "" Then Throw New Exception("No home folder set for your environment.")
            If folder & "" = "" Then Throw New Exception("Folder cannot be empty.")
            If Not home.EndsWith("\") Then home += "\"
            f = home & folder
            EnsureInsideHome(home, f)
            If Not Directory.Exists(f) Then Throw New Exception("Folder " & folder & " does not exist.")
            Directory.Delete(f)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the given bytes as a new file in an existing home subfolder, and refuses to replace
    ''' an existing file.
    ''' </summary>
    Public Sub HomeAddFile(ByVal ConnectionID As Guid, ByVal folder As String, ByVal filename As String, ByVal file As Byte()) Implements IServer.HomeAddFile
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim f, fn As String
            Dim home As String = GetSetting("*", "HomeFolder") & ""
            If home = "" Then Throw New Exception("No home folder set for your environment.")
            If folder & "" = "" Then Throw New Exception("Folder cannot be empty.")
            If filename & "" = "" Then Throw New Exception("File cannot be empty.")
            If Not home.EndsWith("\") Then home += "\"
            f = home & folder
            ' The folder path gets a trailing separator so the file name joins onto it as a child.
            If Not f.EndsWith("\") Then f += "\"
            fn = f & filename
            ' Both the folder and the full file path are checked, because a file name such as
            ' "..\x" can leave a folder that is itself inside home.
            EnsureInsideHome(home, f)
            EnsureInsideHome(home, fn)
            If Not Directory.Exists(f) Then Throw New Exception("Folder " & folder & " does not exist.")
            ' This check is what stops overwriting; FileMode.Create below would otherwise truncate
            ' an existing file.
            If System.IO.File.Exists(fn) Then Throw New Exception("File " & filename & " does already exist.")
            'Save the file
            Using fs As New FileStream(fn, FileMode.Create)
                ' The whole array is written. The Using block disposes the stream even if Write
                ' throws.
                fs.Write(file, 0, file.Length)
                fs.Close()
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Renames a file within one home subfolder; both names are joined onto the same folder and
    ''' checked against home.
    ''' </summary>
    Public Sub HomeRenameFile(ByVal ConnectionID As Guid, ByVal folder As String, ByVal oldfilename As String, ByVal newfilename As String) Implements IServer.HomeRenameFile
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim f, o, n As String
            Dim home As String = GetSetting("*", "HomeFolder") & ""
            If home = "" Then Throw New Exception("No home folder set for your environment.")
            If folder & "" = "" Then Throw New Exception("Folder cannot be empty.")
            If oldfilename & "" = "" Or newfilename & "" = "" Then Throw New Exception("File cannot be empty.")
            If Not home.EndsWith("\") Then home += "\"
            f = home & folder
            If Not f.EndsWith("\") Then f += "\"
            n = f & newfilename
            o = f & oldfilename
            EnsureInsideHome(home, n)
            EnsureInsideHome(home, o)
            If Not File.Exists(o) Then Throw New Exception("File " & oldfilename & " does not exist.")
            ' File.Move throws when the new name already exists, so no file is replaced by a
            ' rename.
            File.Move(o, n)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one existing file in a home subfolder after checking that its resolved path lies
    ''' inside home.
    ''' </summary>
    Public Sub HomeDeleteFile(ByVal ConnectionID As Guid, ByVal folder As String, ByVal filename As String) Implements IServer.HomeDeleteFile
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim f, fn As String
            Dim home As String = GetSetting("*", "HomeFolder") & ""
            If home = "" Then Throw New Exception("No home folder set for your environment.")
            If folder & "" = "" Then Throw New Exception("Folder cannot be empty.")
            If filename & "" = "" Then Throw New Exception("File cannot be empty.")
            If Not home.EndsWith("\") Then home += "\"
            f = home & folder
            If Not f.EndsWith("\") Then f += "\"
            fn = f & filename
            EnsureInsideHome(home, fn)
            If Not File.Exists(fn) Then Throw New Exception("File " & filename & " does not exist.")
            File.Delete(fn)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves both paths with GetFullPath, which folds "." and ".." segments, and throws unless
    ''' target lies at or under home. The comparison ignores case. Example: home "C:\Home\" with
    ''' target "C:\Home\..\Other" resolves to "C:\Other\", which does not start with "C:\Home\", so
    ''' it throws.
    ''' </summary>
    Private Shared Sub EnsureInsideHome(ByVal home As String, ByVal target As String)
        Dim root As String = Path.GetFullPath(home)
        ' Both paths end with a separator before comparing, so "C:\Home2\" does not pass as
        ' being under "C:\Home\", while target equal to home still passes.
        If Not root.EndsWith(Path.DirectorySeparatorChar) Then root += Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(target)
        If Not full.EndsWith(Path.DirectorySeparatorChar) Then full += Path.DirectorySeparatorChar
        If Not full.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Throw New Exception("Path is outside the home folder.")
    End Sub

    ''' <summary>
    ''' Returns a DriveInfo for every drive on the machine running the server.
    ''' </summary>
    Public Function HomeDriveInfo(ByVal ConnectionID As Guid) As Collection Implements IServer.HomeDriveInfo
        Dim c As New Collection
        For Each d As DriveInfo In DriveInfo.GetDrives
            c.Add(d)
        Next
        Return c
    End Function

#End Region

#Region "Groups"

    ''' <summary>
    ''' Reads all rows of tblgroups ordered by name and turns each into a Group. The DataTable is
    ''' disposed in Finally on every path.
    ''' </summary>
    Public Function Groups(ByVal ConnectionID As Guid) As Collection Implements IServer.Groups
        Dim dt As DataTable = Nothing
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim c As New Collection
            dt = Database.GetDataText(_DatabaseConnstr, "tblgroups", "select * from tblgroups order by name")
            For Each dr As DataRow In dt.Rows
                Dim g As New Group
                g.DBID = dr("ID")
                g.Name = dr("Name")
                ' Appending "" turns a null Description into an empty string. ID and Name are
                ' assigned directly, so a null in either one throws and fails the whole call.
                g.Description = dr("Description") & ""
                c.Add(g)
            Next
            Return c
        Catch ex As Exception
            LogEvent("Groups: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                ' A failure while disposing is swallowed, so it cannot hide the result or the
                ' original error.
                If dt IsNot Nothing Then dt.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Function

#End Region

End Class
