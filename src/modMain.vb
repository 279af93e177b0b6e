Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Lifetime
Imports System.Runtime.Serialization.Formatters
Imports System.Threading

''' <summary>
''' The program's start: publishes one Server over a TCP remoting channel and keeps running.
''' </summary>
Public Module modMain

    ''' <summary>
    ''' Clients reach the server at tcp://host:Port/ccServerUri.
    ''' </summary>
    Public Const ccServerUri As String = "Server"

    Public Sub Main()
        ' The port is the "Port" entry of the program's config file (App.config).
        Publish(CInt(GetConfigFileSetting(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, "Port")))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Registers the TCP channel on Port and marshals one Server with an infinite lease. The
    ''' server formatter accepts every type, because clients hand in callback objects.
    ''' </summary>
    Public Function Publish(ByVal Port As Integer) As Server
        Dim serverprovider As New BinaryServerFormatterSinkProvider
        serverprovider.TypeFilterLevel = TypeFilterLevel.Full
        Dim properties As New Hashtable
        properties("port") = Port
        ChannelServices.RegisterChannel(New TcpChannel(properties, New BinaryClientFormatterSinkProvider, serverprovider), False)
        ' A lease time of zero is an infinite lease; where the runtime lets such a lease run out
        ' anyway (Mono), the sponsor renews it each time.
        LifetimeServices.LeaseTime = TimeSpan.Zero
        Dim srv As New Server
        RemotingServices.Marshal(srv, ccServerUri, GetType(IServer))
        Call New ClientSponsor().Register(srv)
        LogDebug("Server listening on tcp port " & Port)
        Return srv
    End Function

End Module
