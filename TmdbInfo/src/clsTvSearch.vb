' Searches TMDb for TV shows whose name or original name passes the chosen selector, drops shows
' in excluded genres, and collects one row per kept show in a shared table. Initialize must run
' once to build the table before any Search. Each Search clears the table, pages through results
' on a worker thread, fetches full details for every selected show, and raises SearchDone with a
' view sorted newest first. The shared g_Abort flag ends the loops early, and SearchDone then
' reports failure along with the rows gathered so far.
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.TvShows
Imports TMDbLib.Objects.General


Public Class clsTvSearch

    ''' <summary>
    ''' Raised once per search; Success is False when g_Abort ended it.
    ''' </summary>
    Public Shared Event SearchDone(ByVal Success As Boolean, ByVal View As DataView)
    ''' <summary>
    ''' One table serves every search, so a new search discards the previous rows, and the view
    ''' handed out is always this table's DefaultView.
    ''' </summary>
    Private Shared m_DataTable As DataTable


    Private Shared m_Searching As Boolean = False

    Public Shared Sub Initialize()
        Try
            m_DataTable = New DataTable
            Dim ID As New DataColumn("ID")
            Dim Title As New DataColumn("Title")
            Dim ProdYear As New DataColumn("ProdYear", Type.GetType("System.Int32"))
            Dim Network As New DataColumn("Network")
            Dim Seasons As New DataColumn("Seasons", Type.GetType("System.Int32"))
            Dim Status As New DataColumn("Status")
            Dim Genres As New DataColumn("Genres")

            With m_DataTable.Columns
                .Add(ID)
                .Add(Title)
                .Add(ProdYear)
                .Add(Network)
                .Add(Seasons)
                .Add(Status)
                .Add(Genres)
            End With

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' A show is excluded when any of its genres is in the TV exclusion list. A show with no genres
    ''' is checked under the name Unclassified instead. For example, genres Drama and Reality with
    ''' Reality excluded give True.
    ''' </summary>
    Private Shared Function ExcludedByGenre(Show As SearchTv) As Boolean
        Dim Exclude As Boolean = False
        For Each gID As Integer In Show.GenreIds
            Dim g As String = clsGenres.GetTvGenreByID(gID)
            If clsGenres.ExcludedTvGenres.ContainsKey(g) Then
                Exclude = True
            End If
        Next
        If Show.GenreIds.Count = 0 Then
            If clsGenres.ExcludedTvGenres.ContainsKey("Unclassified") Then Exclude = True
        End If
        Return Exclude
    End Function

    ''' <summary>
    ''' Joins the genre names with a comma and a space, so Drama and Crime become "Drama, Crime"; an
    ''' error gives an empty string.
    ''' </summary>
    Private Shared Function GetGenres(ByVal show As TvShow) As String
        Dim ret As String = String.Empty
        Try
            Dim lst As New List(Of String)
            For Each genre As Genre In show.Genres
                lst.Add(genre.Name)
            Next
            ret = String.Join(", ", lst.ToArray)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return ret
    End Function

    Public Shared Async Sub Search(ByVal TitlePart As String, Selector As clsSelection.eSelector)
        Try
            m_DataTable.Rows.Clear()
            g_Abort = False
            m_Searching = True

            ' The search text is lowercased once here, and each show's names are lowercased below,
            ' so selection does not depend on case.
            TitlePart = TitlePart.ToLower

            ' Paging runs on a worker thread with blocking .Result calls; the Await then resumes
            ' on the calling context before the view is built and the event is raised.
            Await Task.Run(Sub()
                               ' At most 40 pages are read. The loop also stops once page passes
                               ' TotalPages, so a search with 3 pages makes 4 requests, and a
                               ' search with no results stops after the first.
                               For page As Integer = 1 To 40
                                   If g_Abort Then
                                       Exit For
                                   End If
                                   Dim container As SearchContainer(Of SearchTv) = g_Client.SearchTvShowAsync(TitlePart, page, True, 0).Result
                                   If page > container.TotalPages Then
                                       Exit For
                                   End If

                                   For cidx As Integer = 0 To container.Results.Count - 1
                                       If g_Abort Then
                                           Exit For
                                       End If
                                       Dim ShowSearch As SearchTv = container.Results(cidx)
                                       Dim Selected As Boolean

                                       Dim Title As String = ShowSearch.Name.ToLower
                                       Dim OrgTitle As String = ShowSearch.OriginalName.ToLower
                                       ' Selection is decided on the lowercased names, and genre
                                       ' exclusion then overrides it.
                                       Selected = clsSelection.Selected(Title, TitlePart, Selector, OrgTitle)
                                       If ExcludedByGenre(ShowSearch) Then
                                           Selected = False
                                       End If

                                       If Selected Then


                                           ' Each selected show costs a second request, whose
                                           ' details supply the year, network, season count,
                                           ' status and genres for the row.
                                           Dim Show As TvShow = g_Client.GetTvShowAsync(ShowSearch.Id, TvShowMethods.Undefined).Result
                                           Dim year As Integer = 0
                                           ' A show with no first air date gets year 0, and one
                                           ' with no network gets "?".
                                           If Show.FirstAirDate.HasValue Then
                                               year = Show.FirstAirDate.Value.Year
                                           End If
                                           Dim Network As String = "?"
                                           If Show.Networks.Count > 0 Then
                                               Network = Show.Networks(0).Name
                                           End If
                                           Dim Row As DataRow = m_DataTable.NewRow
                                           Row("ID") = Show.Id
                                           Row("Title") = Show.Name
                                           Row("ProdYear") = year
                                           Row("Network") = Network
                                           Row("Seasons") = Show.NumberOfSeasons
                                           Row("Status") = Show.Status
                                           Row("Genres") = GetGenres(Show)


                                           ' Only shows with at least one season are kept,
                                           ' although their details are fetched first.
                                           If Show.NumberOfSeasons > 0 Then
                                               m_DataTable.Rows.Add(Row)
                                           End If

                                       End If
                                   Next
                               Next
                           End Sub)


            m_Searching = False


            Dim DataView As DataView = m_DataTable.DefaultView

            ' ProdYear is an integer column, so the sort is numeric, and year-0 shows come last.
            DataView.Sort = "ProdYear DESC"

            RaiseEvent SearchDone(Not g_Abort, DataView)
            g_Abort = False

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
