' Holds TMDb movie and TV genre lists and the user's sets of genres to exclude, all in shared
' fields. Initialize must run first: it fetches both genre lists, builds an ID-to-name map and a
' name list for each, and then loads any saved exclusions from JSON files under the user's
' application data folder. The Add and Remove methods change the exclusion lists only in memory.
' SaveExclusionLists writes both lists back to their files.
Imports TMDbLib.Objects.General

Public Class clsGenres

#Region "Declarations"
    Private Const mc_MovieExclusionFile As String = "MovieGenreExclusions.json"
    Private Const mc_TvExclusionFile As String = "TvGenreExclusions.json"
    ''' <summary>
    ''' The path ends with a backslash, so appending a file name gives a full file path.
    ''' </summary>
    Private Shared m_DataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\PellaRa\TmdbInfo2\"
    Public Shared ExcludedMovieGenres As SortedList(Of String, String)
    Public Shared ExcludedTvGenres As SortedList(Of String, String)
    Public Shared MovieGenreList As SortedList(Of String, String)
    Private Shared m_MovieGenresById As SortedList(Of Integer, String)
    Private Shared m_TvGenresById As SortedList(Of Integer, String)
    Public Shared TvGenreList As SortedList(Of String, String)
#End Region 'Declarations

#Region "AddGenreExclusion()"
    Public Shared Sub AddMovieGenreExclusion(Exclusion As String)
        Try
            ' Each exclusion is stored with the genre name as both key and value; adding a name
            ' already present does nothing, and so does removing a name that is absent.
            If Not ExcludedMovieGenres.ContainsKey(Exclusion) Then
                ExcludedMovieGenres.Add(Exclusion, Exclusion)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Public Shared Sub AddTvGenreExclusion(Exclusion As String)
        Try
            If Not ExcludedTvGenres.ContainsKey(Exclusion) Then
                ExcludedTvGenres.Add(Exclusion, Exclusion)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
#End Region 'AddGenreExclusion()

#Region "GetMovieGenreByID()"
    Public Shared Function GetMovieGenreByID(GenreID As Integer) As String
        GetMovieGenreByID = String.Empty
        Try
            ' An unknown ID returns an empty string. Called before Initialize, the map is Nothing,
            ' so the exception is reported and the empty string is still returned.
            If m_MovieGenresById.ContainsKey(GenreID) Then GetMovieGenreByID = m_MovieGenresById(GenreID)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Function
#End Region 'GetMovieGenreByID()

#Region "GetTvGenreByID()"
    Public Shared Function GetTvGenreByID(GenreID As Integer) As String
        GetTvGenreByID = String.Empty
        Try
            If m_TvGenresById.ContainsKey(GenreID) Then GetTvGenreByID = m_TvGenresById(GenreID)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Function
#End Region 'GetTvGenreByID()

#Region "Initialize()"
    Public Shared Sub Initialize()
        Try
            'Collections
            m_MovieGenresById = New SortedList(Of Integer, String)
            MovieGenreList = New SortedList(Of String, String)
            ExcludedMovieGenres = New SortedList(Of String, String)
            m_TvGenresById = New SortedList(Of Integer, String)
            TvGenreList = New SortedList(Of String, String)
            ExcludedTvGenres = New SortedList(Of String, String)

            'Movie genres
            Dim genres As List(Of Genre) = g_Client.GetMovieGenresAsync().Result
            For Each Item In genres
                m_MovieGenresById.Add(Item.Id, Item.Name)
                MovieGenreList.Add(Item.Name, Item.Name)
            Next
            ' "Unclassified" goes only into the name lists and not the ID maps, so it can be
            ' offered and excluded but is never returned for an ID.
            MovieGenreList.Add("Unclassified", "Unclassified")

            'Tv genres
            Dim tvgenres As List(Of Genre) = g_Client.GetTvGenresAsync().Result
            For Each Item In tvgenres

                ' SortedList.Add throws on a duplicate key; the Catch then reports the error and
                ' the remaining genres and exclusions are not loaded.
                m_TvGenresById.Add(Item.Id, Item.Name)
                TvGenreList.Add(Item.Name, Item.Name)
            Next
            TvGenreList.Add("Unclassified", "Unclassified")
            ' Runs last, so saved exclusion lists replace the empty ones created above.
            LoadExclusionLists()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
#End Region 'Initialize()

#Region "RemoveMovieGenreExclusion()"
    Public Shared Sub RemoveMovieGenreExclusion(Exclusion As String)
        Try
            If ExcludedMovieGenres.ContainsKey(Exclusion) = True Then
                ExcludedMovieGenres.Remove(Exclusion)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Public Shared Sub RemoveTvGenreExclusion(Exclusion As String)
        Try
            If ExcludedTvGenres.ContainsKey(Exclusion) = True Then
                ExcludedTvGenres.Remove(Exclusion)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
#End Region 'RemoveMovieGenreExclusion()

#Region "SaveExclusionLists()"
    ''' <summary>
    ''' Overwrites both files with the current lists. It relies on the folder that
    ''' LoadExclusionLists creates.
    ''' </summary>
    Public Shared Sub SaveExclusionLists()
        Try
            Dim FilePath As String = m_DataPath & mc_MovieExclusionFile
            Dim content = Newtonsoft.Json.JsonConvert.SerializeObject(ExcludedMovieGenres)
            IO.File.WriteAllText(FilePath, content)

            FilePath = m_DataPath & mc_TvExclusionFile
            content = Newtonsoft.Json.JsonConvert.SerializeObject(ExcludedTvGenres)
            IO.File.WriteAllText(FilePath, content)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
#End Region 'SaveExclusionLists()

#Region "LoadExclusionLists()"
    Private Shared Sub LoadExclusionLists()
        Try
            ' Creates the data folder on first run so SaveExclusionLists can later write into it.
            If IO.Directory.Exists(m_DataPath) = False Then IO.Directory.CreateDirectory(m_DataPath)

            Dim FilePath As String = m_DataPath & mc_MovieExclusionFile
            ' A missing file leaves the empty list from Initialize in place.
            If IO.File.Exists(FilePath) Then ExcludedMovieGenres = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SortedList(Of String, String))(IO.File.ReadAllText(FilePath))
            FilePath = m_DataPath & mc_TvExclusionFile
            If IO.File.Exists(FilePath) Then ExcludedTvGenres = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SortedList(Of String, String))(IO.File.ReadAllText(FilePath))

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
#End Region 'LoadExclusionLists()

End Class
