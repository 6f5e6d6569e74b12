' Sends plain-text or HTML mail through one SMTP client set up in the constructor, either at once
' or through a queue. Queued mail is drained by a BackgroundWorker. Its DoWork loop sends the
' front item with SendWithImages and, on failure, waits and tries again. It removes an item only
' after it is sent or given up. The queue list is shared between callers and the worker thread,
' and SendLog gathers one line for each message sent or dropped. The direct send paths return an
' empty string on success and the exception text on failure rather than throwing.
Imports System.Net.Mail
Imports System.Collections.Generic
Imports System.ComponentModel

Public Class SendMailClass
    Private MailFrom As String
    Private MailPassword As String
    Private MailSMTP As String
    ''' <summary>
    ''' Built only when an account is given; if FromAccount is empty it stays Nothing, so a send
    ''' that gets past its address check fails inside its Try and returns the exception text.
    ''' </summary>
    Dim Smtp_Server As SmtpClient

    Private WithEvents Worker As New BackgroundWorker
    Private SendQueue As New List(Of MailForSendClass)
    Private SendLogBuilder As New System.Text.StringBuilder

    Public ReadOnly Property SendLog() As String
        Get
            Return SendLogBuilder.ToString
        End Get
    End Property

    Public ReadOnly Property QueueCount() As Integer
        Get
            Return SendQueue.Count
        End Get
    End Property

    ''' <summary>
    ''' True from queuing until the worker removes the last item, which happens only after that item
    ''' is sent or dropped, so mail still being sent counts.
    ''' </summary>
    Public ReadOnly Property IsStillSending() As Boolean
        Get
            If SendQueue.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Sub New(ByVal FromAccount As String, ByVal Password As String, ByVal SMTPServer As String)
        MailFrom = FromAccount
        MailPassword = Password
        MailSMTP = SMTPServer
        If FromAccount <> "" Then
            Smtp_Server = New SmtpClient
            'First time configure the Server and Credentials
            Smtp_Server.UseDefaultCredentials = False
            Smtp_Server.Credentials = New System.Net.NetworkCredential(MailFrom, MailPassword)
            ' With port 587 and EnableSsl, SmtpClient upgrades a plain connection with STARTTLS
            ' rather than opening an encrypted one.
            Smtp_Server.Port = 587
            Smtp_Server.EnableSsl = True
            Smtp_Server.Host = MailSMTP
        End If
    End Sub

    ''' <summary>
    ''' Sends plain text synchronously on the caller's thread; an empty SendTo is refused before a
    ''' message is built, and failures such as a malformed address or a server error come back as
    ''' ex.ToString.
    ''' </summary>
    Public Function Send(SendTo As String, Subject As String, Body As String) As String
        Try
            If SendTo = "" Then
                Return "Invalid email address: '" + SendTo + "'"
            End If

            Dim e_mail As New MailMessage()

            e_mail.From = New MailAddress(MailFrom)
            AddToAddresses(e_mail, SendTo)
            e_mail.Subject = Subject
            e_mail.IsBodyHtml = False
            e_mail.Body = Body
            Smtp_Server.Send(e_mail)
            Return ""
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    Public Function SendViaQueue(SendTo As String, Subject As String, Body As String,
                                 LinkedImages As List(Of LinkedResource)) As Integer

        Dim Mail As New MailForSendClass
        Mail.SendTo = SendTo
        Mail.Subject = Subject
        Mail.Body = Body
        Mail.LinkedImages = LinkedImages

        Return SendViaQueue(Mail)

    End Function

    Public Function SendViaQueue(MailForSend As MailForSendClass) As Integer
        ' The queue is locked while it changes, since the worker removes from it on its own thread.
        SyncLock SendQueue
            SendQueue.Add(MailForSend)

            ' One worker drains the whole queue. Its loop re-reads Count on each pass, so mail added
            ' while it runs is still sent, and mail added after its loop ends starts it again once it
            ' has completed.
            If Not Worker.IsBusy Then
                Worker.RunWorkerAsync()
            End If
        End SyncLock

        ' Read after the lock is released, so the worker may already have removed items; the value
        ' is only a snapshot.
        Return SendQueue.Count
    End Function

    Public Class MailForSendClass
        Public SendTo As String
        Public Subject As String
        Public Body As String
        Public LinkedImages As List(Of LinkedResource)
    End Class

    Public Function SendWithImages(ByVal SendTo As String, Subject As String, Body As String, LinkedImages As List(Of LinkedResource)) As String

        Dim Mail As New MailForSendClass
        Mail.SendTo = SendTo
        Mail.Subject = Subject
        Mail.Body = Body
        Mail.LinkedImages = LinkedImages

        Return SendWithImages(Mail)

    End Function

    ''' <summary>
    ''' Called directly and by the worker; LinkedImages must be a list, and an empty one sends the
    ''' HTML with no embedded resources.
    ''' </summary>
    Public Function SendWithImages(ByVal MailForSend As MailForSendClass) As String
        Try

            If MailForSend.SendTo = "" Then
                Return "Invalid email address: '" + MailForSend.SendTo + "'"
            End If

            Dim e_mail As New MailMessage()

            e_mail.From = New MailAddress(MailFrom)
            AddToAddresses(e_mail, MailForSend.SendTo)
            e_mail.Subject = MailForSend.Subject

            e_mail.IsBodyHtml = True

            Dim HtmlBody As String = "<html><head></head><body>" + vbCrLf + MailForSend.Body + vbCrLf +
                 "</body></html>" + vbCrLf

            ' Only this HTML alternate view carries the body; the images hang off it as linked
            ' resources, which the HTML can reference by their content IDs.
            Dim HtmlView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(HtmlBody, Nothing, "text/html")

            For Each item As LinkedResource In MailForSend.LinkedImages
                HtmlView.LinkedResources.Add(item)
            Next

            e_mail.AlternateViews.Add(HtmlView)

            Smtp_Server.Send(e_mail)

            Return ""

        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    Private Function AddToAddresses(ByRef e_mail As MailMessage, ByVal SendTo As String) As Integer

        Dim AddressList = SendTo.Split(";"c)
        For Each addr In AddressList
            addr = addr.Trim
            If addr <> "" Then
                e_mail.To.Add(addr)
            End If
        Next

        Return AddressList.Count
    End Function

    Private Sub Worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
        ' Each message gets 20 attempts with a 10 second sleep after every failure, so one that
        ' never succeeds is dropped after about 200 seconds; the count starts again at 20 for the
        ' next message.
        Dim Retries As Integer = 20
        While SendQueue.Count > 0
            If SendWithImages(SendQueue(0)) = "" Then
                SendLogBuilder.AppendLine(SendQueue(0).Subject + " Sent to " + SendQueue(0).SendTo)
                SyncLock SendQueue
                    SendQueue.RemoveAt(0)
                End SyncLock
                Retries = 20
            Else
                Retries -= 1
                If Retries = 0 Then
                    MsgBox(SendQueue(0).Subject + " FAILED " + SendQueue(0).SendTo)
                    SendLogBuilder.AppendLine(SendQueue(0).Subject + " FAILED " + SendQueue(0).SendTo)
                    SyncLock SendQueue
                        SendQueue.RemoveAt(0)
                    End SyncLock
                    Retries = 20
                End If
                System.Threading.Thread.Sleep(10000)    'go for a nap.
            End If
        End While
    End Sub

    Private Sub Worker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles Worker.RunWorkerCompleted
        ' Mail queued after the loop found the queue empty, while the worker still showed busy.
        SyncLock SendQueue
            If SendQueue.Count > 0 AndAlso Not Worker.IsBusy Then
                Worker.RunWorkerAsync()
            End If
        End SyncLock
    End Sub

End Class
