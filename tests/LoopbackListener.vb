Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A TCP listener on 127.0.0.1 with a free port, serving one session on a background thread.
''' </summary>
Public MustInherit Class LoopbackListener
    Protected ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        Listener.Start()
        Dim t As New Threading.Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Protected MustOverride Sub Serve()
End Class
