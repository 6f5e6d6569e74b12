''' <summary>
''' Binds this control and its tournament sub-control to the options object and fills the arrival
''' priority list box. The mail password is shown after passing through Jade.DecryptString, and
''' SavePassword writes it back through Jade.EncryptString.
''' </summary>
Public Class OptionsUserControl
    Private Opt As OptionsClass
    Private Jade As New JadeClass
    Public Sub New(ByRef TheseOptions As OptionsClass)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Opt = TheseOptions
       	DataContext = Opt
		TourneyUC.DataContext = Opt.Tourney
		ArrivalPriorityListbox.ItemsSource = [Enum].GetValues(GetType(OptionsClass.ArrivalPriorityEnum))
		' Opt is assigned first because ShowPassword returns without doing anything when Opt is
		' Nothing.
		ShowPassword()
    End Sub

	Private Sub ShowPassword()
		If Opt IsNot Nothing Then
			Dim thisPassword As String = Jade.DecryptString(Opt.SendMailFromPassword, JadeClass.String_Method.ASCII)
			SendMailPasswordTextBox.Password = thisPassword
		End If
	End Sub

	Private Sub SavePassword()
		If Opt IsNot Nothing Then
			Dim thisPassword As String = Jade.EncryptString(SendMailPasswordTextBox.Password, JadeClass.String_Method.ASCII)
			Opt.SendMailFromPassword = thisPassword
		End If
	End Sub

End Class
