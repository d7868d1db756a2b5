' Fills a TV show detail panel from a TMDbLib TvShow. ShowInfo stores the show in a field and then
' calls one fill routine per section, and each routine reads that stored show. A section with no
' data collapses its group box, so the layout depends on what the show carries. Most routines
' catch their own exceptions and pass them to ShowError, so one failing section does not stop the
' rest. Double-clicking a company or network entry opens a company window, passing the entry's Tag
' as its id.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls

Imports TmdbInfo.modCommon
Imports TmdbInfo.clsError
Imports TmdbInfo.clsCountries
Imports TMDbLib.Objects.Companies
Imports TMDbLib.Objects.Languages
Imports TMDbLib.Objects.TvShows

Public Class ucTvInfo

  ''' <summary>
  ''' Shared state for every fill routine, so it must be assigned before any of them runs.
  ''' </summary>
  Private m_Info As TvShow

  Public Sub ShowInfo(ByVal DetailInfo As TvShow)

    Try

      ' Must come first, because the routines below take no parameter and read this field.
      m_Info = DetailInfo

      OriginalTitle()
      AlternativeTitles()
      Genres()
      Homepage()
      ProductionCompanies()
      Status()
      SpokenLanguages()
      ' Overview and WhereWatch have no handler of their own. If Overview throws, the catch below
      ' skips Tagline, Keywords, CreatedBy and WhereWatch.
      Overview()
      Tagline()
      Keywords()
      CreatedBy()
      WhereWatch()

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub AlternativeTitles()

    Try

      Dim lList = m_Info.AlternativeTitles.Results

      If lList.Count > 0 Then

        Dim lTitles As New List(Of String)
        For Each altTitle In lList
          ' Each entry becomes "Title (country name)", and the entries are joined one per line.
          lTitles.Add($"{altTitle.Title} ({GetCountryName(altTitle.Iso_3166_1)})")
        Next

        txtAltTitels.Text = String.Join(vbNewLine, lTitles.ToArray)

      Else
        gbAltTitles.Visibility = Windows.Visibility.Collapsed
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub CreatedBy()

    Try

      If m_Info.CreatedBy.Count > 0 Then

        Dim lNames As New List(Of String)
        For Each c In m_Info.CreatedBy
          lNames.Add(c.Name)
        Next

        txtCreatedBy.Text = String.Join(vbNewLine, lNames.ToArray)

      Else
        gbCreatedBy.Visibility = Windows.Visibility.Collapsed
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub Genres()

    Try

      Dim lList = m_Info.Genres

      If lList.Count > 0 Then

        Dim lGenres As New List(Of String)
        For Each g In lList
          lGenres.Add(g.Name)
        Next

        txtGenres.Text = String.Join(", ", lGenres.ToArray)

      Else
        gbGenres.Visibility = Windows.Visibility.Collapsed
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub


  ''' <summary>
  ''' Fetches the full language list from the client on every call and waits on its Result. It then
  ''' searches the list linearly for the ISO 639-1 code. It returns "???" when no code matches or
  ''' when the fetch fails.
  ''' </summary>
  Private Function GetLanguage(ByVal Iso As String) As String

    Dim sDef As String = "???"

    Try

      Dim lLanguages As List(Of Language)
      lLanguages = g_Client.GetLanguagesAsync.Result

      For Each lang In lLanguages

        If lang.Iso_639_1 = Iso Then
          sDef = lang.EnglishName
          Exit For
        End If

      Next

    Catch ex As Exception
      ShowError(ex)
    End Try

    Return sDef

  End Function

  Private Sub Homepage()

    Try

      ' A null or empty homepage collapses only the text, not a group box.
      If m_Info.Homepage Is Nothing OrElse m_Info.Homepage = String.Empty Then
        txtHomepage.Visibility = Windows.Visibility.Collapsed
      Else
        ' RelativeOrAbsolute lets a value without a scheme still build a Uri for the hyperlink.
        hlink.NavigateUri = New Uri(m_Info.Homepage, UriKind.RelativeOrAbsolute)
        txtHomepage.Text = m_Info.Homepage
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub hlink_Click(sender As Object, e As RoutedEventArgs) Handles hlink.Click

    Try

      Dim Target As Uri = Nothing
      ' Re-parses the shown text as an absolute Uri and opens it only for http or https. Any other
      ' value is ignored without a message.
      If Uri.TryCreate(txtHomepage.Text, UriKind.Absolute, Target) AndAlso
         (Target.Scheme = Uri.UriSchemeHttp OrElse Target.Scheme = Uri.UriSchemeHttps) Then
        Process.Start(Target.AbsoluteUri)
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub Keywords()

    Try

      If m_Info.Keywords.Results.Count > 0 Then

        Dim lList As New List(Of String)
        For Each k In m_Info.Keywords.Results
          lList.Add(k.Name)
        Next

        txtKeywords.Text = String.Join(", ", lList.ToArray)

      Else
        gbKeywords.Visibility = Windows.Visibility.Collapsed
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub OriginalTitle()

    Try

      ' The original name shows only when it is present and differs from Name. A show whose two
      ' names match has this group collapsed.
      If Not m_Info.OriginalName Is Nothing AndAlso m_Info.OriginalName <> String.Empty AndAlso m_Info.OriginalName <> m_Info.Name Then
        txtOriginalTitle.Text = m_Info.OriginalName
      Else
        gbOriginalTitle.Visibility = Windows.Visibility.Collapsed
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub


  Private Sub Overview()

    txtOverview.Text = m_Info.Overview

  End Sub


  Private Sub ProductionCompanies()

    Try

      ' Items are appended to lstCompanies and never cleared here, so calling ShowInfo a second
      ' time adds duplicates.
      Dim lCompanies = m_Info.ProductionCompanies


      If lCompanies.Count > 0 Then

        For Each company In lCompanies
          Dim lbit As New ListBoxItem
          ' A company's Tag is its numeric Id, and its country code is resolved to a name.
          lbit.Content = $"{company.Name} ({GetCountryName(company.OriginCountry)})"
          lbit.Tag = company.Id
          lstCompanies.Items.Add(lbit)
        Next

      End If

      If m_Info.Networks.Count > 0 Then

        For Each network In m_Info.Networks
          Dim lbit As New ListBoxItem
          ' A network's country is shown as the raw code, and its Tag gets an "MW" prefix. For
          ' example, network id 49 becomes "MW49", which keeps it distinct from company 49.
          lbit.Content = $"Network: {network.Name} ({network.OriginCountry})"
          lbit.Tag = $"MW{network.Id}"
          lstCompanies.Items.Add(lbit)
        Next

      End If


    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub SpokenLanguages()

    Try

      If m_Info.Languages.Count > 0 Then

        Dim lLang As New List(Of String)
        For Each l In m_Info.Languages
          ' Codes are lowercased before the lookup in GetLanguage.
          lLang.Add(GetLanguage(l.ToLower))
        Next

        txtLanguage.Text = String.Join(", ", lLang.ToArray)

      Else
        gbLanguage.Visibility = Windows.Visibility.Collapsed
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub


  Private Sub Status()

    Try

      Dim sb As New StringBuilder
      ' Builds text such as "Ended. <first> to <last>". With a first air date but no last one, the
      ' text ends in "to ".
      sb.Append(m_Info.Status & ". ")

      If m_Info.FirstAirDate.HasValue Then
        sb.Append(m_Info.FirstAirDate.Value.ToShortDateString & " to ")

        If m_Info.LastAirDate.HasValue Then
          sb.Append(m_Info.LastAirDate.Value.ToShortDateString)
        End If

      End If

      txtStatus.Text = sb.ToString
      txtVote.Text = $"Vote average: {m_Info.VoteAverage} ({m_Info.VoteCount} votes)"

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub Tagline()

    Try

      txtTagline.Text = m_Info.Tagline

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub WhereWatch()

    Watch.ShowTvProviders(m_Info.Id)

  End Sub

  Private Sub lstCompanies_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstCompanies.MouseDoubleClick

    ' Returns early when nothing is selected.
    If lstCompanies.SelectedIndex < 0 Then Return

    Dim lbit As ListBoxItem = lstCompanies.SelectedItem

    If lbit.Tag Is Nothing Then Return

    ' CStr turns either the integer company Id or the "MW…" network string into the id that
    ' winCompany receives.
    Dim lCompanyId = CStr(lbit.Tag)

    Dim w As New winCompany(lCompanyId)
    ' The owning window is passed through Tag.
    w.Tag = Window.GetWindow(Me)


    ' A setting chooses between a modal and a modeless company window.
    If clsSettings.UseDialog Then
      w.ShowDialog()
    Else
      w.Show()
    End If

  End Sub
End Class
