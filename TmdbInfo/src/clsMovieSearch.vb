' Runs a movie title search through the shared g_Client, filters each hit, fetches full details
' for the hits it keeps and fills a shared DataTable with them. Listeners get the result through
' the SearchDone event as a view sorted newest first. Initialize must run before Search, because
' Search clears and fills m_DataTable but never creates it. The search loop runs on a worker task
' and checks g_Abort, so setting it stops the loop early. A stopped search still raises
' SearchDone, with Success False and whatever rows were gathered so far.
Imports TMDbLib.Client
Imports TMDbLib.Objects.General
Imports TMDbLib.Objects.Movies
Imports TMDbLib.Objects.Search

Public Class clsMovieSearch

    Public Shared Event SearchDone(Success As Boolean, View As DataView)

    ''' <summary>
    ''' Each detail fetch in Search asks for credits, which GetDirector reads, and for release
    ''' dates.
    ''' </summary>
    Private Const cMovieMethods As MovieMethods = MovieMethods.Credits Or MovieMethods.ReleaseDates

    ''' <summary>
    ''' One table is shared by all searches and is cleared at the start of each Search, so the view
    ''' handed out by an earlier SearchDone also shows the new rows.
    ''' </summary>
    Private Shared m_DataTable As DataTable

    Public Shared Sub Initialize()
        Try
            m_DataTable = New DataTable

            Dim colID As New DataColumn("ID")
            Dim colTitle As New DataColumn("Title")
            ' ProdYear is typed Int32 so that the DESC sort in Search orders years numerically; a
            ' movie without a release date gets 0 and sorts last.
            Dim colProdYear As New DataColumn("ProdYear", Type.GetType("System.Int32"))
            Dim colDirector As New DataColumn("Director")
            Dim colGenres As New DataColumn("Genres")

            m_DataTable.Columns.Add(colID)
            m_DataTable.Columns.Add(colTitle)
            m_DataTable.Columns.Add(colProdYear)
            m_DataTable.Columns.Add(colDirector)
            m_DataTable.Columns.Add(colGenres)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when any genre id of the hit maps to a name listed in
    ''' clsGenres.ExcludedMovieGenres, or when the hit has no genres (null or empty list) and
    ''' "Unclassified" is listed. The loop does not stop at the first match, so every id is looked
    ''' up. If an exception occurs, the error is shown and the value found so far is returned.
    ''' </summary>
    Private Shared Function ExcludedByGenre(Movie As SearchMovie) As Boolean
        Dim ExcludeThis As Boolean = False
        Try
            If Movie.GenreIds IsNot Nothing Then
                For Each Id As Integer In Movie.GenreIds
                    Dim StrGenre As String = clsGenres.GetMovieGenreByID(Id)
                    If clsGenres.ExcludedMovieGenres.ContainsKey(StrGenre) Then ExcludeThis = True
                Next
                If Movie.GenreIds.Count = 0 Then
                    If clsGenres.ExcludedMovieGenres.ContainsKey("Unclassified") Then ExcludeThis = True
                End If
            Else
                If clsGenres.ExcludedMovieGenres.ContainsKey("Unclassified") Then ExcludeThis = True
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return ExcludeThis
    End Function

    ''' <summary>
    ''' Collects the names of crew members whose Job is exactly "Director", in credit order. A
    ''' fourth director adds "et al." and ends the scan, so directors A, B, C, D, E give "A, B, C,
    ''' et al.", exactly three give "A, B, C", and none give an empty string.
    ''' </summary>
    Private Shared Function GetDirector(movie As Movie) As String
        Dim Result As String = String.Empty
        Try
            Dim director As New List(Of String)
            For Each crewMember As Crew In movie.Credits.Crew
                If crewMember.Job = "Director" Then
                    If director.Count = 3 Then
                        director.Add("et al.")
                        Exit For
                    Else
                        director.Add(crewMember.Name)
                    End If
                End If
            Next
            Result = String.Join(", ", director.ToArray)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Genre names are joined with ", " in the order the details list them; after an exception the
    ''' result stays empty.
    ''' </summary>
    Private Shared Function GetGenres(movie As Movie) As String
        Dim Result As String = String.Empty
        Try
            Dim genres As New List(Of String)
            For Each genre As Genre In movie.Genres
                genres.Add(genre.Name)
            Next
            Result = String.Join(", ", genres.ToArray)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Because this is an Async Sub, callers cannot await it and learn of completion only through
    ''' SearchDone. TitlePart is lower-cased once so that it compares with the lower-cased hit
    ''' titles.
    ''' </summary>
    Public Shared Async Sub Search(TitlePart As String, Selector As clsSelection.eSelector)
        Try
            Dim Selected As Boolean = False
            g_Abort = False
            m_DataTable.Rows.Clear()
            TitlePart = TitlePart.ToLower

            ' The paging and detail requests block on .Result inside Task.Run, which keeps the
            ' network waits off the calling thread; rows are added to m_DataTable from that worker
            ' thread.
            Await Task.Run(
                Sub()
                    ' At most 40 pages are read. The loop also ends once the page number passes
                    ' container.TotalPages: with 3 total pages, page 4 is requested and then the
                    ' loop exits.
                    For page As Integer = 1 To 40
                        If g_Abort Then Exit For
                        Dim container As SearchContainer(Of SearchMovie) = g_Client.SearchMovieAsync(TitlePart, page, True, 0, Nothing, 0, Nothing).Result
                        If page > container.TotalPages Then Exit For

                        For SearchHitCount = 0 To container.Results.Count - 1
                            If g_Abort Then Exit For

                            Dim Movie As SearchMovie = container.Results(SearchHitCount)
                            Dim StrMovie As String = Movie.Title.ToLower

                            'Test the best match
                            Selected = clsSelection.Selected(StrMovie, TitlePart, Selector, Movie.OriginalTitle)
                            ' The genre and adult checks can only clear Selected, so they override
                            ' a positive title match.
                            If ExcludedByGenre(Movie) Then Selected = False

                            'Note this code regarding adult movies!
                            If Movie.Adult = True AndAlso clsSettings.AllowAdultTitles = False Then
                                Selected = False
                            End If

                            'Add movie to datatable:
                            If (Selected = True) Then
                                ' A second request is made for each kept hit; ID comes from the
                                ' search hit, while Title, year, directors and genres come from
                                ' the details.
                                Dim result As Movie = g_Client.GetMovieAsync(Movie.Id, cMovieMethods, Nothing).Result
                                If result Is Nothing = False Then
                                    Dim ProdYear As Integer = 0
                                    If result.ReleaseDate IsNot Nothing Then ProdYear = result.ReleaseDate.Value.Year
                                    Dim dr As DataRow = m_DataTable.NewRow
                                    dr.Item("ID") = Movie.Id
                                    dr.Item("Title") = result.Title
                                    dr.Item("ProdYear") = ProdYear
                                    dr.Item("Director") = GetDirector(result)
                                    dr.Item("Genres") = GetGenres(result)
                                    m_DataTable.Rows.Add(dr)
                                End If
                            End If
                        Next
                    Next
                End Sub)

            ' This is the table's DefaultView, so rows added by a later Search show up in it too.
            Dim dv As DataView = m_DataTable.DefaultView
            dv.Sort = "ProdYear DESC"
            RaiseEvent SearchDone(Not g_Abort, dv)
            ' The flag is cleared after reporting so that it stays false between searches.
            g_Abort = False

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
