' Database
' Database connection and general routines are implemented.
Module Database

    ' Function for viewing table from database
    Public Function GetDataTableDirect(ByVal connectionstring As String, ByVal tablename As String) As DataTable
        ' Opens the connection, fills a new DataTable from a TableDirect command so that tablename
        ' is read as a table name rather than SQL, and names the result after that table.
        Dim conn As New OleDb.OleDbConnection(connectionstring)
        Dim adapter As OleDb.OleDbDataAdapter
        Dim command As OleDb.OleDbCommand
        Dim table As DataTable

        Try
            conn.Open()
            table = New DataTable
            command = New OleDb.OleDbCommand()
            command.CommandType = CommandType.TableDirect
            command.CommandText = tablename
            command.Connection = conn
            adapter = New OleDb.OleDbDataAdapter(command)
            ' Fill runs on the connection opened above. The explicit Close follows, so the Finally
            ' block usually finds the connection already closed.
            adapter.Fill(table)
            table.TableName = tablename
            conn.Close()
            Return table
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception that carries only the original message,
            ' and the Finally block still runs its cleanup as it propagates.
            Throw New Exception(ex.Message)
        Finally
            ' Each release sits in its own Try, so a failing Dispose cannot skip the remaining
            ' releases or replace the exception or result already in flight.
            Try
                If table IsNot Nothing Then
                    table.Dispose()
                End If
            Catch
            End Try
            Try
                If adapter IsNot Nothing Then
                    adapter.Dispose()
                End If
            Catch
            End Try
            Try
                If conn IsNot Nothing Then
                    ' The connection is still open here only when an exception interrupted the
                    ' steps before the explicit Close.
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                End If
            Catch
            End Try
        End Try
    End Function

    ' Function for executing SQL-query from database
    Public Function GetDataText(ByVal connectionstring As String, ByVal tablename As String, ByVal text As String) As DataTable
        ' Follows the same flow as GetDataTableDirect, except that text runs unchanged as an SQL
        ' statement and tablename only names the returned table. Literals built into text depend
        ' on the caller's quoting, as QuoteSafe does.
        Dim conn As New OleDb.OleDbConnection(connectionstring)
        Dim adapter As OleDb.OleDbDataAdapter
        Dim command As OleDb.OleDbCommand
        Dim table As DataTable

        Try
            conn.Open()
            table = New DataTable
            command = New OleDb.OleDbCommand()
            command.CommandType = CommandType.Text
            command.CommandText = text
            command.Connection = conn
            adapter = New OleDb.OleDbDataAdapter(command)
            adapter.Fill(table)
            table.TableName = tablename
            conn.Close()
            Return table
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            Try
                If table IsNot Nothing Then
                    table.Dispose()
                End If
            Catch
            End Try
            Try
                If adapter IsNot Nothing Then
                    adapter.Dispose()
                End If
            Catch
            End Try
            Try
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                End If
            Catch
            End Try
        End Try
    End Function
End Module

Module modFunctions

    ''' <summary>
    ''' Both LogEvent overloads share this object, and setting it to Nothing turns off the
    ''' notification channel without affecting the others.
    ''' </summary>
    Public _notify As New Notifications
    ''' <summary>
    ''' Relay an event message to the system EventLog and the (slow, old and useless) debug logger
    ''' </summary>
    Public Sub LogEvent(ByVal msg As String, ByVal EventType As System.Diagnostics.EventLogEntryType, ByVal LogAsMail As Boolean, ByVal Parent As Server)

        ' The channels run in a fixed order: notification, event log, debug file, then mail. Each
        ' has its own Try, so one failing channel never stops the rest and LogEvent itself never
        ' throws.
        Try
            If Not _notify Is Nothing Then
                _notify.LogServerMessage(Nothing, EventType, msg)
            End If
        Catch ex As Exception

        End Try
        Try
            'Log to server eventlog
            WriteToEventLog(msg, ccProgramName, EventType, ccEventLogName)
        Catch ex As Exception

        End Try
        Try
            'Log to file
            LogDebug(msg)
        Catch ex As Exception

        End Try

        Try
            ' A mail is queued only when it is asked for and a Server is given, and it is
            ' attributed to _SystemGuid.
            If LogAsMail AndAlso Not Parent Is Nothing Then
                'Show Message to User ?
                Parent.AddMail(_SystemGuid, msg)
            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Works like the overload above, but LogAsEventLog lets a caller skip the Windows event log
    ''' while still logging to the other channels.
    ''' </summary>
    Public Sub LogEvent(ByVal msg As String, ByVal EventType As System.Diagnostics.EventLogEntryType, ByVal LogAsEventLog As Boolean, ByVal LogAsMail As Boolean, ByVal Parent As Server)
        Try
            If Not _notify Is Nothing Then
                _notify.LogServerMessage(Nothing, EventType, msg)
            End If
        Catch ex As Exception

        End Try
        Try
            'Log to server eventlog
            If LogAsEventLog Then
                WriteToEventLog(msg, ccProgramName, EventType, ccEventLogName)
            End If
        Catch ex As Exception

        End Try
        Try
            'Log to file
            LogDebug(msg)
        Catch ex As Exception

        End Try

        Try
            If LogAsMail AndAlso Not Parent Is Nothing Then
                'Show Message to User ?
                Parent.AddMail(_SystemGuid, msg)
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Keys are single drive letters. Each value is the real root path without a trailing
    ''' backslash, because MappedName appends one.
    ''' </summary>
    Public MappedDrives As New Collection
    ''' <summary>
    ''' Replaces a mapped drive name with the real drive name
    ''' </summary>
    Public Function MappedName(ByVal FolderOrFileName As String) As String


        If FolderOrFileName.Length > 0 Then
            ' Only paths that start with a letter, a colon and a backslash qualify. For example,
            ' with MappedDrives("X") = \\srv\share, X:\data\a.txt becomes \\srv\share\data\a.txt,
            ' while relative or unmapped paths come back unchanged.
            If FolderOrFileName.Length > 2 AndAlso FolderOrFileName.Substring(1, 2) = ":\" Then

                Dim drivechar As String = FolderOrFileName.Substring(0, 1)

                If MappedDrives.Contains(drivechar) Then
                    Return FolderOrFileName.Replace(FolderOrFileName.Substring(0, 3), MappedDrives(drivechar) & "\")

                End If
            End If
            Return FolderOrFileName


        End If
        ' An empty input yields an empty string.
        Return ""
    End Function

    ''' <summary>
    ''' Quotes a string to be used in SQL queries
    ''' </summary>
    Public Function QuoteSafe(ByVal s As String) As String
        Try
            ' Each single quote is doubled so the value can sit inside an SQL string literal, so
            ' it's becomes it''s.
            s = Replace(s, "'", "''")

            Return s
        Catch ex As Exception
            'Ignore

        End Try


    End Function

End Module
