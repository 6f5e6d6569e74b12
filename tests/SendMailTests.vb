Imports System.IO
Imports System.Net.Mail
Imports System.Net.Sockets
Imports Xunit

Public Class SendMailTests

    ''' <summary>
    ''' Runs a program without the shell in the given folder, with OPENSSL_CONF set to the Data
    ''' config in the test output folder.
    ''' </summary>
    Private Shared Function Run(FileName As String, Arguments As String, Folder As String) As Process
        Dim Start As New ProcessStartInfo(FileName, Arguments) With {.WorkingDirectory = Folder, .UseShellExecute = False}
        Start.EnvironmentVariables("OPENSSL_CONF") = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "openssl.cnf")
        Return Process.Start(Start)
    End Function

    ''' <summary>
    ''' Polls every 100 ms until Condition holds and returns False once the deadline passes.
    ''' Condition is always tried at least once.
    ''' </summary>
    Private Shared Function WaitFor(Condition As Func(Of Boolean), Seconds As Integer) As Boolean
        Dim Deadline As Date = Now.AddSeconds(Seconds)
        Do Until Condition()
            If Now > Deadline Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' A refused connection on loopback port 587 means the server is not listening yet. Other
    ''' errors are not caught.
    ''' </summary>
    Private Shared Function IsListening() As Boolean
        Try
            Using Client As New TcpClient("127.0.0.1", 587)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    <Fact>
    Public Sub ReportMailIsDeliveredThroughTheClubsSmtpServer()
        Dim Folder As String = NewTestFolder()
        Dim MailDir As String = Path.Combine(Folder, "maildir")
        ' Makes a self-signed localhost certificate with an unencrypted key. Waiting for exit
        ' makes sure both files exist before the server starts.
        Run("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj /CN=localhost", Folder).WaitForExit()
        ' aiosmtpd from its command line, with its login check set to accept the club's credentials.
        Dim Server As Process = Run("/usr/bin/python3",
            "-c ""import aiosmtpd.smtp, aiosmtpd.main; aiosmtpd.smtp.login_always_fail = lambda *args: True; aiosmtpd.main.main()"" " &
            "-n -l 127.0.0.1:587 --tlscert cert.pem --tlskey key.pem -c aiosmtpd.handlers.Mailbox " & MailDir, Folder)
        Try
            Assert.True(WaitFor(AddressOf IsListening, 20), "the SMTP server did not start")
            ' Accepts any certificate process-wide, so the self-signed one passes the TLS
            ' handshake.
            Net.ServicePointManager.ServerCertificateValidationCallback = Function() True

            Dim SendMail As New SendMailClass("club@example.com", "secret", "localhost")
            ' A bad address comes back as an error string rather than an exception.
            Assert.Equal("Invalid email address: ''", SendMail.SendWithImages("", "Report", "<p>Hi</p>", New List(Of LinkedResource)))

            ' This returns at once, so delivery is awaited below. Both recipients are given in one
            ' semicolon-separated string.
            SendMail.SendViaQueue("ann@example.com; bob@example.com", "Session report", "<h2>Attendance Report</h2>", New List(Of LinkedResource))
            Dim Delivered As String = Path.Combine(MailDir, "new")
            ' Waits until the sender is idle and a message file appears in the maildir's new
            ' folder. On timeout, the send log is shown as the reason.
            Assert.True(WaitFor(Function() Not SendMail.IsStillSending AndAlso Directory.Exists(Delivered) AndAlso Directory.GetFiles(Delivered).Length > 0, 30), SendMail.SendLog)

            ' Single shows that both recipients share one message.
            Dim Message As String = File.ReadAllText(Directory.GetFiles(Delivered).Single())
            Assert.Contains("ann@example.com", Message)
            Assert.Contains("bob@example.com", Message)
            Assert.Contains("Subject: Session report", Message)
            Assert.Contains("<h2>Attendance Report</h2>", Message)
            Assert.Equal("Session report Sent to ann@example.com; bob@example.com", SendMail.SendLog.Trim())
        Finally
            ' Stops the server and frees port 587 even when an assertion fails.
            Server.Kill()
        End Try
    End Sub

End Class
