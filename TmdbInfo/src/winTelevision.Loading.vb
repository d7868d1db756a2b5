' Loads a show's seasons and, in prescreen mode, the cast and crew of every episode, and handles
' keys, resizing and episode check boxes. LoadSeasons fetches each season on a worker thread into
' m_Seasons, lists them, then starts LoadDataTables when m_PreScreening is set. LoadDataTables
' walks every episode on a worker thread, fills the tables through AddEpisodeHeaders,
' AddEpisodeCast and AddEpisodeCrew, and ends with CountSeasonOccurances. m_Cts exists only during
' that walk, so Escape on the seasons tab cancels it then and closes the window otherwise.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports TMDbLib.Client
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.TvShows

Partial Public Class winTelevision

  ''' <summary>
  ''' Async Sub, so the caller continues at the first Await and errors are reported here rather than
  ''' returned.
  ''' </summary>
  Private Async Sub LoadDataTables()

    Try

      '
      ' Clear Cast/Crew Tables
      '
      m_CastDataTable.Rows.Clear()
      m_CrewDataTable.Rows.Clear()

      ' Progress Indicator
      '
      Dim progress As IProgress(Of String) = New Progress(Of String)(Sub(value As String) txtName.Text = value)

      '
      ' Setup background worker
      '
      m_Cts = New CancellationTokenSource
      m_Token = m_Cts.Token

      '
      ' Prescreen all episodes of all seasons
      '
      Await Task.Run(Sub()

                       '
                       ' Loop through all seasons
                       '
                       For s = 0 To m_Seasons.Count - 1

                         Dim Season = m_Seasons.Values(s)

                         '
                         ' Loop through all episodes, get cast/crew
                         '
                         For Ep = 0 To Season.Episodes.Count - 1

                           '
                           ' Check for cancellation (esc pressed)
                           '
                           m_Token.ThrowIfCancellationRequested()

                           Dim Episode = g_Client.GetTvEpisodeAsync(m_ShowID, Season.SeasonNumber, Season.Episodes(Ep).EpisodeNumber, TvEpisodeMethods.Credits).Result
                           progress.Report($"Loading Cast & Crew for Season {Season.SeasonNumber}, Episode {Season.Episodes(Ep).EpisodeNumber}")

                           '
                           ' Build lists of Cast/Crew for current episode
                           '
                           AddEpisodeHeaders(Episode, s, Ep)

                           AddEpisodeCast(s, Ep, Episode.Credits.Cast)
                           ' Guest stars go into the same cast table as the regular cast.
                           AddEpisodeCast(s, Ep, Episode.Credits.GuestStars)

                           AddEpisodeCrew(s, Ep, Episode.Credits.Crew)

                         Next

                       Next

                       '
                       ' Get occurrences.
                       '
                       CountSeasonOccurances(m_Seasons.Count)

                     End Sub)

      txtName.Text = $"PreScreening  {m_SearchedPerson}"
      lstSeasons.IsEnabled = True

    Catch oce As OperationCanceledException
      txtName.Text = $"PreScreening of {m_SearchedPerson} cancelled"
      ' With prescreen mode off, later single-episode loads clear the tables first.
      m_PreScreening = False
      lstSeasons.IsEnabled = True
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

    ' Dropping the source makes Escape close the window again.
    m_Cts = Nothing
    m_Token = Nothing

  End Sub

  ''' <summary>
  ''' Fetches every season with credits on a worker thread; ListSeasons then runs on the UI thread,
  ''' where the code after the Await resumes.
  ''' </summary>
  Private Async Sub LoadSeasons(DetailTV As TvShow)

    Try

      Await Task.Run(Sub()

                       '
                       ' Get all seasons
                       '
                       Dim Seasons As List(Of SearchTvSeason) = DetailTV.Seasons
                       For Each bSeason In Seasons

                         '
                         ' Load all Season information
                         '
                         Dim Season = g_Client.GetTvSeasonAsync(m_ShowID, bSeason.SeasonNumber, TvSeasonMethods.Credits).Result
                         ' SortedList.Add throws on a repeated season number; that surfaces
                         ' through the Await, is shown by clsError, and ListSeasons is skipped.
                         m_Seasons.Add(Season.SeasonNumber, Season)

                       Next

                     End Sub)

      '
      ' Show loaded seasons on List
      '
      ListSeasons()

      If m_PreScreening Then
        LoadDataTables()
      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Sets txtLoadStatus from any thread; Background priority lets pending input and rendering go
  ''' first, and Invoke waits until the text is set.
  ''' </summary>
  Private Sub ShowLoadStatus(Status As String)

    Me.Dispatcher.Invoke(DispatcherPriority.Background, Sub()
                                                          txtLoadStatus.Text = Status
                                                        End Sub)

  End Sub

  Private Sub winTelevision_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp

    Try

      If e.Key = Key.Escape Then
        If tabMain.SelectedItem Is tabSeasons Then

          '
          ' Close, or cancel a running prescreen
          '
          If m_Cts Is Nothing Then
            Me.Close()
          Else
            m_Cts.Cancel()
          End If
        Else
          SelectPreviousTab()
        End If
      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  Private Sub winTelevision_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged

    Try

      ' Both panels get the window height less the cast grid's top and bottom margins and 120; a
      ' 900 high window with margins of 10 and 10 gives 760.
      Dim NewHeight As Double = Me.ActualHeight - grdCast.Margin.Top - grdCast.Margin.Bottom - 120
      dpCast.SetValue(FrameworkElement.HeightProperty, NewHeight)
      dpCrew.SetValue(FrameworkElement.HeightProperty, NewHeight)

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

#Region "Private Subs"

  Private Sub btnClearFlags_Click(sender As Object, e As RoutedEventArgs) Handles btnClearFlags.Click

    ClearFlags()

  End Sub

  Private Sub btnFlagAll_Click(sender As Object, e As RoutedEventArgs) Handles btnFlagAll.Click

    Try

      For Each lbi As ListBoxItem In lstEpisodes.Items
        CType(lbi.Content, CheckBox).IsChecked = True
      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  Private Sub ClearFlags()

    Try

      For Each lbi As ListBoxItem In lstEpisodes.Items
        CType(lbi.Content, CheckBox).IsChecked = False
      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' After clearing all, checks episodes from the first through the selected one inclusive.
  ''' </summary>
  Private Sub cmnuFlagAbove_Click(sender As Object, e As RoutedEventArgs) Handles cmnuFlagAbove.Click

    Try

      If lstEpisodes.SelectedIndex < 0 Then Return

      ClearFlags()

      Dim iSelected As Integer = lstEpisodes.SelectedIndex

      For x = 0 To iSelected
        CType(CType(lstEpisodes.Items(x), ListBoxItem).Content, CheckBox).IsChecked = True
      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  Private Sub cmnuFlagBelow_Click(sender As Object, e As RoutedEventArgs) Handles cmnuFlagBelow.Click

    Try

      If lstEpisodes.SelectedIndex < 0 Then Return

      ClearFlags()

      Dim iSelected As Integer = lstEpisodes.SelectedIndex

      ' Checks from the selected episode through the last one inclusive.
      For x = iSelected To lstEpisodes.Items.Count - 1
        CType(CType(lstEpisodes.Items(x), ListBoxItem).Content, CheckBox).IsChecked = True
      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

#End Region ' Private Subs

End Class
