' Collects a TV show's seasons and episodes through the shared TMDb client, keeping each episode's
' cast, crew and guest credits and flagging where a given person's name appears. The constructor
' starts Compute, which fetches the show on a worker task. For each season number it runs a
' clsSeason, which in turn runs a clsEpisode per episode. Progress is reported through
' StartedSeason and StartedEpisode, and completion through ShowDataCollected. The global g_Abort
' flag is reset at the start and checked at every level to stop early.
Imports TMDbLib.Objects.General
Imports TMDbLib.Objects.TvShows

Public Class clsTvData
    Private Const cShowMethods As TvShowMethods = TvShowMethods.AlternativeTitles Or TvShowMethods.Keywords

    Public Event ShowDataCollected(Success As Boolean)
	Public Event StartedSeason(SeasonNumber As Integer, TotalSeasons As Integer)
	Public Event StartedEpisode(EpisodeNumber As Integer, SeasonNumber As Integer, TotalSeasons As Integer, TotalEpisodes As Integer)

    Private m_Name As String
    ''' <summary>
    ''' Doubles as the season loop variable in Compute, so StartedNewEpisode can report which season
    ''' the episode progress belongs to.
    ''' </summary>
    Private m_SeasonIndex As Integer
	Private m_totalSeasons As Integer
    ''' <summary>
    ''' Keyed by season ID, and seasons that came back without an ID are left out. A duplicate ID
    ''' would make Add throw, which Compute catches and reports as failure.
    ''' </summary>
    Friend Seasons As New Dictionary(Of String, clsSeason)

    Private m_ID As String
    Friend m_Person As String

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public Sub New(ByVal ID As String, ByVal Person As String)
        m_ID = ID
        m_Person = Person
        ' Compute is Async Sub, so the constructor returns once the work is handed to a task.
        ' Results are complete only when ShowDataCollected fires.
        Compute()
    End Sub

    Private Sub StartedNewEpisode(ByVal EpNum As Integer, ByVal Total As Integer)
		' Adds the current season index and the season count to the episode progress that
		' clsSeason reports.
		RaiseEvent StartedEpisode(EpNum, m_SeasonIndex, m_totalSeasons, Total)
	End Sub

    Private Async Sub Compute()
        Try
            g_Abort = False

            Await Task.Run(Sub()
                ' Blocking on Result is acceptable here because this runs on a pool thread. A
                ' failure surfaces through the awaited task into the Catch below.
                Dim Show = g_Client.GetTvShowAsync(m_ID, cShowMethods).Result
                m_Name = Show.Name
                m_totalSeasons = Show.NumberOfSeasons
                ' Seasons are requested by number starting at 1. For a show reporting 3 seasons,
                ' the numbers are 1, 2 and 3, so season 0 is never fetched.
                For m_SeasonIndex = 1 To Show.NumberOfSeasons

					RaiseEvent StartedSeason(m_SeasonIndex, m_totalSeasons)

				    Dim S As New clsSeason
        		    AddHandler S.StartedEpisode, AddressOf StartedNewEpisode
                    S.Run(m_ID, m_SeasonIndex, m_Person)
				    ' Checked after Run, so a season cut short by an abort is not stored.
				    If g_Abort Then Exit For
				    If S.SeasonID <> String.Empty Then Seasons.Add(S.SeasonID, S)
                Next
            End Sub)

            ' An aborted run reports False even though no error occurred.
            RaiseEvent ShowDataCollected(Not g_Abort)
        Catch ex As Exception
            clsError.ShowError(ex)
            RaiseEvent ShowDataCollected(False)
        End Try
    End Sub

    Friend Class clsSeason
        Public Event StartedEpisode(EpNum As Integer, Total As Integer)

        Public Episodes As New Dictionary(Of String, clsEpisode)

        Public SeasonID As String = String.Empty
        Public SeasonName As String = String.Empty
        Public NumEpisodes As Integer
		Public HasSearchedPerson As Boolean = False
        Public SeasonNumber As Integer

        ''' <summary>
        ''' Errors are shown and swallowed here, so Compute moves on to the next season. A failed
        ''' season keeps an empty SeasonID and is not stored.
        ''' </summary>
        Public Sub Run(ShowID As String, SeasonNr As Integer, SearchedPerson As String)
            Try
                Dim Season = g_Client.GetTvSeasonAsync(ShowID, SeasonNr).Result
                If Season IsNot Nothing Then
                    Me.SeasonNumber = SeasonNr
                    SeasonID = Season.Id
                    SeasonName = Season.Name
                    NumEpisodes = Season.Episodes.Count
                    ' Each episode is requested by its own number, which need not be its position.
                    For i As Integer = 1 To Season.Episodes.Count
                        ' Reports the episode's position, not its episode number.
                        RaiseEvent StartedEpisode(i, NumEpisodes)
                        Dim E As New clsEpisode
                        E.Run(ShowID, SeasonNr, Season.Episodes(i - 1).EpisodeNumber, SearchedPerson)
                        If g_Abort Then Exit For
                        If E.EpisodeID <> String.Empty Then
                            Episodes.Add(E.EpisodeID, E)
							' The season is flagged if any stored episode contains the searched
							' name.
							If E.HasSearchedPerson Then HasSearchedPerson = True
						End If
                    Next
                End If
            Catch ex As Exception
                clsError.ShowError(ex)
            End Try
        End Sub
    End Class

    Friend Class clsEpisode
        Public CastList As New List(Of Cast)
		Public CrewList As New List(Of Crew)
        Public GuestList As New List(Of Cast)

        Public EpisodeID As String = String.Empty
        Public EpisodeName As String = String.Empty
		Public HasSearchedPerson As Boolean = False
        Public AirDate As Date?

        ''' <summary>
        ''' Fetches the episode together with its credits. HasSearchedPerson is set when a cast,
        ''' crew or guest entry's Name equals SearchedPerson. An abort stops the loops part way,
        ''' leaving the lists partial, and clsSeason then discards the episode.
        ''' </summary>
        Public Sub Run(ShowID As String, SeasonNumber As Integer, EpisodeNumber As Integer, SearchedPerson As String)
            Try
                Dim Ep = g_Client.GetTvEpisodeAsync(ShowID, SeasonNumber, EpisodeNumber, TvEpisodeMethods.Credits).Result
                If Ep IsNot Nothing Then
                    EpisodeID = Ep.Id
                    EpisodeName = Ep.Name
                    AirDate = Ep.AirDate
                    For Each Cast In Ep.Credits.Cast
                        If g_Abort Then Exit For
                        CastList.Add(Cast)
						If Cast.Name = SearchedPerson Then HasSearchedPerson = True
					Next
					For Each Crew In Ep.Credits.Crew
						If g_Abort Then Exit For
						CrewList.Add(Crew)
						If Crew.Name = SearchedPerson Then HasSearchedPerson = True
					Next
					For Each Cast In Ep.Credits.GuestStars
                        If g_Abort Then Exit For
                        GuestList.Add(Cast)
						If Cast.Name = SearchedPerson Then HasSearchedPerson = True
					Next
				End If
            Catch ex As Exception
                clsError.ShowError(ex)
            End Try
        End Sub
    End Class
End Class
