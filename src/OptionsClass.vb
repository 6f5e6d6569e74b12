' Holds the application's whole persisted state in one object: players, sessions, games, courts,
' ability history, window layout and a set of picking, reporting and mail settings. The scalar
' settings are properties whose setters raise PropertyChanged through NotifyPropertyChanged, so
' WPF bindings refresh when code or the UI assigns them, while the plain public fields raise
' nothing. When the object is written as XML, its public fields and read/write properties are
' stored, and the read-only properties are rebuilt from Players on each read. Lookup helpers scan
' the collections one item at a time, the ID counters hand out increasing IDs, and the grid
' helpers turn a fraction into star column widths and back.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

<Serializable> Public Class OptionsClass
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Raised by NotifyPropertyChanged with a property name; listeners such as WPF bindings match
    ''' on that exact string.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Stores the last ID handed out, not the next one: GetNextPlayerID increments before
    ''' returning, so a fresh instance starting at 0 issues 1 first. Because the counter is saved
    ''' with the options, new IDs continue past old ones after a restart, even if those players were
    ''' removed.
    ''' </summary>
    <Category("Hidden")> Public PlayerID As Integer ' ID of last player created
    <Category("Hidden")> Public SessionID As Integer ' ID of last session created

    ''' <summary>
    ''' WithEvents lets Players_CollectionChanged below handle this collection's CollectionChanged
    ''' event. The active count, play names, ID and name lookups and the ranking all iterate this
    ''' collection.
    ''' </summary>
    Public WithEvents Players As New ObservableCollection(Of PlayerClass) ' Contains all the people that play
    <Category("Hidden")> Public Sessions As New ObservableCollection(Of SessionClass) ' Contains all the sessions available
    ''' <summary>
    ''' A List rather than an ObservableCollection, so adding or removing games notifies no bound
    ''' view.
    ''' </summary>
    <Category("Hidden")> Public Games As New List(Of GameClass) ' Contains all the games played
    <Category("Hidden")> Public PlayerAbility As New List(Of PlayerAbilityClass) ' Contains the ability ratings of all players (used for reporting)
    <Category("Hidden")> Public Courts As New ObservableCollection(Of CourtClass) ' Contains the names and state of the courts
    <Category("Hidden")> Public MainFormLocation As System.Windows.Point ' Records the last position after load and close
    <Category("Hidden")> Public MainFormSize As System.Windows.Size ' Records the last size after load and close
    <Category("Hidden")> Public FontSize As Double = 24 ' Records the font size selected
    <Category("Hidden")> Public PlayersLeftWidth As Double = 20 ' Records the last width of the players grid
    <Category("Hidden")> Public PhotoLeftWidth As Double = 0 ' Records the last width of the photo area
    <Category("Hidden")> Public BenchLeftWidth As Double = 20 ' Records the last width of the benched players grid
    <Category("Hidden")> Public CourtWidth As Double = 320 ' Records the last width of the court area
    <Category("Hidden")> Public Finance As New FinanceClass ' Records the financial settings for sessions
    <Category("Hidden")> Public LedgerColumnWidths As String = "" ' Records the last column widths of the ledger data grid
    <Category("Hidden")> Public Tourney As New TourneyClass ' Tournament parameters
    Public ResetRequired As Boolean = True

    ' The following properties should trigger notification of changes
    Private ClubNameValue As String = ""
    ''' <summary>
    ''' Each notifying property follows this pattern: store the value, then raise PropertyChanged
    ''' with the property's own name. The name is a literal string, so renaming a property means
    ''' changing that string too, or bindings stop refreshing.
    ''' </summary>
    Public Property ClubName() As String
        Get
            Return ClubNameValue
        End Get
        Set(value As String)
            ClubNameValue = value
            NotifyPropertyChanged("ClubName")
        End Set
    End Property
    Private NotesValue As String = ""
    Public Property Notes() As String
        Get
            Return NotesValue
        End Get
        Set(value As String)
            NotesValue = value
            NotifyPropertyChanged("Notes")
        End Set
    End Property
    Private PlayerInfoValue As String = ""
    Public Property PlayerInfo() As String
        Get
            Return PlayerInfoValue
        End Get
        Set(value As String)
            PlayerInfoValue = value
            NotifyPropertyChanged("PlayerInfo")

        End Set
    End Property
    Private VersionInfoValue As String = ""
    Public Property VersionInfo() As String
        Get
            Return VersionInfoValue
        End Get
        Set(value As String)
            VersionInfoValue = value
            NotifyPropertyChanged("VersionInfo")
        End Set
    End Property
    Private FullReportToValue As String = ""
    Public Property FullReportTo() As String
        Get
            Return FullReportToValue
        End Get
        Set(value As String)
            FullReportToValue = value
            NotifyPropertyChanged("FullReportTo")
        End Set
    End Property
    Private ReportEmailValue As String = ""
    Public Property ReportEmail() As String
        Get
            Return ReportEmailValue
        End Get
        Set(value As String)
            ReportEmailValue = value
            NotifyPropertyChanged("ReportEmail")
        End Set
    End Property
    Private ReportMessageValue As String = ""
    Public Property ReportMessage() As String
        Get
            Return ReportMessageValue
        End Get
        Set(value As String)
            ReportMessageValue = value
            NotifyPropertyChanged("ReportMessage")
        End Set
    End Property
    Private SendMailFromValue As String = ""
    Public Property SendMailFrom() As String
        Get
            Return SendMailFromValue
        End Get
        Set(value As String)
            SendMailFromValue = value
            NotifyPropertyChanged("SendMailFrom")
        End Set
    End Property
    Private SendMailFromPasswordValue As String = ""
    Public Property SendMailFromPassword() As String
        Get
            Return SendMailFromPasswordValue
        End Get
        Set(value As String)
            SendMailFromPasswordValue = value
            NotifyPropertyChanged("SendMailFromPassword")
        End Set
    End Property
    Private SendMailServerValue As String = ""
    Public Property SendMailServer() As String
        Get
            Return SendMailServerValue
        End Get
        Set(value As String)
            SendMailServerValue = value
            NotifyPropertyChanged("SendMailServer")
        End Set
    End Property
    Private AbilityGapMaxValue As Double = 20
    Public Property AbilityGapMax() As Double
        Get
            Return AbilityGapMaxValue
        End Get
        Set(value As Double)
            AbilityGapMaxValue = value
            NotifyPropertyChanged("AbilityGapMax")
        End Set
    End Property
    ''' <summary>
    ''' When never assigned, this holds the enum's first member, Highest, because its underlying
    ''' value is 0.
    ''' </summary>
    Private ArrivalPriorityValue As ArrivalPriorityEnum
    Public Property ArrivalPriority() As ArrivalPriorityEnum
        Get
            Return ArrivalPriorityValue
        End Get
        Set(value As ArrivalPriorityEnum)
            ArrivalPriorityValue = value
            NotifyPropertyChanged("ArrivalPriority")
        End Set
    End Property

    Public Enum ArrivalPriorityEnum
        Highest
        FirstGame
        LastGame
        Lowest
    End Enum

    Private GradesValue As String = "A,B,C,D,"
    Public Property Grades() As String
        Get
            Return GradesValue
        End Get
        Set(value As String)
            GradesValue = value
            NotifyPropertyChanged("Grades")
        End Set
    End Property
    Private GradesToPickValue As String = "A"
    Public Property GradesToPick() As String
        Get
            Return GradesToPickValue
        End Get
        Set(value As String)
            GradesToPickValue = value
            NotifyPropertyChanged("GradesToPick")
        End Set
    End Property
    ''' <summary>
    ''' Unlike the properties around them, PhotoHeight and PhotoWidth raise no PropertyChanged, so a
    ''' binding reading them does not refresh when code assigns them.
    ''' </summary>
    Private PhotoHeightValue As Integer = 300
    Public Property PhotoHeight() As Integer
        Get
            Return PhotoHeightValue
        End Get
        Set(value As Integer)
            PhotoHeightValue = value
        End Set
    End Property
    Private PhotoWidthValue As Integer = 200
    Public Property PhotoWidth() As Integer
        Get
            Return PhotoWidthValue
        End Get
        Set(value As Integer)
            PhotoWidthValue = value
        End Set
    End Property

    Private PickByAbilityValue As Boolean = True
    <Category("Hidden")> Public Property PickByAbility() As Boolean
        Get
            Return PickByAbilityValue
        End Get
        Set(value As Boolean)
            PickByAbilityValue = value
            NotifyPropertyChanged("PickByAbility")
        End Set
    End Property
    Private PickByPlayedBeforeValue As Boolean = True
    <Category("Hidden")> Public Property PickByPlayedBefore() As Boolean
        Get
            Return PickByPlayedBeforeValue
        End Get
        Set(value As Boolean)
            PickByPlayedBeforeValue = value
            NotifyPropertyChanged("PickByPlayedBefore")
        End Set
    End Property
    Private PickByPreferNotValue As Boolean = True
    <Category("Hidden")> Public Property PickByPreferNot() As Boolean
        Get
            Return PickByPreferNotValue
        End Get
        Set(value As Boolean)
            PickByPreferNotValue = value
            NotifyPropertyChanged("PickByPreferNot")
        End Set
    End Property
    Private PickByPriorityValue As Boolean = True
    <Category("Hidden")> Public Property PickByPriority() As Boolean
        Get
            Return PickByPriorityValue
        End Get
        Set(value As Boolean)
            PickByPriorityValue = value
            NotifyPropertyChanged("PickByPriority")
        End Set
    End Property
    Private PickByGradeValue As Boolean = False
    Public Property PickByGrade() As Boolean
        Get
            Return PickByGradeValue
        End Get
        Set(value As Boolean)
            PickByGradeValue = value
            NotifyPropertyChanged("PickByGrade")
        End Set
    End Property
    Private PickByTaggingValue As Boolean = True
    <Category("Hidden")> Public Property PickByTagging() As Boolean
        Get
            Return PickByTaggingValue
        End Get
        Set(value As Boolean)
            PickByTaggingValue = value
            NotifyPropertyChanged("PickByTagging")
        End Set
    End Property

    Private PickCommentaryValue As String = ""
    Public Property PickCommentary() As String
        Get
            Return PickCommentaryValue
        End Get
        Set(value As String)
            PickCommentaryValue = value
            NotifyPropertyChanged("PickCommentary")
        End Set
    End Property


    Private PickWithPartnerValue As Boolean = True
    <Category("Hidden")> Public Property PickWithPartner() As Boolean
        Get
            Return PickWithPartnerValue
        End Get
        Set(value As Boolean)
            PickWithPartnerValue = value
            NotifyPropertyChanged("PickWithPartner")
        End Set
    End Property

    Private ShowPickingValue As Boolean = False
    Public Property ShowPicking() As Boolean
        Get
            Return ShowPickingValue
        End Get
        Set(value As Boolean)
            ShowPickingValue = value
            NotifyPropertyChanged("ShowPicking")
        End Set
    End Property
    Private ReportGraphPeriodValue As Integer = 6
    Public Property ReportGraphPeriod() As Integer
        Get
            Return ReportGraphPeriodValue
        End Get
        Set(value As Integer)
            ReportGraphPeriodValue = value
            NotifyPropertyChanged("ReportGraphPeriod")
        End Set
    End Property
    Private ReportTitleValue As String = ""
    Public Property ReportTitle() As String
        Get
            Return ReportTitleValue
        End Get
        Set(value As String)
            ReportTitleValue = value
            NotifyPropertyChanged("ReportTitle")
        End Set
    End Property

    Private SessionDurationValue As Integer = 120
    Public Property SessionDuration() As Integer
        Get
            Return SessionDurationValue
        End Get
        Set(value As Integer)
            SessionDurationValue = value
            NotifyPropertyChanged("SessionDuration")
        End Set
    End Property
    Private SessionRoundingValue As Integer = 15
    Public Property SessionRounding() As Integer
        Get
            Return SessionRoundingValue
        End Get
        Set(value As Integer)
            SessionRoundingValue = value
            NotifyPropertyChanged("SessionRounding")
        End Set
    End Property

    ''' <summary>
    ''' Public, so code outside the class can raise a refresh too; the name passed must match a
    ''' bound property exactly, or no binding reacts.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Counted afresh on every read by scanning Players; being read-only, it is not written out
    ''' when the options are serialized.
    ''' </summary>
    Public ReadOnly Property ActivePlayerCount() As Integer
        Get
            Dim rc As Integer
            For Each Player As PlayerClass In Players
                If Player.Active Then
                    rc += 1
                End If
            Next
            Return rc
        End Get
    End Property
    ''' <summary>
    ''' Builds a new collection on each call, so a control bound to it holds a snapshot that does
    ''' not follow later activation changes; the order follows Players.
    ''' </summary>
    Public ReadOnly Property ActivePlayNames() As ObservableCollection(Of String)
        Get
            Dim rc As New ObservableCollection(Of String)
            For Each Player As PlayerClass In Players
                If Player.Active Then
                    rc.Add(Player.PlayName)
                End If
            Next
            Return rc
        End Get
    End Property

    ''' <summary>
    ''' Copies values from FromOptions through the property setters, so each notifying property
    ''' assigned here raises PropertyChanged on this instance. The collections, Finance, Tourney,
    ''' SessionID and several of the layout fields are left as this instance already has them.
    ''' </summary>
    Public Sub Clone(ByRef FromOptions As OptionsClass)
        With FromOptions
            PlayerID = .PlayerID
            MainFormLocation = .MainFormLocation
            MainFormSize = .MainFormSize
            PlayersLeftWidth = .PlayersLeftWidth
            BenchLeftWidth = .BenchLeftWidth
            ClubName = .ClubName
            Notes = .Notes
            FullReportTo = .FullReportTo
            ReportEmail = .ReportEmail
            ReportMessage = .ReportMessage
            SendMailFrom = .SendMailFrom
            SendMailFromPassword = .SendMailFromPassword
            SendMailServer = .SendMailServer

            AbilityGapMax = .AbilityGapMax
            ArrivalPriority = .ArrivalPriority
            Grades = .Grades
            GradesToPick = .GradesToPick
            PhotoHeight = .PhotoHeight
            PhotoWidth = .PhotoWidth
            PickByAbility = .PickByAbility
            PickByPlayedBefore = .PickByPlayedBefore
            PickByPreferNot = .PickByPreferNot
            PickByPriority = .PickByPriority
            PickByGrade = .PickByGrade
            PickByTagging = .PickByTagging
            PickCommentary = .PickCommentary
            PickWithPartner = .PickWithPartner
            ShowPicking = .ShowPicking
            ReportGraphPeriod = .ReportGraphPeriod
            ReportTitle = .ReportTitle
            SessionDuration = .SessionDuration
            SessionRounding = .SessionRounding
        End With
    End Sub


    ''' <summary>
    ''' With no games it returns an empty list rather than Nothing. Otherwise it takes the date of
    ''' the last element in Games, which is the most recent day only if games are appended in date
    ''' order, and returns every game played on that calendar day.
    ''' </summary>
    Public Function GetGamesPlayedOn() As List(Of GameClass)
        Dim rc As List(Of GameClass)
        If Games.Count = 0 Then
            rc = New List(Of GameClass)
        Else
            Dim i As Integer = Games.Count - 1
            Dim sGameDate As Date = Games(i).GameDate
            rc = GetGamesPlayedOn(sGameDate)
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Compares only the Date parts, so a game at 19:30 matches a ThisDate with any time on that
    ''' same day; the result keeps the order of Games.
    ''' </summary>
    Public Function GetGamesPlayedOn(ThisDate As Date) As List(Of GameClass)
        Dim rc As New List(Of GameClass)
        For Each Game As GameClass In Games
            If Game.GameDate.Date = ThisDate.Date Then
                rc.Add(Game)
            End If
        Next
        Return rc
    End Function
    ''' <summary>
    ''' Walks Players one by one and returns the first player with this ID, or Nothing when none
    ''' matches; callers must check for Nothing, as GetPlayerNameByID does.
    ''' </summary>
    Public Function GetPlayerByID(PlayerID As Integer) As PlayerClass
        For Each Player As PlayerClass In Players
            If Player.PlayerID = PlayerID Then
                Return Player
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Same scan keyed on PlayName; if two players share a play name, the first one in Players
    ''' wins.
    ''' </summary>
    Public Function GetPlayerByPlayname(PlayName As String) As PlayerClass
        For Each Player As PlayerClass In Players
            If Player.PlayName = PlayName Then
                Return Player
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' An unmatched ID yields the literal "Unknown" instead of an exception; otherwise it returns
    ''' first and last name joined by one space.
    ''' </summary>
    Public Function GetPlayerNameByID(PlayerID As Integer) As String
        Dim sPlayer As PlayerClass = GetPlayerByID(PlayerID)
        If sPlayer Is Nothing Then
            Return "Unknown"
        Else
            Return sPlayer.FirstName & " " & sPlayer.LastName
        End If
    End Function
    ''' <summary>
    ''' Resolves every ID, sorts the names alphabetically and joins them with ", ". For example, IDs
    ''' {7, 3}, where 7 has no player and 3 resolves to "Alpha One", give "Alpha One, Unknown". An
    ''' empty list gives an empty string, and duplicate IDs repeat the name.
    ''' </summary>
    Public Function GetPlayerNameByID(PlayerID As List(Of Integer)) As String
        Dim rc As String
        Dim names As New List(Of String)
        For Each id As Integer In PlayerID
            rc = GetPlayerNameByID(id)
            names.Add(rc)
        Next
        names.Sort()
        Dim sb As New System.Text.StringBuilder
        For Each rc In names
            ' The separator goes before every name but the first, so the result never starts or
            ' ends with a comma.
            If sb.Length > 0 Then
                sb.Append(", ")
            End If
            sb.Append(rc)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Increments the stored counter before returning it, so the returned value is both the new ID
    ''' and the persisted last-used ID; two calls from 0 give 1 and then 2.
    ''' </summary>
    Public Function GetNextPlayerID() As Integer
        PlayerID += 1
        Return PlayerID
    End Function
    Public Function GetNextSessionID() As Integer
        SessionID += 1
        Return SessionID
    End Function
    ''' <summary>
    ''' Returns the first session whose calendar date matches, ignoring the time of day, or Nothing
    ''' when that day has no session.
    ''' </summary>
    Public Function GetSessionForDate(ByVal ThisDate As Date) As SessionClass
        For Each Session As SessionClass In Sessions
            If Session.SessionDate.Date = ThisDate.Date Then
                Return Session
            End If
        Next
        Return Nothing
    End Function

    ' Rank the players by ability
    Function RankPlayers() As List(Of PlayerClass)
        ' Only active players are ranked; inactive players keep whatever Rank they held before.
        Dim rc As New List(Of PlayerClass)
        ' Pick out the active players
        Dim sPlayer As PlayerClass
        For Each sPlayer In Players
            If sPlayer.Active Then
                rc.Add(sPlayer)
            End If
        Next
        ' Sort based on the mode (tourney or training)
        If Tourney.Active Then
            ' Comparing y to x sorts in descending order, so the highest score gets rank 1.
            ' List.Sort is not stable, so players with equal scores can come out in either order
            ' from one call to the next.
            rc.Sort(Function(x, y) y.Tourney.CompareTo(x.Tourney))
        Else
            rc.Sort(Function(x, y) y.Ability.CompareTo(x.Ability))
        End If
        ' Set the rank depending on the sort order
        For i As Integer = 0 To rc.Count - 1
            ' Ranks are 1-based and consecutive, and ties still get distinct ranks: abilities 50,
            ' 50 and 40 become 1, 2 and 3.
            rc(i).Rank = i + 1
        Next
        Return rc
    End Function

    Public Function GetToolBarIconSize(FontSize As Double) As Double
        ' Converts points to device-independent pixels (96 per inch against 72 points per inch)
        ' and adds 12; the default FontSize of 24 gives 24 * 96 / 72 + 12 = 44.
        Return FontSize * (96 / 72) + 12
    End Function

    Function GetGridSplit(ByRef ThisGrid As Grid) As Double
        ' Expects the two resizable panes in columns 0 and 2, and leaves column 1 between them out
        ' of the ratio; a grid with fewer than three columns reports an even 0.5.
        If ThisGrid.ColumnDefinitions.Count < 3 Then
            Return 0.5
        End If
        Dim col1Width As GridLength = ThisGrid.ColumnDefinitions(0).Width
        Dim col2Width As GridLength = ThisGrid.ColumnDefinitions(2).Width
        ' Takes column 0's share of the two widths from their raw Value, whatever the unit; 30*
        ' and 70* give 30 / (30 + 70) = 0.3.
        Return col1Width.Value / (col1Width.Value + col2Width.Value)
    End Function

    Sub SetGridSplit(ByRef ThisGrid As Grid, ByVal Split As Double, ByVal DefaultSplit As Double)
        If ThisGrid.ColumnDefinitions.Count < 3 Then
            Exit Sub
        End If
        ' Any Split at or beyond either end of the 0 to 1 range falls back to DefaultSplit, which
        ' is used as given.
        If Split >= 1 Then
            Split = DefaultSplit
        End If
        If Split <= 0 Then
            Split = DefaultSplit
        End If
        ' Widths become star shares out of 100: a Split of 0.3 makes column 0 30* and column 2
        ' 70*, which GetGridSplit reads back as 0.3.
        Dim newCol1Width As Double = 100 * Split
        Dim newCol1 As New GridLength(newCol1Width, GridUnitType.Star)
        Dim newCol2 As New GridLength(100 - newCol1Width, GridUnitType.Star)
        ThisGrid.ColumnDefinitions(0).Width = newCol1
        ThisGrid.ColumnDefinitions(2).Width = newCol2
    End Sub

    Private Sub Players_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles Players.CollectionChanged
        If e.Action = Specialized.NotifyCollectionChangedAction.Add Or e.Action = Specialized.NotifyCollectionChangedAction.Remove Then

        End If
    End Sub

End Class
