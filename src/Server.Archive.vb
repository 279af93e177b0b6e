' Runs maintenance for the server: it archives old assignments, purges old archive and usage rows,
' compacts a Jet database file and loads mapped-drive settings. ArchiveMoveData copies each
' assignment whose DateTo is older than a day count into tblArchivedAssignments and then removes
' it through DeleteAssignment. DeleteArchivedDate later purges archived rows past a similar
' cutoff, at most 100 per call. DeleteUsageDate sends a sweep of cutoff DELETEs to the usage
' database with pauses between them. The archive and purge routines log errors through LogEvent
' and then rethrow them. CompactDB logs its errors and returns False, and LoadMappedDrives ignores
' its errors.
Imports System.Data.SqlClient
Imports microsoft.Win32
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Net.Sockets

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

#Region "Server.Private - Archive"

    ''' <summary>
    ''' value is an age in days, and the cutoff is Today minus value. With value 30, an assignment
    ''' qualifies when its DateTo falls on a day more than 30 days before today.
    ''' </summary>
    Private Sub ArchiveMoveData(ByVal value As Double)
        Dim allAssignments As Collection
        allAssignments = Assignments(_SystemGuid)
        Dim assignment As Assignment
        Dim lnggroupID As Double
        Dim lngPlayerID As Double
        Dim lngPlayListID As Double
        Dim cmdNewCommand As OleDb.OleDbCommand
        Dim taNew As OleDb.OleDbDataAdapter
        Dim cbNew As OleDb.OleDbCommandBuilder
        Dim dtNew As DataTable
        Dim drNew As DataRow
        Dim StartTime As DateTime
        Try
            For Each assignment In allAssignments
                ' The comparison is strict, so an assignment whose DateTo equals the cutoff day is
                ' kept until the next run.
                If assignment.DateTo < (Today().AddDays(-value)) Then
                    lnggroupID = GetGroupID(assignment.Group)
                    lngPlayerID = GetPlayerID(assignment.Player)
                    lngPlayListID = -1
                    ' Appending "" turns a Nothing playlist into an empty string, so a missing or
                    ' blank playlist keeps the -1 marker and is later stored as DBNull.
                    If (assignment.Playlist & "") <> "" Then lngPlayListID = GetPlaylistID(assignment.Playlist)
                    cmdNewCommand = New OleDb.OleDbCommand()
                    ' With TableDirect the adapter selects the whole table, and the command
                    ' builder derives the INSERT from that schema. The bracket quote characters
                    ' protect column names such as Type.
                    cmdNewCommand.CommandType = CommandType.TableDirect
                    cmdNewCommand.CommandText = "tblArchivedAssignments"
                    cmdNewCommand.Connection = New OleDb.OleDbConnection(_DatabaseConnstr)
                    taNew = New OleDb.OleDbDataAdapter(cmdNewCommand)
                    cbNew = New OleDb.OleDbCommandBuilder(taNew)
                    cbNew.QuotePrefix = "["
                    cbNew.QuoteSuffix = "]"
                    dtNew = New DataTable
                    ' Fill loads the whole archive table once for every assignment being archived,
                    ' so that NewRow carries the table's columns.
                    taNew.Fill(dtNew)
                    drNew = dtNew.NewRow
                    ' The archive row reuses the assignment's DBID as its ID.
                    drNew.Item("ID") = assignment.DBID
                    ' Any of the three IDs equal to -1, whether set above or returned by a lookup,
                    ' is written as DBNull rather than -1.
                    If lnggroupID = -1 Then
                        drNew.Item("GroupID") = DBNull.Value
                    Else
                        drNew.Item("GroupID") = lnggroupID
                    End If
                    If lngPlayerID = -1 Then
                        drNew.Item("PlayerID") = DBNull.Value
                    Else
                        drNew.Item("PlayerID") = lngPlayerID
                    End If
                    If lngPlayListID = -1 Then
                        drNew.Item("PlaylistID") = DBNull.Value
                    Else
                        drNew.Item("PlaylistID") = lngPlayListID
                    End If
                    drNew.Item("Type") = assignment.Type
                    drNew.Item("Priority") = assignment.Priority
                    drNew.Item("DateFrom") = assignment.DateFrom
                    drNew.Item("DateTo") = assignment.DateTo
                    StartTime = DateTime.MinValue
                    'set time portion of timefrom/to to an absolute date/time
                    StartTime = StartTime.AddHours(assignment.TimeFrom.Hours)
                    StartTime = StartTime.AddMinutes(assignment.TimeFrom.Minutes)
                    StartTime = StartTime.AddSeconds(assignment.TimeFrom.Seconds)
                    drNew.Item("TimeFrom") = StartTime
                    StartTime = DateTime.MinValue
                    'set time portion of timefrom/to to an absolute date/time
                    StartTime = StartTime.AddHours(assignment.TimeTo.Hours)
                    StartTime = StartTime.AddMinutes(assignment.TimeTo.Minutes)
                    StartTime = StartTime.AddSeconds(assignment.TimeTo.Seconds)
                    drNew.Item("TimeTo") = StartTime
                    drNew.Item("Mondays") = assignment.Mondays
                    drNew.Item("Tuesdays") = assignment.Tuesdays
                    drNew.Item("Wednesdays") = assignment.Wednesdays
                    drNew.Item("Thursdays") = assignment.Thursdays
                    drNew.Item("Fridays") = assignment.Fridays
                    drNew.Item("Saturdays") = assignment.Saturdays
                    drNew.Item("Sundays") = assignment.Sundays
                    drNew.Item("TVMode") = assignment.TVMode
                    drNew.Item("TVLeft") = assignment.TVLeft
                    drNew.Item("TVTop") = assignment.TVTop
                    drNew.Item("TVWidth") = assignment.TVWidth
                    drNew.Item("TVHeight") = assignment.TVHeight
                    drNew.Item("TVChannel") = assignment.TVChannel
                    drNew.Item("MMSMode") = assignment.MMSMode
                    drNew.Item("MMSLeft") = assignment.MMSLeft
                    drNew.Item("MMSTop") = assignment.MMSTop
                    drNew.Item("MMSWidth") = assignment.MMSWidth
                    drNew.Item("MMSHeight") = assignment.MMSHeight
                    drNew.Item("MMSChannel") = assignment.MMSChannel
                    dtNew.Rows.Add(drNew)

                    ' Update inserts the row before DeleteAssignment runs. If the insert throws,
                    ' the assignment is left in place, and assignments archived earlier in the
                    ' loop stay archived.
                    taNew.Update(dtNew)

                    LogEvent("Assignment " & assignment.DBID & " archived", EventLogEntryType.Information, False, Me)
                    Me.DeleteAssignment(_SystemGuid, assignment)
                End If
            Next
        Catch ex As Exception
            LogEvent("ArchiveMoveData: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' Only the message is carried into the new exception, and the first failure ends the
            ' loop for all remaining assignments.
            Throw New Exception(ex.Message)
        Finally
            ' Each disposal sits in its own Try, so a failure in one does not stop the others.
            Try
                If Not dtNew Is Nothing Then dtNew.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cmdNewCommand Is Nothing Then cmdNewCommand.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not taNew Is Nothing Then taNew.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cbNew Is Nothing Then cbNew.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Returns how many archived rows were deleted, capped at 100. A result of 100 means older rows
    ''' may still remain for a later call.
    ''' </summary>
    Private Function DeleteArchivedDate(ByVal value As Double) As Double
        Dim cmdNewCommand As OleDb.OleDbCommand
        Dim taNew As OleDb.OleDbDataAdapter
        Dim cbNew As OleDb.OleDbCommandBuilder
        Dim dtNew As DataTable
        Dim drRow As DataRow
        Dim DeletedAssignments As Double = 0
        Try
            cmdNewCommand = New OleDb.OleDbCommand()
            cmdNewCommand.CommandType = CommandType.TableDirect
            cmdNewCommand.CommandText = "tblArchivedAssignments"
            cmdNewCommand.Connection = New OleDb.OleDbConnection(_DatabaseConnstr)
            taNew = New OleDb.OleDbDataAdapter(cmdNewCommand)
            cbNew = New OleDb.OleDbCommandBuilder(taNew)
            cbNew.QuotePrefix = "["
            cbNew.QuoteSuffix = "]"
            dtNew = New DataTable
            taNew.Fill(dtNew)

            For Each drRow In dtNew.Rows
                ' Uses the same strict cutoff as ArchiveMoveData, so value 90 removes rows whose
                ' DateTo is more than 90 days before today.
                If drRow.Item("DateTo") < (Today().AddDays(-value)) Then
                    ' Delete only marks a filled row as Deleted and leaves it in Rows, so the For
                    ' Each can continue. The DELETE statements are sent together by Update below.
                    drRow.Delete()
                    DeletedAssignments += 1
                    If DeletedAssignments >= 100 Then Exit For
                End If
            Next
            taNew.Update(dtNew)

            Return DeletedAssignments
        Catch ex As Exception
            LogEvent("DeleteArchivedDate: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not dtNew Is Nothing Then dtNew.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cmdNewCommand Is Nothing Then cmdNewCommand.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not taNew Is Nothing Then taNew.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cbNew Is Nothing Then cbNew.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Sweeps cutoffs from value+100 days ago up to value+1 days ago. With value 30, a runs from
    ''' -130 to -31, which gives 100 days of 24 inner passes, or 2400 DELETE statements.
    ''' </summary>
    Private Sub DeleteUsageDate(ByVal value As Double)
        Dim strDate As String = ""
        Dim cn As New OleDb.OleDbConnection(_UsageConnstr)
        Dim lngRows As Double
        Dim dtmDay As DateTime
        Dim cmd As OleDb.OleDbCommand
        Try
            cn.Open()
            LogEvent("Deleting usage information", EventLogEntryType.Information, False, Me)
            ' The Double bounds are converted to Integer for the loop counter.
            For a As Integer = -value - 100 To -value - 1
                'loop through all hours for daycount a
                For b As Integer = 0 To 23
                    'make sure we get the day, loose the hours
                    dtmDay = Date.Today
                    'get the day to check
                    dtmDay = dtmDay.AddDays(a)
                    'add the hours
                    dtmDay = dtmDay.AddHours(b)
                    ' The cutoff literal is built as month/day/year between # delimiters, the
                    ' order Jet SQL reads date literals in.
                    strDate = Format(dtmDay.Month & "/" & dtmDay.Day & "/" & dtmDay.Year, "")
                    ' Each statement deletes usage rows whose Stop is earlier than the cutoff.
                    ' Because the cutoffs move from oldest to newest, each pass removes at most a
                    ' slice newer than the previous one.
                    cmd = New OleDb.OleDbCommand("DELETE FROM TblUsage WHERE TblUsage.Stop < #" & strDate & "#", cn)
                    lngRows = cmd.ExecuteNonQuery
                    ' The pause is 0.5 s after a pass that deleted nothing and 10 s after one that
                    ' deleted rows, so a full sweep with deletions on every pass can take about
                    ' 2400 × 10 s.
                    If lngRows = 0 Then
                        Thread.Sleep(500)
                    Else
                        Thread.Sleep(10000)
                    End If
                Next
            Next
            ' On success the connection is closed here; on error the Finally block disposes it.
            ' Exit Sub still runs the Finally block.
            cn.Close()
            LogEvent("Deleting usage done", EventLogEntryType.Information, False, Me)
            Exit Sub
        Catch ex As Exception
            LogEvent("DeleteUsageDate: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cn Is Nothing Then cn.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Sub

#End Region

#Region "Server.Private - Database"
    ''' <summary>
    ''' Returns True only after the compacted file has replaced DbName. Any failure is logged and
    ''' leaves the default False.
    ''' </summary>
    Private Function CompactDB(ByVal DbName As String) As Boolean
        Dim objJRO As Object
        Dim strOldDB As String
        Dim strBackupDB As String
        Dim strNewConnString As String
        Dim strOldConnString As String
        Dim tblVersion As DataTable

        Try
            objJRO = CreateObject("JRO.JetEngine")
            strOldConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DbName & ";"
            ' The compacted copy and the backup are written in the same directory as DbName, with
            ' compacted_ and backup_ added in front of the file name.
            strOldDB = Path.GetDirectoryName(DbName) & "\" & "compacted_" & Path.GetFileName(DbName)
            strBackupDB = Path.GetDirectoryName(DbName) & "\" & "backup_" & Path.GetFileName(DbName)
            strNewConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strOldDB & ";Jet OLEDB:Engine Type=5;"
            Try
                ' Reading mSysObjects checks that the database opens before any file is deleted or
                ' replaced.
                tblVersion = Database.GetDataText(strOldConnString, "mSysObjects", "Select * from mSysObjects")
            Catch ex As Exception
                Throw New Exception("Failed to open database " & DbName & ": " & ex.Message)
            End Try
            ' JRO CompactDatabase fails when its destination already exists, so any leftover
            ' compacted_ file from an earlier run is removed first.
            If File.Exists(strOldDB) Then File.Delete(strOldDB)
            objJRO.CompactDatabase(strOldConnString, strNewConnString)
            Try
                ' The backup is a copy of the compacted file, not of the original, and a failure
                ' here is ignored.
                If File.Exists(strBackupDB) Then File.Delete(strBackupDB)
                File.Copy(strOldDB, strBackupDB)
            Catch ex As Exception
            End Try
            ' If the copy below fails after this delete, the original is gone, and the data
            ' survives only in the compacted_ file and, if it was made, in the backup.
            File.Delete(DbName)
            File.Copy(strOldDB, DbName)
            File.Delete(strOldDB)
            objJRO = Nothing

            CompactDB = True
            LogEvent("Database " & DbName & " compacted automatically.", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("Failed to compact database " & DbName & ". " & ex.Message, EventLogEntryType.Error, False, Me)
        End Try
    End Function



    ''' <summary>
    ''' Reads one setting per drive letter from C to Z and keys each non-empty value by its letter.
    ''' MappedDrives is replaced only when the whole loop finishes; on any error the previous
    ''' collection stays and nothing is logged.
    ''' </summary>
    Private Sub LoadMappedDrives()
        Dim objMaps As Collection
        Dim strMap As String
        Dim intChar As Integer
        Try
            objMaps = New Collection
            For intChar = Asc("C") To Asc("Z")
                strMap = GetSetting(_SystemGuid, "Mapped Network Drive " & Chr(intChar).ToString)
                ' Each letter is read once, so the letter keys passed to Add cannot repeat.
                If Not IsDBNull(strMap) AndAlso strMap <> "" Then
                    objMaps.Add(strMap, Chr(intChar), Nothing, Nothing)
                End If
            Next
            MappedDrives = objMaps
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
