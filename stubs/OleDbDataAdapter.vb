' Stand-in for the Jet OLE DB provider's data adapter and command builder
' (System.Data.OleDb.OleDbDataAdapter, OleDbCommandBuilder). Fill reads through SQLite and, as Jet
' does, names two result columns of one name Table.Column. With a command builder, Update writes
' the table's changed rows back: INSERT leaves the AutoNumber key out, and UPDATE and DELETE find
' the row again by its key.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter
        Implements IDisposable

        Public Property SelectCommand As OleDbCommand
        Friend Builder As OleDbCommandBuilder

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Dim conn As OleDbConnection = SelectCommand.Connection
            Dim opened As Boolean = conn.State <> ConnectionState.Open
            If opened Then conn.Open()
            Try
                Using inner As SqliteCommand = SelectCommand.CreateInner(), reader As SqliteDataReader = inner.ExecuteReader()
                    If dataTable.Columns.Count = 0 Then
                        Dim schema As DataTable = reader.GetSchemaTable()
                        Dim names As New List(Of String)
                        For i As Integer = 0 To reader.FieldCount - 1
                            names.Add(reader.GetName(i))
                        Next
                        For i As Integer = 0 To reader.FieldCount - 1
                            Dim name As String = names(i)
                            If names.FindAll(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase)).Count > 1 Then
                                name = schema.Rows(i)("BaseTableName") & "." & name
                            End If
                            dataTable.Columns.Add(name, reader.GetFieldType(i))
                        Next
                    End If
                    Dim count As Integer = 0
                    dataTable.BeginLoadData()
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        ' Values go into the table's columns by position, so a table that already
                        ' has columns in another order gets its values mixed up; the public
                        ' adapter matches result columns to table columns by name and adds any
                        ' that are missing.
                        dataTable.LoadDataRow(values, True)
                        count += 1
                    End While
                    dataTable.EndLoadData()
                    Return count
                End Using
            Finally
                If opened Then conn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Sends the added, changed and deleted rows of dataTable to the table the select reads.
        ''' </summary>
        Public Function Update(ByVal dataTable As DataTable) As Integer
            ' This throws whenever no command builder is attached, even when no row has changed;
            ' the public adapter throws only when it reaches a changed row that has no command.
            If Builder Is Nothing Then Throw New InvalidOperationException("Update requires a command builder.")
            Dim tablename As String = SelectCommand.CommandText
            If SelectCommand.CommandType <> CommandType.TableDirect Then tablename = Regex.Match(SelectCommand.CommandText, "\bFROM\s+\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            Dim conn As OleDbConnection = SelectCommand.Connection
            Dim opened As Boolean = conn.State <> ConnectionState.Open
            If opened Then conn.Open()
            Try
                ' The table's own columns, its key, and whether that key is an AutoNumber.
                Dim columns As New List(Of String)
                Dim key As String = Nothing
                Dim autonumber As Boolean = False
                Using info As New SqliteCommand("PRAGMA table_info([" & tablename & "])", conn.Inner), reader As SqliteDataReader = info.ExecuteReader()
                    While reader.Read()
                        columns.Add(reader("name").ToString)
                        If CLng(reader("pk")) = 1 Then
                            key = reader("name").ToString
                            autonumber = reader("type").ToString.ToUpperInvariant = "INTEGER"
                        End If
                    End While
                End Using
                Dim q = Function(c As String) Builder.QuotePrefix & c & Builder.QuoteSuffix
                Dim count As Integer = 0
                For Each row As DataRow In dataTable.Rows
                    Dim sql As New StringBuilder
                    Dim values As New List(Of Object)
                    Select Case row.RowState
                        Case DataRowState.Added
                            Dim names As New List(Of String)
                            For Each c As String In columns
                                If dataTable.Columns.Contains(c) AndAlso Not (autonumber AndAlso c = key) Then
                                    names.Add(q(c))
                                    values.Add(row(c))
                                End If
                            Next
                            sql.Append("INSERT INTO " & q(tablename) & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.ConvertAll(Function(n) "?")) & ")")
                        Case DataRowState.Modified
                            Dim sets As New List(Of String)
                            For Each c As String In columns
                                If dataTable.Columns.Contains(c) Then
                                    sets.Add(q(c) & " = ?")
                                    values.Add(row(c))
                                End If
                            Next
                            ' The row is found again by its key alone, and an update that touches
                            ' no row simply adds zero to the count. By default the public command
                            ' builder also compares the other original values, and the public
                            ' adapter throws DBConcurrencyException when no row is affected.
                            sql.Append("UPDATE " & q(tablename) & " SET " & String.Join(", ", sets) & " WHERE " & q(KeyOf(key)) & " = ?")
                            values.Add(row(key, DataRowVersion.Original))
                        Case DataRowState.Deleted
                            sql.Append("DELETE FROM " & q(tablename) & " WHERE " & q(KeyOf(key)) & " = ?")
                            values.Add(row(key, DataRowVersion.Original))
                        Case Else
                            Continue For
                    End Select
                    Using write As New SqliteCommand(sql.ToString, conn.Inner)
                        For Each v As Object In values
                            write.Parameters.Add(New SqliteParameter With {.Value = OleDbCommand.ToStored(v)})
                        Next
                        count += write.ExecuteNonQuery()
                    End Using
                Next
                dataTable.AcceptChanges()
                Return count
            Finally
                If opened Then conn.Close()
            End Try
        End Function

        Private Shared Function KeyOf(ByVal name As String) As String
            If name Is Nothing Then Throw New InvalidOperationException("Dynamic SQL generation is not supported against a SelectCommand that does not return any key column information.")
            Return name
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbCommandBuilder
        Implements IDisposable

        Public Property QuotePrefix As String = "["
        Public Property QuoteSuffix As String = "]"

        Public Sub New()
        End Sub

        Public Sub New(ByVal adapter As OleDbDataAdapter)
            adapter.Builder = Me
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
