' Hosts a report view whose toolbar edits a ReportingClass document built from the shared options.
' Each editing action calls into Reporting first and then navigates WebReport to the updated HTML
' Body, so the browser shows the latest state. Emailing builds a mail client from the options on
' first use, then hands it the subject, body and linked resources to queue.
Imports System.Windows

Public Class ReportsUserControl
    Private Opt As OptionsClass
    Private Reporting As ReportingClass
    Private SendMail As SendMailClass

    ''' <summary>
    ''' The options become this control's data context, while the toolbar tray binds to Reporting
    ''' instead; Clear runs last because it needs Reporting to exist before rendering the first
    ''' report.
    ''' </summary>
    Public Sub New(ByRef TheseOptions As OptionsClass)
        InitializeComponent()

        Opt = TheseOptions

        DataContext = Opt
        Reporting = New ReportingClass(Opt)
        ReportsToolBarTray.DataContext = Reporting
        Clear()
    End Sub

    ''' <summary>
    ''' Runs on every layout pass, so the Static cache skips resizing unless the size changes; for
    ''' example, a first result of 24 differs from the starting 0 and sets all four buttons, while
    ''' later passes returning 24 do nothing.
    ''' </summary>
    Private Sub SetIconSize()
        Static ToolBarIconSize As Double
        Dim IconSize As Double = Opt.GetToolBarIconSize(FontSize)

        If ToolBarIconSize <> IconSize Then
            ToolBarIconSize = IconSize

            ClearButton.Height = ToolBarIconSize
            CopyHtmlButton.Height = ToolBarIconSize
            AddTitleButton.Height = ToolBarIconSize
            EmailReportButton.Height = ToolBarIconSize
        End If
    End Sub

    ''' <summary>
    ''' Builds the mail client at most once per control, decrypting the stored sender password
    ''' before passing it with the sender address and server.
    ''' </summary>
    Private Sub SetupMail()
        Static SetupComplete As Boolean = False
        Dim Jade As New JadeClass
        Dim Password As String

        If SetupComplete = False Then
            Password = Jade.DecryptString(Opt.SendMailFromPassword, JadeClass.String_Method.ASCII)
            SendMail = New SendMailClass(Opt.SendMailFrom, Password, Opt.SendMailServer)
            ' Set once the client is built, so a setup that throws is tried again on the next email.
            SetupComplete = True
        End If
    End Sub

    Private Sub Clear()
        ' The control's current font name is passed to Reporting.Clear.
        Dim FontName As String = FontFamily.ToString

        Reporting.Clear(FontName)
        WebReport.NavigateToString(Reporting.Body)
    End Sub

    Private Sub CopyHtml()
        Clipboard.SetText(Reporting.Body)
    End Sub

    Private Sub AddTitle()
        Reporting.AddTitle(TitleTextBox.Text)
        WebReport.NavigateToString(Reporting.Body)
    End Sub

    ''' <summary>
    ''' SetupMail must run first because SendMail stays Nothing until it is built there.
    ''' </summary>
    Private Sub EmailReport()
        Dim ToAddress As String = EmailTextBox.Text

        SetupMail()
        SendMail.SendViaQueue(ToAddress, Reporting.Subject, Reporting.Body, Reporting.LinkedResources)
    End Sub

    Private Sub CopyText()
        ' Copies the string form of the browser's Document object, not the HTML Body.
        Clipboard.SetText(WebReport.Document.ToString())
    End Sub

    Private Sub ShowManagerReport()
        Reporting.CreateManagerReport()
        WebReport.NavigateToString(Reporting.Body)
    End Sub

    Private Sub AddSection(ByVal SectionName As String)
        Reporting.AddSection(SectionName)
        WebReport.NavigateToString(Reporting.Body)
    End Sub

    Private Sub ReportsUserControl_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
        SetIconSize()
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearButton.Click
        Clear()
    End Sub

    Private Sub CopyHtmlButton_Click(sender As Object, e As RoutedEventArgs) Handles CopyHtmlButton.Click
        CopyHtml()
    End Sub

    Private Sub AddTitleButton_Click(sender As Object, e As RoutedEventArgs) Handles AddTitleButton.Click
        AddTitle()
    End Sub

    Private Sub EmailReportButton_Click(sender As Object, e As RoutedEventArgs) Handles EmailReportButton.Click
        EmailReport()
    End Sub

    Private Sub ManagerReportButton_Click(sender As Object, e As RoutedEventArgs) Handles ManagerReportButton.Click
        ShowManagerReport()
    End Sub

    ''' <summary>
    ''' Each section button carries its section name in Tag; sender is late-bound, so Tag is
    ''' converted to String at run time.
    ''' </summary>
    Private Sub SectionButton_Click(sender As Object, e As RoutedEventArgs)
        Dim SectionName As String = sender.tag

        AddSection(SectionName)
    End Sub
End Class
