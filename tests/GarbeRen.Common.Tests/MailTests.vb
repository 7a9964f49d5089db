Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports GarbeRen.Common
Imports Xunit

''' <summary>
''' Mail sent by Tools.SendMail to a plain SMTP server on this machine that offers no TLS.
''' </summary>
Public Class MailTests

    <Fact>
    Public Sub SendMail_WithoutSSL_ReachesAServerWithoutTls()
        ' Port 0 lets the system pick a free port. The call below reads it back from
        ' LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim session = Task.Run(Function()
                                   ' AutoFlush sends each reply at once, and CRLF line endings are
                                   ' what SMTP requires.
                                   Using client = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                                       writer.WriteLine("220 ready")
                                       Dim got = "", inData = False
                                       Dim line = reader.ReadLine()
                                       Do Until line Is Nothing OrElse line = "QUIT"
                                           got &= line & vbLf
                                           ' Outside a message body every command gets 250, and
                                           ' DATA gets 354. Inside the body only the closing "."
                                           ' is answered.
                                           If Not inData OrElse line = "." Then writer.WriteLine(If(line = "DATA", "354 go on", "250 ok"))
                                           ' For example, DATA answers 354 and enters the body.
                                           ' "Subject: Lot 14" gets no reply. "." answers 250 and
                                           ' leaves it. The state updates after the reply, so DATA
                                           ' itself is answered as a command.
                                           inData = line = "DATA" OrElse (inData AndAlso line <> ".")
                                           line = reader.ReadLine()
                                       Loop
                                       writer.WriteLine("221 bye")
                                       ' The transcript of everything the client sent, headers and
                                       ' body included.
                                       Return got
                                   End Using
                               End Function)

        ' The last argument, False, sends without SSL. The port is passed as a string.
        Tools.SendMail("dispatch@builder.example", "lots@builder.example", "Lot 14", "solved", Nothing, IPAddress.Loopback.ToString(), CType(listener.LocalEndpoint, IPEndPoint).Port.ToString(), "secret", False)

        ' Result waits until the client has sent QUIT and the session task returns.
        Assert.Contains("Subject: Lot 14", session.Result)
        listener.Stop()
    End Sub

End Class
