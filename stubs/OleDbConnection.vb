' Stand-in for the Jet OLE DB provider's connection (System.Data.OleDb.OleDbConnection), which Mono
' does not have. It opens the file named by "Data Source=" as an SQLite database through
' Mono.Data.Sqlite; the program's .mdb files are SQLite files here (see stubs/database.sql).
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Private _ConnectionString As String
        Friend Inner As SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            _ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                If Inner Is Nothing Then Return ConnectionState.Closed
                Return Inner.State
            End Get
        End Property

        ''' <summary>
        ''' Opens the database file; as with Jet, a missing file is an error and is not created.
        ''' </summary>
        Public Sub Open()
            If State = ConnectionState.Open Then Throw New InvalidOperationException("The connection is already open.")
            Dim file As String = Nothing
            For Each part As String In (_ConnectionString & "").Split(";"c)
                Dim pair() As String = part.Split(New Char() {"="c}, 2)
                If pair.Length = 2 AndAlso pair(0).Trim.Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then file = pair(1).Trim
            Next
            If file Is Nothing Then Throw New InvalidOperationException("The connection string names no Data Source.")
            ' The program writes paths with backslashes, which the native library does not map.
            file = file.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If Not IO.File.Exists(file) Then Throw New IO.FileNotFoundException("Could not find file '" & file & "'.")
            Inner = New SqliteConnection("Data Source=" & file & ";Version=3;FailIfMissing=True")
            Inner.Open()
            Using pragma As New SqliteCommand("PRAGMA busy_timeout = 10000", Inner)
                pragma.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            If Inner IsNot Nothing Then
                Inner.Dispose()
                Inner = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
