' Holds one player's profile, status flags and running game statistics, with a property per value
' that raises PropertyChanged after each set so bound views refresh. Setters whose change affects
' a derived value also raise that value's name, such as HasPartner for Partner and AsString for
' the status flags. Read-only properties compute games played, win rate, utilisation and a stats
' text from the counters. ToCSV and ToCSVHeader produce a matching row and header for export,
' Clone copies another player's values into this one, and ResetStats clears the game counters.
Imports System.ComponentModel

''' <summary>
''' Serializable player record holding identity, preferences, flags and running statistics. Equals
''' compares PlayName and PlayerID, CompareTo orders by PlayName, and the hash is PlayerID.
''' </summary>
<Serializable()>
Public Class PlayerClass
    Implements IEquatable(Of PlayerClass)
    Implements IComparable(Of PlayerClass)
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Each setter passes its property name as text, which must match the property exactly for
    ''' bindings to pick up the change.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Bounds the constructor uses to start a new player at the midpoint, 0 + (100 - 0) / 2 = 50.
    ''' </summary>
    Private AbilityMin As Double = 0
    Private AbilityMax As Double = 100
    Private Const Comma As Char = ","c

    Private AbilityValue As Double
    Public Property Ability As Double
        Get
            Return AbilityValue
        End Get
        Set(value As Double)
            If value < AbilityMin Then
                AbilityValue = AbilityMin
            ElseIf value > AbilityMax Then
                AbilityValue = AbilityMin
            Else
                AbilityValue = value
            End If
            ' Just in case its out of range we want to tell the user !  so set it to the value the user set.
            AbilityValue = value
            NotifyPropertyChanged("Ability")
        End Set
    End Property

    Private CaptainValue As Boolean
    Public Property Captain As Boolean
        Get
            Return CaptainValue
        End Get
        Set(value As Boolean)
            CaptainValue = value
            NotifyPropertyChanged("Captain")
        End Set
    End Property

    Private DateCreatedValue As Date
    Public Property DateCreated As Date
        Get
            Return DateCreatedValue
        End Get
        Set(value As Date)
            DateCreatedValue = value
            NotifyPropertyChanged("DateCreated")
        End Set
    End Property

    Private DateOfBirthValue As Date
    Public Property DateOfBirth As Date
        Get
            Return DateOfBirthValue
        End Get
        Set(value As Date)
            DateOfBirthValue = value
            NotifyPropertyChanged("DateOfBirth")
        End Set
    End Property

    Private EmailValue As String
    Public Property Email As String
        Get
            Return EmailValue
        End Get
        Set(value As String)
            EmailValue = value
            NotifyPropertyChanged("Email")
        End Set
    End Property

    Private FirstNameValue As String
    Public Property FirstName As String
        Get
            Return FirstNameValue
        End Get
        Set(value As String)
            FirstNameValue = value
            NotifyPropertyChanged("FirstName")
        End Set
    End Property

    Private GradeValue As String = ""
    Public Property Grade As String
        Get
            Return GradeValue
        End Get
        Set(value As String)
            GradeValue = value
            NotifyPropertyChanged("Grade")
        End Set
    End Property

    Private LastNameValue As String
    Public Property LastName As String
        Get
            Return LastNameValue
        End Get
        Set(value As String)
            LastNameValue = value
            NotifyPropertyChanged("LastName")
        End Set
    End Property

    Private NotesValue As String = ""
    Public Property Notes As String
        Get
            Return NotesValue
        End Get
        Set(value As String)
            NotesValue = value
            NotifyPropertyChanged("Notes")
        End Set
    End Property

    Private PartnerValue As String = ""
    Public Property Partner As String
        Get
            Return PartnerValue
        End Get
        Set(value As String)
            PartnerValue = value
            NotifyPropertyChanged("Partner")
            ' HasPartner is derived from PartnerValue, so its listeners are told as well.
            NotifyPropertyChanged("HasPartner")
        End Set
    End Property

    Private PlayerIDValue As Integer
    Public Property PlayerID As Integer
        Get
            Return PlayerIDValue
        End Get
        Set(value As Integer)
            PlayerIDValue = value
            NotifyPropertyChanged("PlayerID")
        End Set
    End Property

    Private PlayNameValue As String
    Public Property PlayName As String
        Get
            Return PlayNameValue
        End Get
        Set(value As String)
            PlayNameValue = value
            NotifyPropertyChanged("PlayName")
        End Set
    End Property

    Private PhotoValue As String = ""
    Public Property Photo As String
        Get
            Return PhotoValue
        End Get
        Set(value As String)
            PhotoValue = value
            NotifyPropertyChanged("Photo")
        End Set
    End Property


    Private PreferNotValue As String = ""
    Public Property PreferNot As String
        Get
            Return PreferNotValue
        End Get
        Set(value As String)
            PreferNotValue = value
            NotifyPropertyChanged("PreferNot")
        End Set
    End Property

    Private ReportOnValue As String = ""
    Public Property ReportOn As String
        Get
            Return ReportOnValue
        End Get
        Set(value As String)
            ReportOnValue = value
            NotifyPropertyChanged("ReportOn")
        End Set
    End Property

    Private TeamValue As String = ""
    Public Property Team As String
        Get
            Return TeamValue
        End Get
        Set(value As String)
            TeamValue = value
            NotifyPropertyChanged("Team")
        End Set
    End Property

    Private YearValue As Integer = 0
    Public Property Year As Integer
        Get
            Return YearValue
        End Get
        Set(value As Integer)
            YearValue = value
            NotifyPropertyChanged("Year")
        End Set
    End Property

    ' ====================Statistics=======================
    Private CurrentSessionIDValue As Integer
    ''' <summary>
    ''' UpdateTeamStats compares this with the game's session so each session is counted once in
    ''' SessionCount.
    ''' </summary>
    Public Property CurrentSessionID As Integer
        Get
            Return CurrentSessionIDValue
        End Get
        Set(value As Integer)
            CurrentSessionIDValue = value
            NotifyPropertyChanged("CurrentSessionID")
        End Set
    End Property

    Private QueuePriorityValue As Integer
    Public Property QueuePriority As Integer
        Get
            Return QueuePriorityValue
        End Get
        Set(value As Integer)
            QueuePriorityValue = value
            NotifyPropertyChanged("QueuePriority")
        End Set
    End Property

    Private GamesLostValue As Integer
    Public Property GamesLost As Integer
        Get
            Return GamesLostValue
        End Get
        Set(value As Integer)
            GamesLostValue = value
            NotifyPropertyChanged("GamesLost")
        End Set
    End Property

    Private GamesWonValue As Integer
    Public Property GamesWon As Integer
        Get
            Return GamesWonValue
        End Get
        Set(value As Integer)
            GamesWonValue = value
            NotifyPropertyChanged("GamesWon")
        End Set
    End Property

    Private PointsForValue As Integer
    Public Property PointsFor As Integer
        Get
            Return PointsForValue
        End Get
        Set(value As Integer)
            PointsForValue = value
            NotifyPropertyChanged("PointsFor")
        End Set
    End Property

    Private PointsAgainstValue As Integer
    Public Property PointsAgainst As Integer
        Get
            Return PointsAgainstValue
        End Get
        Set(value As Integer)
            PointsAgainstValue = value
            NotifyPropertyChanged("PointsAgainst")
        End Set
    End Property

    Private SessionCountValue As Integer
    Public Property SessionCount As Integer
        Get
            Return SessionCountValue
        End Get
        Set(value As Integer)
            SessionCountValue = value
            NotifyPropertyChanged("SessionCount")
        End Set
    End Property

    Private RankValue As Integer = 0
    Public Property Rank As Integer
        Get
            Return RankValue
        End Get
        Set(value As Integer)
            RankValue = value
            NotifyPropertyChanged("Rank")
        End Set
    End Property

    Private TourneyValue As Double
    Public Property Tourney As Double
        Get
            Return TourneyValue
        End Get
        Set(value As Double)
            TourneyValue = value
            NotifyPropertyChanged("Tourney")
        End Set
    End Property

    ''' <summary>
    ''' Running win rate kept by UpdateTeamStats; each game shrinks the weight of older results by a
    ''' factor of 1 / (1 + 1/32).
    ''' </summary>
    Private Win100Value As Double
    Public Property Win100 As Double
        Get
            Return Win100Value
        End Get
        Set(value As Double)
            Win100Value = value
            NotifyPropertyChanged("Win100")
        End Set
    End Property


    ''' <summary>
    ''' Name to show on GUI
    ''' </summary>
    Public ReadOnly Property AsString As String
        Get
            Return PlayName
        End Get
    End Property

    Public ReadOnly Property HasPartner As Boolean
        Get
            ' VB's = treats Nothing and "" alike, so a Partner never set or set to Nothing also
            ' reads as no partner.
            If PartnerValue = "" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get the number of games played
    ''' </summary>
    Public ReadOnly Property GamesPlayed As Integer
        Get
            Return GamesWonValue + GamesLostValue
        End Get
    End Property

    ''' <summary>
    ''' Get player stats as string
    ''' </summary>
    Public ReadOnly Property Stats As String
        Get
            ' Built only once a game exists, which also keeps Tourney / GamesPlayed from dividing
            ' by zero. Example: Rank 3, won 6 of 8, 4 sessions, 84 points for and 63 against give
            ' win rate 0.75 shown as a percent with one decimal, utilisation 2.00 and ratio
            ' 1:0.75, with the tournament line on a new line.
            If GamesPlayed > 0 Then
                ' VB's / on integers returns a Double, so the rate is not truncated.
                Dim winrate As Double = GamesWon / GamesPlayed
                Dim ratio As Double = If(PointsFor = 0, 0, PointsAgainst / PointsFor)
                ' The points ratio is shown as 1:x, where x = points against / points for, or 0
                ' before any point is scored.
                Dim StatsLine As String = String.Format("Rank={0}  Won {1} from {2} ({3:P1})  Utilisation {4:N2}  Points ratio 1:{5:N2}", Rank, GamesWonValue, GamesPlayed, winrate, Utilisation, ratio)
                Dim TourneyLine As String = String.Format("Tournament points {0} (Average per game {1:N2})", Tourney, Tourney / GamesPlayed)
                Return StatsLine & "  " & vbCrLf & TourneyLine
            Else
                Return "Not played yet"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get the utilisation ratio
    ''' </summary>
    Public ReadOnly Property Utilisation As Double
        Get
            ' Average games per session: 10 games over 4 sessions gives 2.5, and a player with no
            ' session yet gets 0 instead of a division by zero.
            If SessionCountValue = 0 Then
                Return 0.0
            Else
                Return (GamesLostValue + GamesWonValue) / SessionCount
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get the winning rate
    ''' </summary>
    Public ReadOnly Property WinRate As Double
        Get
            ' 3 won and 1 lost gives 0.75; no games gives 0. PlayerAbilityClass copies this value
            ' into each snapshot.
            If GamesWon + GamesLost = 0 Then
                Return 0.0
            Else
                Return GamesWon / (GamesWon + GamesLost)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Flag for active, there can be an option not to show inactive players
    ''' </summary>
    Private ActiveValue As Boolean
    Public Property Active As Boolean
        Get
            Return ActiveValue
        End Get
        Set(value As Boolean)
            ActiveValue = value
            NotifyPropertyChanged("Active")
            ' Each flag setter also announces AsString so views bound to it re-read it when a flag
            ' changes.
            NotifyPropertyChanged("AsString")
        End Set
    End Property

    ''' <summary>
    ''' Flag for a registered player will use are PlayerID not Random
    ''' </summary>
    Private RegisteredValue As Boolean
    Public Property Registered As Boolean
        Get
            Return RegisteredValue
        End Get
        Set(value As Boolean)
            RegisteredValue = value
            NotifyPropertyChanged("Registered")
            NotifyPropertyChanged("AsString")
        End Set
    End Property

    ''' <summary>
    ''' Flag to show if player is available, not available ignores active status
    ''' </summary>
    Private AvailableValue As Boolean
    Public Property Available As Boolean
        Get
            Return AvailableValue
        End Get
        Set(value As Boolean)
            AvailableValue = value
            NotifyPropertyChanged("Available")
            NotifyPropertyChanged("AsString")
        End Set
    End Property

    ''' <summary>
    ''' Flag to indicate player has priority 
    ''' </summary>
    Private PriorityValue As Boolean
    Public Property Priority As Boolean
        Get
            Return PriorityValue
        End Get
        Set(value As Boolean)
            PriorityValue = value
            NotifyPropertyChanged("Priority")
            NotifyPropertyChanged("AsString")
        End Set
    End Property

    ''' <summary>
    ''' Flag tagged when randomly selected for a game but not added yet
    ''' </summary>
    Private TaggedValue As Boolean
    Public Property Tagged As Boolean
        Get
            Return TaggedValue
        End Get
        Set(value As Boolean)
            TaggedValue = value
            NotifyPropertyChanged("Tagged")
            NotifyPropertyChanged("AsString")
        End Set
    End Property

    Private PlayingValue As Boolean
    Public Property Playing As Boolean
        Get
            Return PlayingValue
        End Get
        Set(value As Boolean)
            PlayingValue = value
            NotifyPropertyChanged("Playing")
            NotifyPropertyChanged("AsString")
        End Set
    End Property

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Starts a player as active, unregistered and not captain, with no games, ability at the
    ''' midpoint and a date of birth twenty years before now. Ability, flags, names and date of
    ''' birth go straight to their backing fields and raise no PropertyChanged; DateCreated,
    ''' PlayerID, PlayName, Email, Registered, QueuePriority and the game counts go through their
    ''' setters.
    ''' </summary>
    Public Sub New(ByVal ThisUniqueID As Integer, ByVal ThisFirstName As String, ByVal ThisLastName As String)
        DateCreated = Date.Now
        PlayerID = ThisUniqueID
        ActiveValue = True
        AbilityValue = AbilityMin + (AbilityMax - AbilityMin) / 2
        CaptainValue = False
        DateOfBirthValue = Date.Now.AddYears(-20)
        FirstNameValue = ThisFirstName
        LastNameValue = ThisLastName
        ' PlayName and Email start as "" rather than Nothing.
        PlayName = ""
        Email = ""
        Registered = False
        QueuePriority = 0
        GamesWon = 0
        GamesLost = 0
    End Sub

    Public Overrides Function ToString() As String
        Dim P As String = PlayName
        ' Falls back to FirstName while no PlayName is set; VB's = also treats a Nothing PlayName
        ' as empty.
        If PlayName = "" Then P = FirstName
        Return P
    End Function

    ''' <summary>
    ''' The column order must stay in step with ToCSVHeader. Values are written without quoting, and
    ''' commas in them become semicolons so each row keeps its columns. Ability and date of birth
    ''' follow the current culture's format.
    ''' </summary>
    Public Function ToCSV() As String
        ' Fills the Played column, which the record does not store.
        Dim TotPlayed As Integer = GamesLostValue + GamesWonValue
        ' VB's Replace returns Nothing for an empty or Nothing input and & turns that into "", so
        ' unset text fields give empty columns. Active is written as True or False.
        Return PlayerID.ToString & "," & RankValue.ToString & "," & Replace(FirstNameValue, ",", ";") & "," & Replace(LastNameValue, ",", ";") & "," & Replace(PlayNameValue, ",", ";") & "," & Replace(AbilityValue.ToString, ",", ";") &
            "," & ActiveValue.ToString & "," & DateOfBirth.ToString("d") & "," & Replace(EmailValue, ",", ";") & "," & TotPlayed.ToString & "," & GamesLostValue.ToString & "," & GamesWonValue.ToString &
            "," & Replace(GradeValue, ",", ";") & "," & Replace(PartnerValue, ",", ";") & "," & Replace(Team, ",", ";")

    End Function

    Public Function ToCSVHeader() As String
        ' Fifteen columns, in the same order as the values ToCSV writes.
        Return "PlayerID,Rank,FirstName,Lastname,PlayName,Ability,Active,DoB,Email,Played,Lost,Won,Grade,Partner,Team"
    End Function


    ''' <summary>
    ''' Copies every settable property from FromPlayer through the setters, so each raises
    ''' PropertyChanged on this player. With PlayName and PlayerID copied, the two carry the same
    ''' Equals key and hash code.
    ''' </summary>
    Public Sub Clone(ByRef FromPlayer As PlayerClass)
        With FromPlayer
            Me.PlayerID = .PlayerID
            Me.Ability = .Ability
            Me.Captain = .Captain
            Me.DateCreated = .DateCreated
            Me.DateOfBirth = .DateOfBirth
            Me.Email = .Email
            Me.FirstName = .FirstName
            Me.Grade = .Grade
            Me.LastName = .LastName
            Me.Notes = .Notes
            Me.Partner = .Partner
            Me.PlayName = .PlayName
            Me.Photo = .Photo
            Me.PreferNot = .PreferNot
            Me.ReportOn = .ReportOn
            Me.Team = .Team
            Me.Year = .Year
            Me.GamesLost = .GamesLost
            Me.GamesWon = .GamesWon
            Me.PointsFor = .PointsFor
            Me.PointsAgainst = .PointsAgainst
            Me.SessionCount = .SessionCount
            Me.Rank = .Rank
            Me.Tourney = .Tourney
            Me.Win100 = .Win100
            Me.CurrentSessionID = .CurrentSessionID
            Me.QueuePriority = .QueuePriority
            Me.Active = .Active
            Me.Registered = .Registered
            Me.Available = .Available
            Me.Priority = .Priority
            Me.Tagged = .Tagged
            Me.Playing = .Playing
        End With
    End Sub

    ''' <summary>
    ''' Puts the rating back at the new-player midpoint of 50 and zeroes the game counters, Rank,
    ''' Tourney and Win100, leaving profile, flags and CurrentSessionID as they are.
    ''' </summary>
    Public Sub ResetStats()
        Me.Ability = 50
        Me.GamesLost = 0
        Me.GamesWon = 0
        Me.PointsFor = 0
        Me.PointsAgainst = 0
        Me.SessionCount = 0
        Me.Rank = 0
        Me.Tourney = 0
        Me.Win100 = 0
    End Sub

#Region "Interface Requirement Match by Name"

    ' IEquatable Interface requirement to have equals
    ' and gethashcode functions to search for items in a list
    ' we want to base the key on playname and PlayerID
    ' https://msdn.microsoft.com/en-us/library/ms131187.aspx


    'NOTE: in general, if you are overriding Equals() you also need to override GetHashCode(). The default GetHashCode() appears to work differently than the default Equals

    Public Overrides Function Equals(Obj As Object) As Boolean
        If Obj Is Nothing Then
            Return False
        End If

        ' TryCast yields Nothing for any other type, so comparing with a non-player returns False
        ' instead of throwing.
        Dim Partobj As PlayerClass = TryCast(Obj, PlayerClass)
        If Partobj Is Nothing Then
            Return False
        Else
            Return [Equals](Partobj)
        End If
    End Function
    Public Overloads Function Equals(other As PlayerClass) As Boolean Implements IEquatable(Of PlayerClass).Equals
        If other Is Nothing Then
            Return False
        End If
        ' Two players with the same PlayName and PlayerID are equal, so new players that have no
        ' PlayName yet stay apart. List Contains, IndexOf and Remove rely on this.
        Return (Me.PlayName.Equals(other.PlayName) AndAlso Me.PlayerID = other.PlayerID)
    End Function

    ''' <summary>
    ''' Culture-sensitive string comparison with the shape of a Comparison(Of String), returning
    ''' negative, zero or positive.
    ''' </summary>
    Public Function SortByNameAscending(ByVal name1 As String, ByVal name2 As String) As Integer
        Return name1.CompareTo(name2)
    End Function

    ''' <summary>
    ''' Lets List(Of PlayerClass).Sort() with no comparer order players by PlayName under the
    ''' current culture. The order ignores PlayerID, so two players can sort as equal without being
    ''' Equal.
    ''' </summary>
    Public Function CompareTo(comparePart As PlayerClass) As Integer Implements IComparable(Of PlayerClass).CompareTo
        ' A null value means that this object is greater.
        If comparePart Is Nothing Then
            Return 1
        Else
            Return Me.PlayName.CompareTo(comparePart.PlayName)
        End If
    End Function

    ''' <summary>
    ''' Equal players share a PlayerID and so a hash code; players with the same ID but different
    ''' names share a bucket and are told apart by Equals.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return PlayerID
    End Function

#End Region

End Class
