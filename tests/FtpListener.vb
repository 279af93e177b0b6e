Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' A small FTP server on 127.0.0.1 for the tests: it takes one session in passive mode and keeps
''' the files stored to it (STOR) by their path.
''' </summary>
Public Class FtpListener
    Inherits LoopbackListener
    ''' <summary>
    ''' Holds uploaded files keyed by the STOR argument. It is a concurrent dictionary because the
    ''' serving thread fills it while the test thread reads it.
    ''' </summary>
    Public ReadOnly Files As New Concurrent.ConcurrentDictionary(Of String, Byte())

    ''' <summary>
    ''' Serves one control connection and answers each command line until QUIT arrives or the client
    ''' closes the stream.
    ''' </summary>
    Protected Overrides Sub Serve()
        Using client As TcpClient = Listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            ' FTP replies end in CRLF. AutoFlush sends each reply at once, so the client never
            ' waits on buffered text.
            Dim writer As New StreamWriter(stream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim data As TcpListener = Nothing
            writer.WriteLine("220 ready")
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                Dim verb As String = line.Split(" "c)(0).ToUpperInvariant
                ' The argument is everything after the verb and one space. A bare verb gives an
                ' empty argument.
                Dim arg As String = If(line.Length > verb.Length, line.Substring(verb.Length + 1), "")
                Select Case verb
                    Case "USER" : writer.WriteLine("331 password")
                    Case "PASS" : writer.WriteLine("230 logged in")
                    Case "PWD" : writer.WriteLine("257 ""/"" is the folder")
                    Case "PASV"
                        ' Port 0 lets the system choose a free port for the data connection.
                        data = New TcpListener(IPAddress.Loopback, 0)
                        data.Start()
                        Dim p As Integer = CType(data.LocalEndpoint, IPEndPoint).Port
                        ' The port is sent as two bytes, high then low. For example, 50123 becomes
                        ' 195,203, because 195 × 256 + 203 = 50123.
                        writer.WriteLine("227 Entering Passive Mode (127,0,0,1," & (p \ 256) & "," & (p Mod 256) & ")")
                    Case "STOR"
                        writer.WriteLine("150 send")
                        ' The data stream is read to its end, so an upload finishes only when the
                        ' client closes the data connection.
                        Using conn As TcpClient = data.AcceptTcpClient(), received As New MemoryStream
                            conn.GetStream().CopyTo(received)
                            Files(arg) = received.ToArray
                        End Using
                        ' The data listener is stopped after each upload, so every STOR must be
                        ' preceded by its own PASV.
                        data.Stop()
                        writer.WriteLine("226 stored")
                    Case "QUIT"
                        writer.WriteLine("221 bye")
                        Exit Do
                    ' Any other command gets a plain 200 reply.
                    Case Else : writer.WriteLine("200 ok")
                End Select
            Loop
        End Using
    End Sub
End Class
