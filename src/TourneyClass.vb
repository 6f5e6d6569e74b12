Imports System.ComponentModel
Imports System.Text

''' <summary>
''' Tournament Class
''' </summary>
Public Class TourneyClass
    Implements INotifyPropertyChanged


    'Global variables
    Private Opt As OptionsClass
    Private Tour As OptionsClass
    Private OptLib As OptionsLibraryWPFClass

    'Member variables
    Private NameValue As String
    Private ActiveValue As Boolean = False
    Private DescriptionValue As String
    Private TourneyDateValue As Date = Today
    Private PointsForWinValue As Integer = 5
    Private PointsForLossValue As Integer = 1
    Private BonusForGapValue As Integer = 2
    Private MinimumGapValue As Integer = 4
    Private MaximumGapValue As Integer = 12
    Private LogValue As New StringBuilder()
    Private LogEventsValue As Boolean = True
    Private RoundPointsValue As Boolean = True

    'Register for PropertyChanged events
    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    'Provide PropertyChanged notification to bound controls
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    '-----------------------------------------------
    'Properties
    '-----------------------------------------------

    'Name
    Public Property Name() As String
        Get
            Return NameValue
        End Get
        Set(ByVal Value As String)
            NameValue = Value
            NotifyPropertyChanged("Name")
        End Set
    End Property

    'Active
    Public Property Active() As Boolean
        Get
            Return ActiveValue
        End Get
        Set(ByVal Value As Boolean)
            ActiveValue = Value
            NotifyPropertyChanged("Active")
        End Set
    End Property

    'Description
    Public Property Description() As String
        Get
            Return DescriptionValue
        End Get
        Set(ByVal Value As String)
            DescriptionValue = Value
            NotifyPropertyChanged("Description")
        End Set
    End Property

    'Tournament Date
    Public Property TourneyDate() As Date
        Get
            Return TourneyDateValue
        End Get
        Set(ByVal Value As Date)
            TourneyDateValue = Value
            NotifyPropertyChanged("TourneyDate")
        End Set
    End Property

    'Points for a win
    Public Property PointsForWin() As Integer
        Get
            Return PointsForWinValue
        End Get
        Set(ByVal Value As Integer)
            PointsForWinValue = Value
            NotifyPropertyChanged("PointsForWin")
        End Set
    End Property

    'Points for a loss
    Public Property PointsForLoss() As Integer
        Get
            Return PointsForLossValue
        End Get
        Set(ByVal Value As Integer)
            PointsForLossValue = Value
            NotifyPropertyChanged("PointsForLoss")
        End Set
    End Property

    'Bonus points for a winning by a gap
    Public Property BonusForGap() As Integer
        Get
            Return BonusForGapValue
        End Get
        Set(ByVal Value As Integer)
            BonusForGapValue = Value
            NotifyPropertyChanged("BonusForGap")
        End Set
    End Property

    'gap below which no bonus points are awarded
    Public Property MinimumGap() As Integer
        Get
            Return MinimumGapValue
        End Get
        Set(ByVal Value As Integer)
            MinimumGapValue = Value
            NotifyPropertyChanged("MinimumGap")
        End Set
    End Property

    'gap above which all bonus points are awarded
    Public Property MaximumGap() As Integer
        Get
            Return MaximumGapValue
        End Get
        Set(ByVal Value As Integer)
            MaximumGapValue = Value
            NotifyPropertyChanged("MaximumGap")
        End Set
    End Property

    'tournament log
    Public Property Log() As String
        Get
            Return LogValue.ToString()
        End Get
        Set(ByVal Value As String)
            'the incoming string replaces the existing stringbuilder object
            'the new SB object will contain the extra text appended just below
            LogValue = New StringBuilder(Value)
            NotifyPropertyChanged("Log")
        End Set
    End Property

    'log events
    Public Property LogEvents() As Boolean
        Get
            Return LogEventsValue
        End Get
        Set(ByVal Value As Boolean)
            LogEventsValue = Value
            NotifyPropertyChanged("LogEvents")
        End Set
    End Property

    'round points
    Public Property RoundPoints() As Boolean
        Get
            Return RoundPointsValue
        End Get
        Set(ByVal Value As Boolean)
            RoundPointsValue = Value
            NotifyPropertyChanged("RoundPoints")
        End Set
    End Property


    '-----------------------------------------------
    'Methods
    '-----------------------------------------------

    Public Sub AddToLog(ByVal LogText As String)
        ' With LogEvents off, nothing is recorded, including the completion messages.
        If LogEvents = True Then
            ' The timestamp is in local time with minute precision, so events in the same minute
            ' share a stamp.
            Dim NewLine As String = Now.ToString("yyyy-MM-dd HH:mm")

            LogValue.AppendLine(NewLine + "  " + LogText)
            NotifyPropertyChanged("Log")
        End If
    End Sub

    'clone an existing one into this one
    Public Sub Clone(ByRef FromTourney As TourneyClass)
        ' Each assignment goes through a property setter, so PropertyChanged is raised once for
        ' every field.
        With FromTourney
            Me.Name = .Name
            Me.Active = .Active
            Me.Description = .Description
            Me.TourneyDate = .TourneyDate
            Me.PointsForWin = .PointsForWin
            Me.PointsForLoss = .PointsForLoss
            Me.BonusForGap = .BonusForGap
            Me.MinimumGap = .MinimumGap
            Me.MaximumGap = .MaximumGap
            ' The log text is copied into a fresh StringBuilder via the Log setter, so later
            ' appends go to this object's own builder.
            Me.Log = .Log
            Me.LogEvents = .LogEvents
            Me.RoundPoints = .RoundPoints
        End With
    End Sub


    '-----------------------------------------------
    'Methods
    '-----------------------------------------------
    Sub SetOptReference(ByRef ThisOpt As OptionsClass, ByVal ThisOptLib As OptionsLibraryWPFClass)
        ' Opt and OptLib stay unset until this call, and the tournament methods below depend on
        ' them.
        Opt = ThisOpt
        OptLib = ThisOptLib
    End Sub
    ''' <summary>
    ''' SetOptReference must be called first, since Opt and OptLib are used here. CloneDatabase must
    ''' run before CreateFolderAndFiles, because SaveAs writes the Tour clone it builds.
    ''' </summary>
    Sub CreateNewTournament()

        'reset the log
        Opt.Tourney.Log = ""

        'the name gives the new folder, so without one the current database would be written over
        If String.IsNullOrWhiteSpace(Name) Then
            AddToLog("Give the tournament a name first")
            Exit Sub
        End If

        'create a new database with the same players, but zero tournament scores
        CloneDatabase()

        'create new folder and copy of database, exe, help and icon files
        CreateFolderAndFiles()

        'done
        AddToLog("Complete - run the tournament from the new folder")

    End Sub

    Sub ResetTournament()

        'reset the log
        Opt.Tourney.Log = ""

        'just zero the tournament scores
        ResetPlayersPoints()

        'done
        AddToLog("Complete - reset tournament data")

    End Sub
    Sub UpdateTeams(ByRef TeamA As List(Of PlayerClass), ByRef TeamB As List(Of PlayerClass), ByVal ScoreA As Integer, ByVal ScoreB As Integer, ByVal SessionID As Integer)

        'if the tournament is not active, just exit
        If Me.Active = False Then
            Exit Sub
        End If

        'update points for winners
        For Each Winner As PlayerClass In TeamA
            ' UpdatePoints decides win or loss from the scores, not from the team. Each side gets
            ' its own score first, so TeamA scores a loss if ScoreA is lower.
            Me.UpdatePoints(Winner, ScoreA, ScoreB)
        Next

        'update points for losers
        For Each Loser As PlayerClass In TeamB
            Me.UpdatePoints(Loser, ScoreB, ScoreA)
        Next

    End Sub
    Sub UpdatePoints(ByRef Player As PlayerClass, ByVal MyScore As Integer, ByVal TheirScore As Integer)

        'if this tournament is not active, exit sub
        If Me.Active = False Then
            ' This check is repeated here because UpdatePoints is public and can be called without
            ' going through UpdateTeams.
            Exit Sub
        End If

        'if score was a draw, exit sub
        If MyScore = TheirScore Then
            ' A draw adds no points to either side and writes no log line.
            Exit Sub
        End If

        'if player won, update points with win-points incl bonus for gap
        If MyScore > TheirScore Then

            'calc bonus points void of sign
            Dim Bonus As Double = 0
            ' Only the part of the margin above MinimumGap counts. A margin of MinimumGap or less
            ' leaves Bonus at 0.
            Dim Temp As Double = MyScore - TheirScore - MinimumGap
            If Temp > 0 Then
                ' Worked example with the defaults (MinimumGap 4, MaximumGap 12, BonusForGap 2): a
                ' 10:2 win gives Temp = 8 - 4 = 4 and Bonus = 4 / 8 * 2 = 1.0. A 20:4 win gives 12
                ' / 8 * 2 = 3, which the next line caps at 2.
                Bonus = Temp / (MaximumGap - MinimumGap) * BonusForGap
                ' The bonus never exceeds BonusForGap, so margins of MaximumGap or more all earn
                ' the full bonus. If the two gaps are equal, the division gives positive infinity
                ' and this cap returns BonusForGap, provided BonusForGap is positive.
                If Bonus > BonusForGap Then Bonus = BonusForGap
            End If

            'calc total, rounding if necessary
            Dim Points As Double = PointsForWin + Bonus
            ' Int drops the fraction, so a 14:4 win gives Bonus 1.5 and Points 6.5 becomes 6. The
            ' log still reports the unrounded bonus of 1.5.
            If RoundPointsValue = True Then Points = Int(Points)

            'update tourney points for winner
            Player.Tourney += Points

            'add to the log
            Me.AddToLog(Player.PlayName + " won " + CStr(MyScore) + ":" + CStr(TheirScore) + " - gained " + CStr(Points) + " points (bonus=" + CStr(Bonus) + ")")

        Else

            'player lost, award pointsForLoss
            Player.Tourney += PointsForLoss

            'add to the log
            Me.AddToLog(Player.PlayName + " lost " + CStr(MyScore) + ":" + CStr(TheirScore) + " - gained " + CStr(PointsForLoss) + " points")

        End If

    End Sub


    '-----------------------------------------------
    'Private Methods
    '-----------------------------------------------

    'create a new database with the same players, but zero tournament scores
    Private Sub CloneDatabase()

        'make clone of opt variable
        Tour = New OptionsClass()
        Tour.Clone(Opt)

        'make tourney in clone same as orig
        Tour.Tourney.Clone(Opt.Tourney)

        'clone the players
        ClonePlayers()

        'set tournament to active in clone and inactive in original database
        Opt.Tourney.Active = False
        ' This is set after the clone, because Clone copies Active from the original. The new
        ' folder's tournament starts active and the current one stops scoring.
        Tour.Tourney.Active = True

    End Sub

    Private Sub ClonePlayers()

        'clone each player
        For Each Player As PlayerClass In Opt.Players
            Dim NewPlayer As New PlayerClass
            NewPlayer.Clone(Player)
            ' ResetStats runs only on the new object after Clone, so the players in Opt.Players
            ' are not reset here.
            NewPlayer.ResetStats()
            Tour.Players.Add(NewPlayer)
        Next

        'add what happened to the log
        Me.AddToLog("Cloned " + CStr(Opt.Players.Count) + " players")

    End Sub

    Private Sub ResetPlayersPoints()

        'reset each player's tournament score
        For Each Player As PlayerClass In Opt.Players
            ' Only the tournament score is zeroed. No other player field is touched.
            Player.Tourney = 0
        Next

        'add what happened to the log
        Me.AddToLog("Reset " + CStr(Opt.Players.Count) + " players tournament scores")

    End Sub
    Private Sub CreateFolderAndFiles()
        'get current folder and database name
        Dim CurrentFolder As String = System.IO.Path.GetDirectoryName(OptLib.Filename)
        Dim InvalidChars = System.IO.Path.GetInvalidFileNameChars()
        ' Every invalid file-name character becomes "_", so "Spring/Open" gives the folder
        ' "Spring_Open".
        Dim TidyName As String = String.Join("_", Me.Name.Split(InvalidChars))
        Dim NewFolder As String = System.IO.Path.Combine(CurrentFolder, TidyName)

        'check whether new folder exists, if not create it
        If System.IO.Directory.Exists(NewFolder) = False Then
            System.IO.Directory.CreateDirectory(NewFolder)
            Me.AddToLog("Created folder: " + NewFolder)
        Else
            ' An existing folder is reused, and its files are written over below.
            Me.AddToLog("Folder already exists: " + NewFolder)
        End If

        'save clone database to new folder
        Dim DatabaseFile As String = System.IO.Path.GetFileName(OptLib.Filename)
        Dim DatabaseCopy As String = System.IO.Path.Combine(NewFolder, DatabaseFile)
        OptLib.SaveAs(Tour, DatabaseCopy)
        Me.AddToLog("Created database: " + DatabaseCopy)

        'copy exe file to new folder
        Dim ExeFile As String = System.IO.Path.GetFileName(OptLib.ExeFilename)
        Dim ExeCopy As String = System.IO.Path.Combine(NewFolder, ExeFile)
        ' Overwrite is True, so a copy already in the folder is replaced. A missing source file
        ' throws, and the folder is left partly filled.
        System.IO.File.Copy(OptLib.ExeFilename, ExeCopy, True)
        Me.AddToLog("Created exe: " + ExeCopy)

        'copy help file to new folder
        Dim HelpFile As String = System.IO.Path.GetFileName(OptLib.HelpFilename)
        Dim HelpCopy As String = System.IO.Path.Combine(NewFolder, HelpFile)
        System.IO.File.Copy(OptLib.HelpFilename, HelpCopy, True)
        Me.AddToLog("Created help: " + HelpCopy)

        'copy the icon library the exe loads to new folder
        Dim IconsFile As String = "MahApps.Metro.IconPacks.Material.dll"
        Dim IconsCopy As String = System.IO.Path.Combine(NewFolder, IconsFile)
        System.IO.File.Copy(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(OptLib.ExeFilename), IconsFile), IconsCopy, True)
        Me.AddToLog("Created icons: " + IconsCopy)

    End Sub
End Class
