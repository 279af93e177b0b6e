Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' A small SMTP server on 127.0.0.1 for the tests: it takes one session after another and keeps
''' the message text of each mail sent to it.
''' </summary>
Public Class SmtpListener
    Inherits LoopbackListener
    Public ReadOnly Mails As New Concurrent.ConcurrentQueue(Of String)

    ''' <summary>
    ''' Waits up to 30 seconds for a mail holding text, and returns it with soft line breaks joined.
    ''' </summary>
    Public Function WaitForMail(ByVal text As String) As String
        Dim until As Date = Date.UtcNow.AddSeconds(30)
        Do
            For Each mail As String In Mails
                If mail.Replace("=" & vbCrLf, "").Contains(text) Then Return mail.Replace("=" & vbCrLf, "")
            Next
            Threading.Thread.Sleep(50)
        Loop While Date.UtcNow < until
        Throw New Xunit.Sdk.XunitException("No mail with " & text & " arrived.")
    End Function

    Protected Overrides Sub Serve()
        Do
            Session()
        Loop
    End Sub

    Private Sub Session()
        Using client As TcpClient = Listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim writer As New StreamWriter(stream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            writer.WriteLine("220 ready")
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                Select Case line.Split(" "c)(0).ToUpperInvariant
                    Case "DATA"
                        writer.WriteLine("354 go on")
                        Dim text As New StringBuilder
                        Do
                            line = reader.ReadLine()
                            If line Is Nothing OrElse line = "." Then Exit Do
                            text.Append(line).Append(vbCrLf)
                        Loop
                        Mails.Enqueue(text.ToString)
                        writer.WriteLine("250 queued")
                    Case "QUIT"
                        writer.WriteLine("221 bye")
                        Exit Do
                    Case Else
                        writer.WriteLine("250 ok")
                End Select
            Loop
        End Using
    End Sub
End Class
