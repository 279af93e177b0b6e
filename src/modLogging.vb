' Keeps key/value settings as add elements under appSettings in an XML configuration file, writes
' entries to the Windows event log, and appends timestamped lines to a dated log file that also
' drives removal of old log files. Both setting routines create a skeleton file when none exists
' and retry loading with random pauses, so a file briefly held by another writer does not fail at
' once. LogDebug keeps the log folder and the next cleanup time in static variables, so the folder
' is resolved and created on its first call and cleanup runs about once a day.
Imports System.Xml
Imports System.Threading

Module modLogging

    Public ConfigFileName As String

    ''' <summary>
    ''' Writes an XML skeleton whose empty appSettings element gives the setting routines a place to
    ''' look up and add entries. An existing file is left untouched.
    ''' </summary>
    Private Sub CreateConfigFile(ByVal ConfigurationFile As String)
        If Not System.IO.File.Exists(ConfigurationFile) Then
            Dim a As System.IO.StreamWriter
            a = New System.IO.StreamWriter(System.IO.File.Open(ConfigurationFile, IO.FileMode.Create))

            a.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            a.WriteLine("<configuration>")
            a.WriteLine("  <appSettings>")
            a.WriteLine("    <!--   User application and configured property settings go here.-->")
            a.WriteLine("    <!--   Example: <add key=""settingName"" value=""settingValue""/> -->")
            a.WriteLine("  </appSettings>")
            a.WriteLine("</configuration>")

            a.Close()

            a = Nothing
        End If
    End Sub

    Public Function GetConfigFileSetting(ByVal ConfigurationFile As String, ByVal key As String) As String
        Dim xmlnode As XmlNode
        Dim xmldoc As New XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities that the file
        ' references.
        xmldoc.XmlResolver = Nothing

        If Not System.IO.File.Exists(ConfigurationFile) Then
            CreateConfigFile(ConfigurationFile)
        End If

        ' Makes up to 100 load attempts. On success, Exit For leaves the loop; on failure, the
        ' jump to weiter skips Exit For and starts the next attempt.
        For i As Integer = 1 To 100
            Try
                ' Every attempt, the first included, waits before loading. Int(100 * Rnd()) gives
                ' 0 to 99, so each pause is 101 to 200 ms and 100 failures cost roughly 10 to 20
                ' seconds.
                Thread.Sleep(CInt(100 + Int(100 * Rnd()) + 1))
                xmldoc.Load(ConfigurationFile)
            Catch ex As Exception
                ' Only the last failure escapes, so the caller sees the final load error after all
                ' retries.
                If i = 100 Then
                    Throw ex
                End If
                'Warteschleife auslösen
                GoTo weiter
            End Try
            Exit For
weiter:
        Next


        ' Picks the first add element whose key attribute matches exactly, including case.
        xmlnode = xmldoc.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=""" & key & """]")
        If Not xmlnode Is Nothing Then
            'Entry found
            Return xmlnode.Attributes.GetNamedItem("value").Value
        Else
            ' Nothing marks a missing key, which is distinct from an empty value.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Loads the file with the same retries, changes or adds the entry in memory, and then rewrites
    ''' the whole document.
    ''' </summary>
    Public Sub SaveConfigFileSetting(ByVal ConfigurationFile As String, ByVal key As String, ByVal value As String)
        Dim xmlnode As XmlElement
        Dim xmldoc As New XmlDocument
        Dim xmlnode2 As XmlNode
        xmldoc.XmlResolver = Nothing

        If Not System.IO.File.Exists(ConfigurationFile) Then
            CreateConfigFile(ConfigurationFile)
        End If


        For i As Integer = 1 To 100
            Try
                Thread.Sleep(CInt(100 + Int(100 * Rnd()) + 1))
                xmldoc.Load(ConfigurationFile)
            Catch ex As Exception
                If i = 100 Then
                    Throw ex
                End If
                'Warteschleife auslösen
                GoTo weiter
            End Try
            Exit For
weiter:
        Next

        xmlnode = xmldoc.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=""" & key & """]")
        If Not xmlnode Is Nothing Then
            xmlnode.Attributes.GetNamedItem("value").Value = value
        Else
            xmlnode = xmldoc.CreateElement("add")
            xmlnode.SetAttribute("key", key)
            xmlnode.SetAttribute("value", value)

            xmlnode2 = xmldoc.DocumentElement.SelectSingleNode("/configuration/appSettings")
            ' A file without appSettings gets one created under configuration. If configuration is
            ' also missing, the failure surfaces as Could not set value with the cause attached.
            If xmlnode2 Is Nothing Then
                Try
                    xmlnode2 = xmldoc.DocumentElement.SelectSingleNode("/configuration")
                    xmlnode2.AppendChild(xmldoc.CreateElement("appSettings"))
                    xmlnode2 = xmldoc.DocumentElement.SelectSingleNode("/configuration/appSettings")
                    xmlnode2.AppendChild(xmlnode)
                Catch ex As Exception
                    Throw New Exception("Could not set value", ex)
                End Try
            Else
                xmlnode2.AppendChild(xmlnode)
            End If
        End If


        xmldoc.Save(ConfigurationFile)

        xmldoc = Nothing
        xmlnode = Nothing
        xmlnode2 = Nothing
    End Sub

    'Windows-Eventlog-Einträge ausgeben
    Public Function WriteToEventLog(ByVal Entry As String, ByVal AppName As String, ByVal _
      EventType As System.Diagnostics.EventLogEntryType, ByVal LogName As String) As Boolean
        Dim objEventLog As New System.Diagnostics.EventLog()
        ' Because the flag is static, source registration is tried only on the first call in each
        ' process. It is set before the check, so a failed registration is not retried.
        Static bolaktiv As Boolean = False

        WriteToEventLog = True 'Default

        Try
            'Register the App as an Event Source
            If Not bolaktiv Then
                bolaktiv = True
                If Not System.Diagnostics.EventLog.SourceExists(AppName) Then
                    System.Diagnostics.EventLog.CreateEventSource(AppName, LogName)
                    objEventLog.Source = AppName
                    ' The overflow policy is set only when this call created the source.
                    objEventLog.ModifyOverflowPolicy(System.Diagnostics.OverflowAction.OverwriteAsNeeded, 7)
                End If
            End If

            'Write an informational entry to the event log.
            objEventLog.Source = AppName
            objEventLog.WriteEntry(Entry, EventType)
        Catch
            ' Failures are reported only through the False result and are never thrown.
            WriteToEventLog = False
        Finally
            objEventLog.Dispose()
        End Try

    End Function

    Private Function LogFolder() As String
        Return _EnvironmentVariable_LogFolder
    End Function

    ' Determines file name of today's logfile (may not yet exist).
    ' This function doesn't care, if directory exists or not; this is task for
    ' the logging procedure below.
    Public Function LogFile() As String
        Dim mLogfileName As String
        Dim mLogfileExtension As String

        ' Builds Logfile followed by the year, two-digit month and two-digit day, so month 3 and
        ' day 5 give 03 and 05 and the names sort in date order.
        mLogfileName = LogfileName & _
                       Now.Year & Format(Now.Month, "00") & Format(Now.Day, "00")
        mLogfileExtension = ".log"

        ' The folder is joined without a separator, so it has to end with one.
        Return LogFolder() & mLogfileName & mLogfileExtension

    End Function

    Private Const LogfileName As String = "Logfile "

    ' Procedure for appending lines to logfile (uses 'mLogFolder', creates if not existent).
    Public Sub LogDebug(ByRef LogMsg As String)
        Dim iLogFileNumber As Integer
        Dim dCleanUpTime As Date
        Dim sCleanUpName As String
        Dim Files() As String
        Dim sFileName As String
        Try
            Console.WriteLine(Now & vbTab & LogMsg)
        Catch
            'ignore        
        End Try


        Try
            ' Make sure that there is a valid variable value everytime


            Static mLogFolder As String = ""
            ' Determine logfile name and create folder if it doesn't exist yet.

            ' Clean up old logfiles once a day
            Static mLogCleanUpTime As Date = Now

            ' The folder is read once and cached, and the directory is created only on this first
            ' call.
            If Len(mLogFolder) = 0 Then
                mLogFolder = LogFolder()
                If Not IO.Directory.Exists(mLogFolder) Then
                    IO.Directory.CreateDirectory(mLogFolder)
                End If
            End If

            ' The same file number serves every later open, because each write closes the file
            ' again.
            iLogFileNumber = FreeFile()

            ' Add current time and LogMsg to current logfile
            FileOpen(iLogFileNumber, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
            PrintLine(iLogFileNumber, Now & vbTab & LogMsg)
            FileClose(iLogFileNumber)

            'Clean up log files
            Try

                ' mLogCleanUpTime starts at the time of the first call, so the first cleanup
                ' happens on a later call, and each run moves the next one a day ahead.
                If mLogCleanUpTime < Now Then
                    FileOpen(iLogFileNumber, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
                    PrintLine(iLogFileNumber, Now & vbTab & "Clean up log files in folder " & System.IO.Path.GetDirectoryName(LogFile))
                    FileClose(iLogFileNumber)

                    mLogCleanUpTime = Now.AddDays(1)
                    ' Remove logfiles, which are two weeks or older.

                    dCleanUpTime = Now.AddDays(-15)
                    ' Builds the cutoff name for the day 15 days back, lowercased to match the
                    ' lowercased file names compared below.
                    sCleanUpName = LogfileName & dCleanUpTime.Year & Format(dCleanUpTime.Month, "00") & Format(dCleanUpTime.Day, "00")
                    sCleanUpName = sCleanUpName.ToLower

                    FileOpen(iLogFileNumber, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
                    PrintLine(iLogFileNumber, Now & vbTab & "Removing older than " & sCleanUpName)
                    FileClose(iLogFileNumber)

                    ' Determine all files in the logs folder...
                    Files = IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(LogFile()))
                    For Each File As Object In Files
                        ' Older than the 15th day? delete it!
                        sFileName = System.IO.Path.GetFileNameWithoutExtension(File.ToString.ToLower)
                        ' Only files with the lowercased prefix qualify, and the .log check uses
                        ' the file name's original case.
                        If sFileName.StartsWith(LogfileName.ToLower) And (File.ToString().EndsWith(".log")) Then
                            FileOpen(iLogFileNumber, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
                            PrintLine(iLogFileNumber, Now & vbTab & "File " & File.ToString() & " seen. ")
                            FileClose(iLogFileNumber)

                            ' Because the year, month and day digits are fixed-width, this string
                            ' comparison follows date order, so only files dated before the cutoff
                            ' day are deleted.
                            If sFileName < sCleanUpName Then
                                FileOpen(iLogFileNumber, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
                                PrintLine(iLogFileNumber, Now & vbTab & "Deleting file " & File.ToString())
                                FileClose(iLogFileNumber)
                                IO.File.Delete(File)
                            End If

                        End If
                    Next
                End If
            Catch ex As Exception
                ' Cleanup errors are written to today's log and not rethrown, so the message line
                ' written above is kept.
                FileOpen(iLogFileNumber, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
                PrintLine(iLogFileNumber, Now & vbTab & "Error in deleting log files: " & ex.Message)
                FileClose(iLogFileNumber)
            End Try
        Catch ex As Exception
            ' Failures outside the cleanup reach only the console. A write that failed may have
            ' left the file open.
            Try
                If iLogFileNumber > 0 Then FileClose(iLogFileNumber)
            Catch
            End Try
            Console.WriteLine("LogDebug error: " & ex.Message)
            ' Something is wrong here, eh?
        End Try
    End Sub

End Module
