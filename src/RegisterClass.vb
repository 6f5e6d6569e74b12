Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Provides behaviours and properties for Registering players for a session
''' </summary>
Public Class RegisterClass
    Implements INotifyPropertyChanged

#Region "Events and declarations"

    ' Mandatory INotifyProperty Event
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Private function for raising above Event
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Both events pass the sender and the player ByRef, so handlers can replace the caller's
    ''' references.
    ''' </summary>
    Public Event RegisterArrive(ByRef sender As Object, ByRef Player As PlayerClass)
    Public Event RegisterLeave(ByRef sender As Object, ByRef Player As PlayerClass)
    Private Opt As OptionsClass
    Private Reporting As ReportingClass

    Private ActivePlayersValue As New ObservableCollection(Of PlayerClass)
    Private CountRegisteredValue As Integer = 0
    Private CurrentSessionValue As SessionClass

#End Region

    ''' <summary>
    ''' Calculate an observable collection of all available, registered or playing players
    ''' </summary>
    Public ReadOnly Property ActivePlayers As ObservableCollection(Of PlayerClass)
        Get
            Return ActivePlayersValue
        End Get
    End Property

    ''' <summary>
    ''' The number of players currently active or registered
    ''' </summary>
    Public ReadOnly Property CountRegistered As Integer
        Get
            Return CountRegisteredValue
        End Get
    End Property

    ''' <summary>
    ''' Property value for the current session - notifing changed whenever set
    ''' </summary>
    Public Property CurrentSession As SessionClass
        Get
            Return CurrentSessionValue
        End Get
        Set(value As SessionClass)
            ' The setter notifies on every assignment, even when the value is unchanged.
            CurrentSessionValue = value
            NotifyPropertyChanged("CurrentSession")
        End Set
    End Property

    ''' <summary>
    ''' Provide access to the underlying sessions collection
    ''' </summary>
    Public ReadOnly Property Sessions As ObservableCollection(Of SessionClass)
        Get
            ' This is the options collection itself, so sessions added or removed through this
            ' property change the options.
            Return Opt.Sessions
        End Get
    End Property

    ''' <summary>
    ''' Constructor sets Opt variable from parent calling form
    ''' </summary>
    Sub New(ByRef TheseOptions As OptionsClass)
        MyBase.New()
        Opt = TheseOptions
        ' Blank sessions are pruned before SetupCurrentSession runs, so a session created
        ' empty by this constructor survives until the next construction.
        RemoveBlankSessions()
        ' The player list must be filled before SetupCurrentSession, because GetCurrentSession
        ' resets flags on ActivePlayersValue.
        RefreshPlayerList()
        SetupCurrentSession()
    End Sub

    ''' <summary>
    ''' Repopulate the Players collection that feeds the ItemSource for the Register list
    ''' This is called after a Add/modify/delete is carried out in Options dialog
    ''' </summary>
    Public Sub RefreshPlayerList()
        ' The collection is replaced rather than cleared, so the change notification is needed
        ' for bindings to pick up the new instance.
        Me.ActivePlayersValue = GetActivePlayers()
        NotifyPropertyChanged("ActivePlayers")
    End Sub

    ''' <summary>
    ''' Get the most recent previous session that has some players.
    ''' </summary>
    Public Function GetLastUsedSession() As SessionClass
        ' Scan from the newest end and return Nothing when no session has any players.
        Dim SessionIndex As Integer = Sessions.Count
        Do While SessionIndex > 0
            SessionIndex -= 1
            If Sessions.Item(SessionIndex).PlayerList.Count > 0 Then
                Return Sessions.Item(SessionIndex)
            End If
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Get the Current Session by testing if this datetime falls within either the last used session, 
    ''' or one is in the options collection. Otherwise create one and add to options.
    ''' </summary>
    ''' <returns>SessionClass object</returns>
    Public Function GetCurrentSession() As SessionClass

        Dim Ses As SessionClass
        ' Only the last session in the collection is tested, so an earlier session that still
        ' covers Now is never reused.
        If Sessions.Count > 0 Then
            'Check last session
            Ses = Sessions.Item(Sessions.Count - 1)
            If Ses.IsWithinSession(Now) Then
                ' A reused session keeps the Registered, Available and Priority flags and
                ' clears only Playing. A new session clears them all.
                ResetPlayersForCurrentSession()
                Return Ses
            End If
        End If

        ' The ID, duration and rounding come from the options at creation time. Later option
        ' changes do not alter an existing session.
        Ses = New SessionClass(Opt.GetNextSessionID, Opt.SessionDuration, Opt.SessionRounding)
        Sessions.Add(Ses)
        ResetPlayersForNewSession()
        Return Ses

    End Function

    ''' <summary>
    ''' As we are starting a fresh session, clear user status flags 
    ''' </summary>
    Public Sub ResetPlayersForNewSession()
        ' Only players marked Active are reset. Inactive players keep their flags.
        For Each P As PlayerClass In Me.ActivePlayersValue
            P.Registered = False
            P.Available = False
            P.Playing = False
            P.Priority = False
            P.QueuePriority = 0
        Next
        NotifyPropertyChanged("ActivePlayers")
    End Sub

    ''' <summary>
    ''' As appening dialog is reopened after being minimised
    ''' We want to be sure that only players that should be playing, should be flagged that way
    ''' </summary>
    Public Sub ResetPlayersForCurrentSession()
        For Each P As PlayerClass In Me.ActivePlayersValue
            P.Playing = False
        Next
        NotifyPropertyChanged("ActivePlayers")
    End Sub

    ''' <summary>
    ''' Register player as arriving by adding player to the current session and notifying parent of event
    ''' </summary>
    Public Sub PlayerArrive(ByRef Player As PlayerClass)
        CurrentSession.AddPlayer(Player.PlayerID)
        ' Names are rebuilt from the whole ID list after every arrival. This happens, and the
        ' event is raised, even when AddPlayer returns False for a player already present.
        CurrentSession.PlayerNames = Opt.GetPlayerNameByID(CurrentSession.PlayerList)
        Player.Registered = True
        RaiseEvent RegisterArrive(Me, Player)
    End Sub

    ''' <summary>
    ''' Register player as leaving by removing player from the current session and notifying parent of event
    ''' </summary>
    Public Sub PlayerLeave(ByRef Player As PlayerClass)
        CurrentSession.RemovePlayer(Player.PlayerID)
        ' Names are rebuilt and RegisterLeave is raised even when RemovePlayer returns False
        ' for a player not present.
        CurrentSession.PlayerNames = Opt.GetPlayerNameByID(CurrentSession.PlayerList)
        Player.Registered = False
        RaiseEvent RegisterLeave(Me, Player)
    End Sub

    ''' <summary>
    ''' Given a session, create a report and return a status message to the caller
    ''' The report is generated as HTML and this is used as the body of email.
    ''' </summary>
    Public Function ReportOnSession(ByRef ThisSession As SessionClass, ByVal ToClipboard As Boolean) As String

        Reporting = New ReportingClass(Opt)
        ' Only the session date is passed to the report, not the session object.
        Reporting.CreateManagerReport(ThisSession.SessionDate)
        If ToClipboard Then
            ' The WPF Clipboard has to be used from an STA thread such as the UI thread.
            Clipboard.Clear()
            Clipboard.SetText(Reporting.Body)
            Return "Report copied to clipboard"
        Else
            Return SendByEmail()
        End If

    End Function

    ''' <summary>
    ''' Send email to manager
    ''' </summary>
    Private Function SendByEmail() As String
        Dim Jade As New JadeClass
        ' The stored sender password is decrypted only at the point of sending.
        Dim Password As String = Jade.DecryptString(Opt.SendMailFromPassword, JadeClass.String_Method.ASCII)
        Dim SendMail As New SendMailClass(Opt.SendMailFrom, Password, Opt.SendMailServer)
        SendMail.SendViaQueue(Opt.FullReportTo, Reporting.Subject, Reporting.Body, Reporting.LinkedResources)
        ' The status text reports only that the message was queued, not that it was delivered.
        Return "Message queued... " + Opt.FullReportTo
    End Function

#Region "Private functions"

    ''' <summary>
    ''' Get the currently active players from the collection
    ''' </summary>
    ''' <returns>An observable collection of players meeting the above criteria</returns>
    Private Function GetActivePlayers() As ObservableCollection(Of PlayerClass)
        Dim PlayerCollection As New ObservableCollection(Of PlayerClass)

        For Each Player As PlayerClass In Opt.Players
            If Player.Active = True Then
                PlayerCollection.Add(Player)
            End If
        Next

        Return PlayerCollection

    End Function

    ''' <summary>
    ''' Delete any empty sessions (probably those sessions that auto-created a session)
    ''' </summary>
    ''' <returns>The number of sessions deleted</returns>
    Private Function RemoveBlankSessions() As Integer
        Dim DeleteCount As Integer = 0
        ' Walk backwards so that RemoveAt does not shift the items still to be visited.
        For x = Opt.Sessions.Count - 1 To 0 Step -1
            If Opt.Sessions.Item(x).PlayerList.Count = 0 Then
                Opt.Sessions.RemoveAt(x)
                DeleteCount += 1
            End If
        Next
        Return DeleteCount
    End Function

    ''' <summary>
    ''' Initialise the Current Session if one exists
    ''' </summary>
    Private Sub SetupCurrentSession()

        ' The backing field is set directly, so the notification is raised by hand.
        CurrentSessionValue = GetCurrentSession()
        NotifyPropertyChanged("CurrentSession")

    End Sub

#End Region

End Class

''' <summary>
''' The List of SessionClass objects in the Options Collection are transiently loaded into a
''' ListView control. As each SessionClass is also a fully fledged object, the interface
''' does not recognise a unique key value. As the list order is not important, we use a dummy
''' integer value instead.
''' </summary>
Public Class SessionClass
    Implements INotifyPropertyChanged

    ' Mandatory INotifyProperty Event
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Private function for raising above Event
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Event PlayersChanged(ByVal sender As Object)

    Private NotesValue As String = ""
    Private PlayerListValue As New List(Of Integer)
    Private PlayerNamesValue As String = ""
    Private SessionDateValue As DateTime
    ''' <summary>
    ''' These defaults apply to the parameterless constructor. The other constructor overwrites
    ''' them.
    ''' </summary>
    Private SessionDurationValue As Integer = 120
    Private SessionRoundingValue As Integer = 30
    Private SessionIDValue As Integer
    Private SessionNameValue As String = ""

    Public ReadOnly Property AsString As String
        Get
            ' AsString depends on date, name and player count. Every setter that changes one
            ' of these also notifies "AsString".
            Return Me.SessionDateValue.ToString("yyyy-MM-dd") & ": " & SessionNameValue & " (" & PlayerListValue.Count & ")"
        End Get
    End Property

    Public Property Notes As String
        Get
            Return NotesValue
        End Get
        Set(value As String)
            NotesValue = value
            NotifyPropertyChanged("Notes")
        End Set
    End Property

    ''' <summary>
    ''' PlayerCount is an unsaved virtual value that allows easy data binding
    ''' </summary>
    Public ReadOnly Property PlayerCount As Integer
        Get
            Return PlayerListValue.Count
        End Get
    End Property

    Public ReadOnly Property PlayerList As List(Of Integer)
        Get
            Return PlayerListValue
        End Get
    End Property

    Public Property PlayerNames As String
        Get
            Return PlayerNamesValue
        End Get
        Set(value As String)
            PlayerNamesValue = value
            NotifyPropertyChanged("PlayerNames")
        End Set
    End Property

    Public Property SessionDate As Date
        Get
            Return SessionDateValue
        End Get
        Set(value As Date)
            SessionDateValue = value
            ' Raise AsString as well, because the display text includes the date.
            NotifyPropertyChanged("AsString")
            NotifyPropertyChanged("SessionDate")
        End Set
    End Property

    Public Property SessionDuration As Integer
        Get
            Return SessionDurationValue
        End Get
        Set(value As Integer)
            SessionDurationValue = value
            NotifyPropertyChanged("SessionDuration")
        End Set
    End Property

    Public Property SessionRounding As Integer
        Get
            Return SessionRoundingValue
        End Get
        Set(value As Integer)
            SessionRoundingValue = value
            NotifyPropertyChanged("SessionRounding")
        End Set
    End Property

    Public Property SessionID As Integer
        Get
            Return SessionIDValue
        End Get
        Set(value As Integer)
            SessionIDValue = value
            NotifyPropertyChanged("SessionID")
        End Set
    End Property

    Public Property SessionName As String
        Get
            Return SessionNameValue
        End Get
        Set(value As String)
            SessionNameValue = value
            NotifyPropertyChanged("AsString")
            NotifyPropertyChanged("SessionName")
        End Set
    End Property

    ''' <summary>
    ''' Create a new SessionClass object withoud any data
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Create a SessionClass at NOW
    ''' </summary>
    Sub New(NextSessionID As Integer, DurationInMins As Integer, RoundingInMins As Integer)
        MyBase.New()
        Me.SessionID = NextSessionID
        Me.SessionDuration = DurationInMins
        Me.SessionRounding = RoundingInMins
        Initialize(Now)
    End Sub

    ''' <summary>
    ''' Default return of date and session namer
    ''' </summary>
    Public Overrides Function ToString() As String
        Return AsString
    End Function

    Public Function ToHTML() As String
        Dim HTML As New System.Text.StringBuilder("<h2>Attendance Report</h2>")
        HTML.AppendLine("")
        HTML.AppendLine("Session " & Me.SessionDate.ToString("d") & " " & Me.SessionName & " (" & Me.PlayerList.Count & " attendees)")

        If PlayerList.Count > 0 Then
            ' Items come from PlayerNames rather than PlayerList, so they are only as current
            ' as the last PlayerNames assignment. A name containing a comma becomes two items.
            Dim names() As String = PlayerNames.Split(","c)
            For Each name In names
                HTML.AppendLine("<li>" & name.Trim & "</li>")
            Next
        End If

        HTML.AppendLine()

        Return HTML.ToString

    End Function

    ''' <summary>
    ''' Add a Player ID to the sessions list
    ''' </summary>
    ''' <param name="PlayerID">An integer player ID</param>
    ''' <returns>Bool value which is true if added, false if already present</returns>
    Public Function AddPlayer(ByVal PlayerID As Integer) As Boolean

        ' Duplicates are refused, so each player ID appears in the list at most once.
        If PlayerList.Contains(PlayerID) Then
            Return False
        Else
            PlayerList.Add(PlayerID)
            Me.NotifyPropertyChanged("AsString")
            Me.NotifyPropertyChanged("PlayerList")
            Me.NotifyPropertyChanged("PlayerCount")
            RaiseEvent PlayersChanged(Me)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Find is a particular player is attending this session
    ''' </summary>
    ''' <param name="PlayerID">An integer player ID</param>
    ''' <returns>boolean true if attending, false if not</returns>
    Public Function IsAttending(ByVal PlayerID As Integer) As Boolean
        Return PlayerList.Contains(PlayerID)
    End Function

    ''' <summary>
    ''' Return true if the given date and time falls between the session start, less the half
    ''' rounding interval that rounding may have moved it on by, and its end (start plus duration)
    ''' </summary>
    Public Function IsWithinSession(ByVal ThisDate As Date) As Boolean
        If ThisDate >= SessionDate.AddMinutes(-SessionRounding / 2) Then
            ' Both ends are inclusive. A 120 minute session rounded by 30 minutes to start 10:00
            ' matches everything from 9:45 to 12:00.
            Dim sessionend As Date = DateAdd(DateInterval.Minute, SessionDuration, SessionDate)
            If ThisDate <= sessionend Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Get a DateTime object that matches the date and time of calling parameter rounded to specific duration
    ''' </summary>
    ''' <param name="ThisDateTime">Date time to round (e.g. now)</param>
    ''' <param name="ToMinutes">Round to nearest X minutes</param>
    ''' <returns>DateTime Object</returns>
    Public Function RoundDateTime(ByVal ThisDateTime As Date, ByVal ToMinutes As Integer) As DateTime
        'When creating a session, we want to round to most appropriate time in terms of duration.
        'This will foreces all sessions to be created in bands, which makes matching across months and years easier

        'Round to nearest ToMinutes interval
        Dim RoundDate = ThisDateTime.Date
        Dim RoundTime = ThisDateTime.TimeOfDay
        Dim RTimeInMinutes As Double = ToMinutes
        Dim HalfRTime As Double = RTimeInMinutes / 2
        ' Round half up to the nearest interval. With ToMinutes 30, 10:44 gives (644 + 15) /
        ' 30 = 21.97, floored to 21 and read as 630 minutes, so 10:30. 10:45 gives exactly 22,
        ' so 11:00. A time of 23:50 reaches 1440 minutes, so the result is 00:00 of the
        ' following day. A ToMinutes of zero makes the division non-finite, and
        ' TimeSpan.FromMinutes then throws.
        RoundTime = TimeSpan.FromMinutes(Math.Floor((RoundTime.TotalMinutes + HalfRTime) / RTimeInMinutes) * RTimeInMinutes)
        Return RoundDate.Add(RoundTime)

    End Function

    ''' <summary>
    ''' Remove a Player ID from the sessions list
    ''' </summary>
    ''' <param name="PlayerID">An integer player ID</param>
    ''' <returns>Bool value which is true if deleted, false if not present</returns>
    Public Function RemovePlayer(ByVal PlayerID As Integer) As Boolean

        If PlayerList.Contains(PlayerID) Then
            PlayerList.Remove(PlayerID)
            Me.NotifyPropertyChanged("AsString")
            Me.NotifyPropertyChanged("PlayerList")
            Me.NotifyPropertyChanged("PlayerCount")
            RaiseEvent PlayersChanged(Me)
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub ClearPlayerList()
        PlayerList.Clear()
        ' Clear the names together with the IDs so the report and display do not show leavers.
        PlayerNames = ""
        NotifyPropertyChanged("AsString")
        NotifyPropertyChanged("PlayerList")
        NotifyPropertyChanged("PlayerCount")
        NotifyPropertyChanged("PlayerNames")
        RaiseEvent PlayersChanged(Me)
    End Sub

    ''' <summary>
    ''' Step back and forth by interval matching current rounding size (e.g. 30 mins)
    ''' Update name accordingly.
    ''' Can be used to build consequtive sessions spanning a time period.
    ''' Remember that player lists may need to be cleared and should be done in calling app.
    ''' </summary>
    Public Sub StepBack()
        ' Step by the rounding interval, not the duration. The name is recomputed because it
        ' derives from the start time. The player list is left untouched.
        SessionDate = SessionDateValue.AddMinutes(-SessionRoundingValue)
        SessionName = GetDefaultSessionName()
    End Sub

    Public Sub StepForward()
        SessionDate = SessionDateValue.AddMinutes(SessionRoundingValue)
        SessionName = GetDefaultSessionName()
    End Sub

    Private Function GetDefaultSessionName() As String

        'Create a default name based on the round time
        Dim SessionHour = SessionDateValue.Hour
        ' Only whole hours 0 and 12 get special names. Every other time uses the culture's
        ' short time pattern "t".
        If SessionDateValue.Minute = 0 Then
            Select Case SessionHour
                Case 0
                    Return "Midnight Session"
                Case 12
                    Return "Midday Session"
                Case Else
                    Return SessionDateValue.ToString("t") & " Session"
            End Select
        Else
            Return SessionDateValue.ToString("t") & " Session"
        End If

    End Function

    ''' <summary>
    ''' Round the parameter passed to it to the nearest interval depending on current setting
    ''' </summary>
    ''' <param name="ThisDate">DateTime object to be rounded</param>
    Private Sub Initialize(ByVal ThisDate As DateTime)

        ' Because the start is rounded to the nearest interval, it can fall up to half an
        ' interval after ThisDate. With 30 minute rounding, 10:45 starts the session at 11:00.
        SessionDate = RoundDateTime(ThisDate, SessionRoundingValue)
        Me.SessionName = GetDefaultSessionName()

    End Sub

End Class

Public Class FileDialogClass

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Standard open file dialog
    ''' </summary>
    ''' <param name="Filename">ByRef filename varibale which is passed back to calling code</param>
    ''' <returns>bool (true if file opened)</returns>
    Public Function OpenFileDialog(ByRef Filename As String) As Boolean

        Dim FileOpenDialog As New Microsoft.Win32.OpenFileDialog

        FileOpenDialog.FileName = System.IO.Path.GetFileName(Filename)

        If Filename <> "" Then
            FileOpenDialog.InitialDirectory = System.IO.Path.GetDirectoryName(Filename)
        End If

        Dim result = FileOpenDialog.ShowDialog()
        ' ShowDialog returns a nullable Boolean. False or Nothing leaves Filename unchanged
        ' and returns False.
        If result Then
            Filename = FileOpenDialog.FileName
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Save file dialog wrapper
    ''' </summary>
    ''' <param name="Filename">ByRef filename variable provided by caller</param>
    ''' <returns>Bool value which is true if a file was chosen</returns>
    Public Function SaveFileDialog(ByRef Filename As String) As Boolean

        Dim SaveFileNameDialog As New Microsoft.Win32.SaveFileDialog

        'Extract file name from param
        SaveFileNameDialog.FileName = System.IO.Path.GetFileName(Filename)
        ' Filename must not be Nothing here, because the extension is string-processed before
        ' the empty check.
        Dim ext = System.IO.Path.GetExtension(Filename)
        ext = ext.Replace(".", "")
        ' For "data.xml" the filter becomes "XML file (*.xml)|*.xml|All files (*.*)|*.*".
        SaveFileNameDialog.Filter = ext.ToUpper & " file (*." + ext + ")|*." + ext + "|All files (*.*)|*.*"
        ' The initial directory is set only when a name was supplied. A bare file name yields
        ' an empty directory.
        If Filename <> "" Then
            SaveFileNameDialog.InitialDirectory = System.IO.Path.GetDirectoryName(Filename)
        End If

        Dim result = SaveFileNameDialog.ShowDialog()
        If result Then
            Filename = SaveFileNameDialog.FileName
            Return True
        Else
            Return False
        End If

    End Function

End Class
