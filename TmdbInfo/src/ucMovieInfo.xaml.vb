' Fills a movie detail panel from a TMDbLib Movie record and handles the panel's clicks. ShowInfo
' stores the record in m_DetailMovie, then runs one filler method per section. Each filler reads
' that shared field, writes its text box or list, and collapses its group box when the data is
' empty. The click handlers later read the same field or the filled controls, so ShowInfo must run
' before any of them. Errors are passed to clsError.ShowError instead of being thrown.
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports AutoIt
Imports TMDbLib.Objects.Movies
Imports TMDbLib.Objects.General

Public Class ucMovieInfo
    Inherits UserControl

    ''' <summary>
    ''' Movie being shown. ShowInfo sets it, and every filler method and the Letterboxd handler read
    ''' it.
    ''' </summary>
    Private m_DetailMovie As Movie

    Public Sub ShowInfo(ByVal DetailMovie As Movie)
        Try
            If clsSettings.HideLetterboxd Then
                btnLetterboxd.Visibility = Visibility.Hidden
            End If
            ' Must be assigned before the filler calls below, since all of them read it. Most
            ' fillers catch their own exceptions, so a failure there leaves later sections to run.
            ' Status and WhereWatch have no handler of their own, so an exception in Status lands
            ' in the catch below and skips the calls after it.
            m_DetailMovie = DetailMovie
            AltTitles()
            Genres()
            Homepage()
            KeyWords()
            OriginalTitle()
            Overview()
            ProductionCompanies()
            ReleaseDate()
            RunTime()
            Status()
            Tagline()
            WhereWatch()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub AltTitles()
        Try
            ' A Nothing container and an empty title list both collapse the group.
            If m_DetailMovie.AlternativeTitles Is Nothing OrElse m_DetailMovie.AlternativeTitles.Titles.Count = 0 Then
                gbAltTitles.Visibility = Visibility.Collapsed
            Else
                gbAltTitles.Visibility = Visibility.Visible
                Dim Items As New List(Of String)
                For Each At In m_DetailMovie.AlternativeTitles.Titles
                    ' Each line is the title followed by the country name looked up from its
                    ' country code. The lines are joined with newlines into the text box.
                    Items.Add($"{At.Title} ({clsCountries.GetCountryName(At.Iso_3166_1)})")
                Next
                txtAltTitels.Text = String.Join(vbNewLine, Items.ToArray)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the search text from the title plus the release year when one is known. For example,
    ''' "Alien" released 1979 gives "Alien 1979"; with no date it is the bare title.
    ''' </summary>
    Private Sub btnLetterboxd_Click(sender As Object, e As RoutedEventArgs) Handles btnLetterboxd.Click
        Try
            Dim Year As String = Nothing
            Dim Title As String = m_DetailMovie.Title
            If m_DetailMovie.ReleaseDate.HasValue Then
                Year = m_DetailMovie.ReleaseDate.Value.Year.ToString
                Title = $"{m_DetailMovie.Title} {Year}"
            End If
            ' Opens the films page in the default browser. It then waits the configured delay so
            ' the page can load before keystrokes go to whichever window has focus.
            Process.Start("https://letterboxd.com/films/")
            AutoItX.Sleep(clsSettings.LetterboxdDelay)
            ' With send flag 0 the braces are interpreted, so this presses Tab eleven times to
            ' move focus. Flag 1 on the next line sends the title as raw text, so characters such
            ' as + or ^ are typed literally.
            AutoItX.Send("{TAB 11}", 0)
            AutoItX.Send(Title, 1)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub Genres()
        Try
            If m_DetailMovie.Genres.Count = 0 Then
                gbGenres.Visibility = Visibility.Collapsed
            Else
                gbGenres.Visibility = Visibility.Visible
                Dim Items As New List(Of String)
                For Each Genre In m_DetailMovie.Genres
                    Items.Add(Genre.Name)
                Next
                ' Names are joined with a comma and space, e.g. "Drama, Crime".
                txtGenres.Text = String.Join(", ", Items.ToArray)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub hlink_Click(sender As Object, e As RoutedEventArgs) Handles hlink.Click
        Try
            Dim Target As Uri = Nothing
            ' Only an absolute http or https address is opened; relative text or any other scheme
            ' does nothing. The address comes from the text box that Homepage fills, not from the
            ' hyperlink's NavigateUri.
            If Uri.TryCreate(txtHomepage.Text, UriKind.Absolute, Target) AndAlso
               (Target.Scheme = Uri.UriSchemeHttp OrElse Target.Scheme = Uri.UriSchemeHttps) Then
                Process.Start(Target.AbsoluteUri)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub Homepage()
        Try
            If m_DetailMovie.Homepage IsNot Nothing AndAlso m_DetailMovie.Homepage <> String.Empty Then
                ' RelativeOrAbsolute lets the Uri constructor accept any form of the string. The
                ' click handler makes its own absolute http/https check.
                hlink.NavigateUri = New Uri(m_DetailMovie.Homepage, UriKind.RelativeOrAbsolute)
                txtHomepage.Text = m_DetailMovie.Homepage
            Else
                gbHomepage.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub KeyWords()
        Try
            If m_DetailMovie.Keywords Is Nothing OrElse m_DetailMovie.Keywords.Keywords.Count = 0 Then
                gbKeywords.Visibility = Visibility.Collapsed
            Else
                gbKeywords.Visibility = Visibility.Visible
                Dim Items As New List(Of String)
                For Each Keyword In m_DetailMovie.Keywords.Keywords
                    Items.Add(Keyword.Name)
                Next
                txtKeywords.Text = String.Join(", ", Items.ToArray)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub OriginalTitle()
        Try
            ' The original title is shown only when it differs from the displayed title.
            If m_DetailMovie.Title = m_DetailMovie.OriginalTitle Then
                gbOriginalTitle.Visibility = Visibility.Collapsed
            Else
                gbOriginalTitle.Visibility = Visibility.Visible
                txtOriginalTitle.Text = m_DetailMovie.OriginalTitle
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub Overview()
        Try
            If m_DetailMovie.Overview.Length = 0 Then
                gbOverview.Visibility = Visibility.Collapsed
            Else
                gbOverview.Visibility = Visibility.Visible
                txtOverview.Text = m_DetailMovie.Overview
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub ProductionCompanies()
        Try
            If m_DetailMovie.ProductionCompanies.Count = 0 Then
                gbCompanies.Visibility = Visibility.Collapsed
            Else
                gbCompanies.Visibility = Visibility.Visible
                Dim Company As String = String.Empty
                For Each Pc In m_DetailMovie.ProductionCompanies
                    ' A company appears as "Name (Country)" when it has an origin country code,
                    ' otherwise as the name alone.
                    If Pc.OriginCountry <> String.Empty Then
                        Company = $"{Pc.Name} ({clsCountries.GetCountryName(Pc.OriginCountry)})"
                    Else
                        Company = Pc.Name
                    End If
                    Dim li As New ListBoxItem
                    li.Content = Company
                    ' The company id is kept in Tag so the double-click handler can open that
                    ' company's window.
                    li.Tag = Pc.Id
                    lstCompamies.Items.Add(li)
                Next
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub ReleaseDate()
        Try
            If Not m_DetailMovie.ReleaseDate.HasValue Then
                gbReleasDate.Visibility = Visibility.Collapsed
            Else
                gbReleasDate.Visibility = Visibility.Visible
                ' "d" is the short date pattern of the current culture.
                txtReleaseDate.Text = m_DetailMovie.ReleaseDate.Value.ToString("d")
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub RunTime()
        Try
            ' A missing or zero runtime shows "(unknown)" rather than hiding a group.
            If m_DetailMovie.Runtime Is Nothing OrElse m_DetailMovie.Runtime = 0 Then
                txtRuntime.Text = "(unknown)"
            Else
                Dim Runtime As Integer = m_DetailMovie.Runtime.Value
                ' Integer division gives the hours, and Mod gives the minutes padded to two
                ' digits. For example, 135 gives "135 minutes. (2:15)" and 65 gives "(1:05)".
                Dim Time As String = CStr(Runtime \ 60)
                Dim Minutes As String = (Runtime Mod 60).ToString("00")
                txtRuntime.Text = $"{Runtime} minutes. ({Time}:{Minutes})"
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub Status()
        ' Copied as is, with no empty check and no error handler.
        txtStatus.Text = m_DetailMovie.Status
    End Sub

    Private Sub Tagline()
        Try
            If m_DetailMovie.Tagline Is Nothing OrElse m_DetailMovie.Tagline = String.Empty Then
                gbTagline.Visibility = Visibility.Collapsed
            Else
                gbTagline.Visibility = Visibility.Visible
                txtTagline.Text = m_DetailMovie.Tagline
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub WhereWatch()
        ' Passes only the movie id; the Watch control loads the providers itself.
        Watch.ShowMovieProviders(m_DetailMovie.Id)
    End Sub

    Private Sub lstCompamies_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstCompamies.MouseDoubleClick
        Try
            If lstCompamies.SelectedIndex >= 0 Then
                ' Reads back the id that ProductionCompanies stored in Tag and turns it into a
                ' string for winCompany.
                Dim Id As String = CStr(DirectCast(lstCompamies.SelectedItem, ListBoxItem).Tag)
                Dim winCom As New winCompany(Id)
                ' The hosting window is handed to the company window through its Tag.
                winCom.Tag = Window.GetWindow(Me)
                ' The setting chooses a modal window, which blocks until closed, or a modeless
                ' one.
                If clsSettings.UseDialog Then
                    winCom.ShowDialog()
                Else
                    winCom.Show()
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
