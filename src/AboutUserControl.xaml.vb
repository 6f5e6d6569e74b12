' Shows the program's version and a player summary by writing both as strings into the shared
' options object, which is also this control's data context. GetInfo fills them once during
' construction and again each time the control gets focus. Hyperlinks in the view open through the
' operating system's shell.
Imports System.Deployment.Application

Public Class AboutUserControl

    Private Opt As OptionsClass
    Private OptLib As OptionsLibraryWPFClass

    Public Sub New(ByRef TheseOptions As OptionsClass, ByRef ThisOptLib As OptionsLibraryWPFClass)
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Opt = TheseOptions
        OptLib = ThisOptLib
        DataContext = Opt

        GetInfo()

    End Sub

    Private Sub ShowHelp()
        OptLib.ShowHelp()
    End Sub

    Private Function GetPlayerInfo() As String
        Return Opt.Players.Count & " players, " & Opt.ActivePlayerCount & " are active."
    End Function

    Private Function GetVersionInfo() As String
        Dim VersionInfo As Version

        ' CurrentDeployment can only be read when the app was network deployed, so otherwise the
        ' version falls back to the executing assembly.
        If ApplicationDeployment.IsNetworkDeployed Then
            VersionInfo = ApplicationDeployment.CurrentDeployment.CurrentVersion
        Else
            VersionInfo = Reflection.Assembly.GetExecutingAssembly().GetName().Version
        End If

        Return VersionInfo.ToString
    End Function

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs)
        ' UseShellExecute lets the system's default handler open the link, and marking the event
        ' handled stops further routing.
        Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True})
        e.Handled = True
    End Sub

    Private Sub GetInfo()
        Opt.VersionInfo = GetVersionInfo()
        Opt.PlayerInfo = GetPlayerInfo()
    End Sub

    ''' <summary>
    ''' Refreshing on focus lets the player counts reflect changes made since the control was built.
    ''' </summary>
    Private Sub AboutUserControl_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
        GetInfo()
    End Sub


End Class
