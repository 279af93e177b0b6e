Imports System.IO
Imports System.Xml.Linq

<Collection("Server")>
Public Class StartTests
    Private ReadOnly _fx As ServerFixture

    Public Sub New(fx As ServerFixture)
        _fx = fx
    End Sub

    ''' <summary>
    ''' The program, started as its own process from a copy of its folder, listens on the port of
    ''' its config file and answers SystemTime with the current UTC time.
    ''' </summary>
    <Fact>
    Public Sub ProgramListensOnConfiguredPortAndGivesSystemTime()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "server-start-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        For Each f As String In {"ValneRioIPoint.exe", "ValneRioIPoint.exe.config", "Mono.Data.Sqlite.dll", "site.xml", "database.mdb", "usage.mdb"}
            File.Copy(Path.Combine(ServerFixture.ProgramFolder, f), Path.Combine(folder, f))
        Next
        Dim config As String = Path.Combine(folder, "ValneRioIPoint.exe.config")
        Dim port As String = XDocument.Load(config).Descendants("add").First(Function(e) e.@key = "Port").@value
        Dim info As New ProcessStartInfo("mono", "ValneRioIPoint.exe")
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim program As Process = Process.Start(info)
        Try
            For attempt As Integer = 1 To 60
                Try
                    Call New Net.Sockets.TcpClient("127.0.0.1", CInt(port)).Close()
                    Exit For
                Catch ex As Exception
                    Threading.Thread.Sleep(500)
                End Try
            Next
            ' The first call comes after the runtime's first look at leases, so an ended lease shows.
            Threading.Thread.Sleep(12000)
            Dim server As IServer = CType(Activator.GetObject(GetType(IServer), "tcp://127.0.0.1:" & port & "/" & modMain.ccServerUri), IServer)
            Dim answer As Date = server.SystemTime()
            Assert.Equal(DateTimeKind.Utc, answer.Kind)
            Assert.InRange((Date.UtcNow - answer).TotalSeconds, 0, 5)
        Finally
            program.Kill()
            program.WaitForExit()
        End Try
    End Sub
End Class
