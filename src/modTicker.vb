' Produces ticker text. OneLineText flattens line breaks into spaces, and GetFixedTickerText
' replaces ={VAR NOW format} markers with the current time. GetDatabaseTickerText joins one column
' of every row of an OLE DB table. The functions share no state and need no call order; the
' fixed-text one returns its input on any error, while the database one throws an exception naming
' the ticker.
Imports System.Data.OleDb


Module modTicker
    ''' <summary>
    ''' Replaces CRLF before LF and CR so that a Windows line break becomes one space, not two: "a"
    ''' CRLF "b" gives "a b". Nothing comes back as Nothing.
    ''' </summary>
    Public Function OneLineText(ByVal s As String) As String
        On Error Resume Next
        If s IsNot Nothing Then
            s = s.Replace(vbCrLf, " ")
            s = s.Replace(vbLf, " ")
            s = s.Replace(vbCr, " ")
        End If
        Return s
    End Function

    ''' <summary>
    ''' Example: "Time ={VAR NOW HH:mm}" splits into "Time " and "{VAR NOW HH:mm}". The second piece
    ''' becomes Now formatted as HH:mm, such as 14:05, giving "Time 14:05". Any error, including a
    ''' Nothing input or a rejected format, returns the input unchanged.
    ''' </summary>
    Public Function GetFixedTickerText(ByVal s As String) As String
        Try
            If s.Contains("={VAR ") Then
                Dim output As String
                Dim DynamicVariables() As String

                ' Splitting on "=" consumes the marker. The pieces are joined back with no
                ' separator, so the loop puts back each "=" that starts no variable.
                DynamicVariables = s.Split("=")
                For i As Double = DynamicVariables.GetLowerBound(0) To DynamicVariables.GetUpperBound(0)
                    If DynamicVariables(i).StartsWith("{VAR ") Then
                        ' find end of variable
                        Dim index As Double = InStr(DynamicVariables(i), "}")
                        If index >= 0 Then
                            Dim tickervariable As String = DynamicVariables(i).Substring(0, index)
                            Dim tickervariablesplit() As String = tickervariable.Split(" ")
                            ' Rejoins all tokens after the second, because the format may itself
                            ' hold spaces: "{VAR NOW dd MMM}" gives a format of "dd MMM}".
                            For j As Double = tickervariablesplit.GetLowerBound(0) + 3 To tickervariablesplit.GetUpperBound(0)
                                tickervariablesplit(2) = tickervariablesplit(2) & " " & tickervariablesplit(j)
                            Next
                            If tickervariablesplit(0) = "{VAR" AndAlso tickervariablesplit(1) = "NOW" Then
                                tickervariablesplit(2) = tickervariablesplit(2).Substring(0, tickervariablesplit(2).Length - 1)
                                Dim datestring As String = Now.ToString(tickervariablesplit(2))
                                DynamicVariables(i) = DynamicVariables(i).Replace(tickervariable, datestring)
                            End If
                        End If
                    ElseIf i > DynamicVariables.GetLowerBound(0) Then
                        DynamicVariables(i) = "=" & DynamicVariables(i)
                    End If
                Next
                For j As Double = DynamicVariables.GetLowerBound(0) To DynamicVariables.GetUpperBound(0)
                    output = output & DynamicVariables(j)
                Next

                Return output
            End If
            Return s
        Catch ex As Exception
            Return s
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the connection string, table name or field name is Nothing or empty, since
    ''' concatenating "" turns Nothing into an empty string. Otherwise it reads the whole table
    ''' named by dataobject through a TableDirect command.
    ''' </summary>
    Public Function GetDatabaseTickerText(ByVal Name As String, ByVal database As String, ByVal dataobject As String, ByVal datafield As String, ByVal recordseparator As String)
        Dim adapter As OleDbDataAdapter = Nothing
        Dim command As OleDbCommand = Nothing
        Dim dbconnection As OleDbConnection = Nothing
        Dim tickertext As Object
        Dim dt As New DataTable
        Try
            If String.Concat(database, "") = "" Then Return ""
            If String.Concat(dataobject, "") = "" Then Return ""
            If String.Concat(datafield, "") = "" Then Return ""

            tickertext = ""
            dbconnection = New OleDbConnection(database)
            dbconnection.Open()

            command = New OleDbCommand
            command.CommandType = CommandType.TableDirect
            command.CommandText = dataobject
            command.Connection = dbconnection
            adapter = New OleDbDataAdapter(command)
            adapter.Fill(dt)
            dt.TableName = dataobject
            dbconnection.Close()

            ' Rows "A", "B", "C" with separator " | " give "A | B | C". While the text so far is
            ' still empty, no separator is added, so empty leading values leave none behind.
            For Each row As DataRow In dt.Rows
                If tickertext = "" Then
                    tickertext = row(datafield) & ""
                Else
                    tickertext = tickertext & recordseparator & row(datafield) & ""
                End If
            Next

            Return tickertext
        Catch ex As Exception
            Throw New Exception("Problem while reading text of ticker " & Name & ". " & ex.Message)
        Finally
            ' Each cleanup step has its own Try so a failing Dispose does not skip the rest; the
            ' connection is also closed here if an error left it open.
            Try
                If dt IsNot Nothing Then dt.Dispose()
            Catch ex As Exception
            End Try
            Try
                If command IsNot Nothing Then command.Dispose()
            Catch ex As Exception
            End Try
            Try
                If adapter IsNot Nothing Then adapter.Dispose()
            Catch ex As Exception
            End Try
            Try
                If dbconnection IsNot Nothing Then
                    If dbconnection.State = ConnectionState.Open Then dbconnection.Close()
                    dbconnection.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Function



End Module
