' Stand-in for the Jet OLE DB provider's command and parameters (System.Data.OleDb.OleDbCommand,
' OleDbParameter, OleDbParameterCollection, OleDbType). The SQL goes to SQLite after the Jet forms
' the program uses are turned into SQLite's: #m/d/yyyy# and #hh:mm:ss# date literals, and
' parameters bound by position whether written ? or @name, and the DDL types of the upgrade steps
' (string(n), memo, long, yesno, int identity). Values are stored as Jet keeps them:
' True as -1, and a time of day on 12/30/1899.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Double]
        [Date]
        VarChar
    End Enum

    Public Class OleDbParameter
        Public ParameterName As String
        Public Value As Object
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly _items As New List(Of OleDbParameter)

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Dim p As New OleDbParameter
            p.ParameterName = parameterName
            p.Value = value
            _items.Add(p)
            Return p
        End Function

        Public Function Add(ByVal parameterName As String, ByVal type As OleDbType, ByVal size As Integer, ByVal sourceColumn As String) As OleDbParameter
            Return AddWithValue(parameterName, Nothing)
        End Function

        Public Sub Clear()
            _items.Clear()
        End Sub

        Default Public ReadOnly Property Item(ByVal parameterName As String) As OleDbParameter
            Get
                Return _items.Find(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Friend ReadOnly Property Items As List(Of OleDbParameter)
            Get
                Return _items
            End Get
        End Property
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property CommandType As CommandType = Global.System.Data.CommandType.Text
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            Me.CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Using inner As SqliteCommand = CreateInner()
                Return inner.ExecuteNonQuery()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>
        ''' The SQLite command for this command, on the open inner connection.
        ''' </summary>
        Friend Function CreateInner() As SqliteCommand
            If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then Throw New InvalidOperationException("The command needs an open connection.")
            Dim sql As String = CommandText
            If CommandType = Global.System.Data.CommandType.TableDirect Then sql = "SELECT * FROM [" & CommandText & "]"
            Dim placeholders As Integer
            Dim inner As New SqliteCommand(Translate(sql, placeholders), Connection.Inner)
            For i As Integer = 0 To placeholders - 1
                If i >= Parameters.Items.Count Then Throw New InvalidOperationException("No value given for one or more required parameters.")
                inner.Parameters.Add(New SqliteParameter With {.Value = ToStored(Parameters.Items(i).Value)})
            Next
            Return inner
        End Function

        ''' <summary>
        ''' Rewrites Jet's date literals and parameter marks outside quoted text; counts the marks.
        ''' </summary>
        Friend Shared Function Translate(ByVal sql As String, ByRef placeholders As Integer) As String
            Dim out As New StringBuilder
            placeholders = 0
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                If c = "'"c Then
                    Dim close As Integer = sql.IndexOf("'"c, i + 1)
                    While close >= 0 AndAlso close + 1 < sql.Length AndAlso sql(close + 1) = "'"c
                        close = sql.IndexOf("'"c, close + 2)
                    End While
                    If close < 0 Then close = sql.Length - 1
                    out.Append(sql, i, close - i + 1)
                    i = close + 1
                ElseIf c = "#"c Then
                    Dim close As Integer = sql.IndexOf("#"c, i + 1)
                    Dim literal As String = sql.Substring(i + 1, close - i - 1)
                    out.Append("'" & ToStored(ParseJetDate(literal)) & "'")
                    i = close + 1
                ElseIf c = "?"c OrElse (c = "@"c AndAlso i + 1 < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i + 1)) OrElse sql(i + 1) = "_"c)) Then
                    out.Append("?"c)
                    placeholders += 1
                    i += 1
                    If c = "@"c Then
                        While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c)
                            i += 1
                        End While
                    End If
                Else
                    out.Append(c)
                    i += 1
                End If
            End While
            Dim result As String = out.ToString
            ' Jet's DDL types in the upgrade steps; text columns compare without regard to case.
            If Regex.IsMatch(result, "^\s*(ALTER|CREATE)\s", RegexOptions.IgnoreCase) Then
                result = Regex.Replace(result, "\b(string\s*\(\s*\d+\s*\)|memo\b)", "TEXT COLLATE NOCASE", RegexOptions.IgnoreCase)
                result = Regex.Replace(result, "\b(int\s+identity|long)\b", "INTEGER", RegexOptions.IgnoreCase)
                result = Regex.Replace(result, "\byesno\b", "BOOLEAN", RegexOptions.IgnoreCase)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Jet reads a #...# literal as month/day/year, a time, or both; a time alone lies on
        ''' 12/30/1899.
        ''' </summary>
        Private Shared Function ParseJetDate(ByVal literal As String) As Date
            Dim formats() As String = {"M/d/yyyy", "M/d/yyyy H:m:s", "H:m:s", "H:m"}
            Return Date.ParseExact(literal.Trim, formats, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault)
        End Function

        ''' <summary>
        ''' A value as it is kept in the database: True as -1, False as 0, and a date as sortable
        ''' text. A date on the first day of year 1 is a time of day, kept on 12/30/1899 as Jet does.
        ''' </summary>
        Friend Shared Function ToStored(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is Boolean Then Return If(CBool(value), -1L, 0L)
            If TypeOf value Is Date Then
                Dim d As Date = CDate(value)
                If d.Date = Date.MinValue Then d = New Date(1899, 12, 30).Add(d.TimeOfDay)
                Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            End If
            Return value
        End Function
    End Class

End Namespace
