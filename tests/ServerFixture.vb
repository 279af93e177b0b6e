Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' One server for all tests, published in this process as the program's Main publishes it, and a
''' client proxy to it over TCP on 127.0.0.1.
''' </summary>
Public Class ServerFixture
    Public ReadOnly Port As Integer
    Public ReadOnly Client As IServer

    Public Sub New()
        Port = FreePort()
        modMain.Publish(Port)
        Client = CType(Activator.GetObject(GetType(IServer), "tcp://127.0.0.1:" & Port & "/" & modMain.ccServerUri), IServer)
    End Sub

    Public Shared ReadOnly Property ProgramFolder As String
        Get
            Return Path.GetDirectoryName(GetType(Server).Assembly.Location)
        End Get
    End Property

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
