Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

''' <summary>
''' One server for all tests, on fresh databases made from stubs/*.sql, published in this process
''' as the program's Main publishes it, and a client proxy to it over TCP on 127.0.0.1.
''' </summary>
Public Class ServerFixture
    Public ReadOnly Port As Integer
    Public ReadOnly Srv As Server
    Public ReadOnly Client As IServer

    Public Sub New()
        For Each name As String In {"database", "usage"}
            Dim file As String = Path.Combine(ProgramFolder, name & ".mdb")
            If IO.File.Exists(file) Then IO.File.Delete(file)
            Exec(file, IO.File.ReadAllText(Path.Combine(ProgramFolder, name & ".sql")))
        Next
        Port = FreePort()
        Srv = modMain.Publish(Port)
        Client = CType(Activator.GetObject(GetType(IServer), "tcp://127.0.0.1:" & Port & "/" & modMain.ccServerUri), IServer)
    End Sub

    Public Shared ReadOnly Property ProgramFolder As String
        Get
            Return Path.GetDirectoryName(GetType(Server).Assembly.Location)
        End Get
    End Property

    Public Shared ReadOnly Property SystemDatabase As String
        Get
            Return Path.Combine(ProgramFolder, "database.mdb")
        End Get
    End Property

    Public Shared Sub Exec(ByVal file As String, ByVal sql As String)
        Using conn As New SqliteConnection("Data Source=" & file), cmd As New SqliteCommand(sql, conn)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function Query(ByVal file As String, ByVal sql As String) As DataTable
        Using conn As New SqliteConnection("Data Source=" & file), cmd As New SqliteCommand(sql, conn)
            conn.Open()
            Dim table As New DataTable
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    ''' <summary>
    ''' A console connection with the stored (empty) authentication string: active when it hands
    ''' in a callback, passive otherwise.
    ''' </summary>
    Public Function ConnectConsole(Optional ByVal callback As ConsoleCallback = Nothing) As Guid
        Return Client.Connect("site", "console", callback IsNot Nothing, CType(callback, ISchedulerApplication), "", Nothing)
    End Function

    ''' <summary>
    ''' Adds a player as a console does and returns it as Players lists it, with its DBID.
    ''' </summary>
    Public Function AddPlayer(ByVal console As Guid, ByVal name As String) As Server.Player
        Dim p As New Server.Player
        p.Name = name
        Client.AddPlayer(console, p)
        Return FindPlayer(console, name)
    End Function

    Public Function FindPlayer(ByVal console As Guid, ByVal name As String) As Server.Player
        For Each p As Server.Player In Client.Players(console)
            If p.Name = name Then Return p
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A private field of the server, as its timers and caches are reached from a test.
    ''' </summary>
    Public Function Field(Of T)(ByVal name As String) As T
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim member As Reflection.PropertyInfo = GetType(Server).GetProperty(name, flags)
        If member IsNot Nothing Then Return CType(member.GetValue(Srv), T)
        Return CType(GetType(Server).GetField(name, flags).GetValue(Srv), T)
    End Function

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim p As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return p
    End Function
End Class

<CollectionDefinition("Server")>
Public Class ServerCollection
    Implements ICollectionFixture(Of ServerFixture)
End Class
