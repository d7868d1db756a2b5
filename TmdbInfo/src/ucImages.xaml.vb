' Fetches image lists from TMDb through the shared g_Client and hands their file paths to
' ucImageBrowser controls. Movies and TV shows share one flow: show the tab layout, wait for the
' request, refill three member lists, then pass them to the Backdrops, Posters and Logos browsers.
' People take a separate flow that shows the Profiles browser and builds a new list on each call.
Imports TMDbLib.Objects.General
Imports System.Threading 'for cancellation token
Imports System.Windows.Controls
Imports TMDbLib.Objects.Movies
Imports System.Windows
Imports TMDbLib.Objects.People
Imports TMDbLib.Objects.TvShows
Public Class ucImages
    ''' <summary>
    ''' Reused across calls, and each browser keeps this same instance, so clearing it also changes
    ''' what that browser reads until its LoadList runs again.
    ''' </summary>
    Private BackdropList As New List(Of String)
    Private LogoList As New List(Of String)
    Private PosterList As New List(Of String)

    Public Sub ShowMovieImages(ByVal MovieID As Integer)
        Try
            Dim images As ImagesWithId

            SelectBrowsers(False)

            ' .Result blocks the calling thread until TMDb answers, and a failed request surfaces
            ' as an exception caught below.
            images = g_Client.GetMovieImagesAsync(MovieID, CancellationToken.None).Result
            ' The lists are filled before the browsers load them, so each browser starts at the
            ' first current entry.
            LoadList(images.Logos, LogoList)
            LoadList(images.Backdrops, BackdropList)
            LoadList(images.Posters, PosterList)

            Backdrops.LoadList(BackdropList)
            Posters.LoadList(PosterList)
            Logos.LoadList(LogoList)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Sub ShowTvImages(ByVal TvShowID As Integer)
        Try
            Dim images As ImagesWithId

            SelectBrowsers(False)

            ' Same flow as ShowMovieImages, using the TV show endpoint.
            images = g_Client.GetTvShowImagesAsync(TvShowID, Nothing, Nothing, CancellationToken.None).Result
            LoadList(images.Logos, LogoList)
            LoadList(images.Backdrops, BackdropList)
            LoadList(images.Posters, PosterList)

            Backdrops.LoadList(BackdropList)
            Posters.LoadList(PosterList)
            Logos.LoadList(LogoList)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Sub ShowPersonImages(ByVal PersonID As Integer)
        Try
            Dim URLlist As List(Of String)
            Dim images As ProfileImages

            SelectBrowsers(True)
            ' A fresh list on every call, so Profiles never shares it with later calls.
            URLlist = New List(Of String)

            images = g_Client.GetPersonImagesAsync(PersonID, CancellationToken.None).Result
            For Each item In images.Profiles
                URLlist.Add(item.FilePath)
            Next item

            Profiles.LoadList(URLlist)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub LoadList(ByVal Images As List(Of ImageData), ByVal URLlist As List(Of String))
        Try
            ' Cleared first so paths from the previous title don't remain.
            URLlist.Clear()
            For Each item In Images
                URLlist.Add(item.FilePath)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub SelectBrowsers(ByVal IsPerson As Boolean)
        Try
            ' Person results hold only profile images, so the tab layout is hidden.
            If IsPerson Then
                tabMain.Visibility = Visibility.Collapsed
                Profiles.Visibility = Visibility.Visible
            Else
                tabMain.Visibility = Visibility.Visible
                Profiles.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
