' Shows where a movie or TV show can be watched in a chosen country, as a stack of coloured
' ucWatchType panels. A caller picks the title with ShowMovieProviders or ShowTvProviders. Each of
' these fills the country combo box once, stores the title kind and ID in the fields, fetches the
' provider results through g_Client and passes them to ShowProviders. Changing the country re-runs
' the same public method with the stored ID, so providers are fetched again on every selection
' instead of being cached.
Imports System.Windows
Imports System.Windows.Controls
Imports TMDbLib.Objects.General

Public Class ucWatch
    ''' <summary>
    ''' Holds "Movie" or "Television" once a Show method has run; the selection handler uses it to
    ''' choose which stored ID to reload.
    ''' </summary>
    Private m_Type As String = Nothing
    Private m_MovieID As Integer
    Private m_TvShowID As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub ShowMovieProviders(ByVal MovieID As Integer)
        Try

            m_Type = "Movie"
            m_MovieID = MovieID
            LoadCombo()
            ' Removing the handler before adding it keeps exactly one subscription, however many
            ' times this runs. LoadCombo runs first, so its initial SelectedIndex of 0 does not
            ' trigger a reload.
            RemoveHandler cboCountry.SelectionChanged, AddressOf cboCountry_SelectionChanged
            AddHandler cboCountry.SelectionChanged, AddressOf cboCountry_SelectionChanged

            ' .Result blocks the calling thread until the request finishes; a failure surfaces as
            ' an exception caught below.
            Dim Providers As SingleResultContainer(Of Dictionary(Of String, WatchProviders)) =
                g_Client.GetMovieWatchProvidersAsync(MovieID).Result
            ShowProviders(Providers)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Sub ShowTvProviders(ByVal TvShowID As Integer)
        Try

            m_Type = "Television"
            m_TvShowID = TvShowID
            LoadCombo()
            RemoveHandler cboCountry.SelectionChanged, AddressOf cboCountry_SelectionChanged
            AddHandler cboCountry.SelectionChanged, AddressOf cboCountry_SelectionChanged

            Dim Providers As SingleResultContainer(Of Dictionary(Of String, WatchProviders)) =
                g_Client.GetTvShowWatchProvidersAsync(TvShowID).Result
            ShowProviders(Providers)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub ShowProviders(ByVal StreamProviders As SingleResultContainer(Of Dictionary(Of String, WatchProviders)))
        Try

            ' U+2007 is a figure space, which does not allow a line break. Putting it inside
            ' provider names means the text wraps only after the commas.
            Dim figureSpace = ChrW(8199)

            spProviders.Children.Clear()
            Dim StringList As New Text.StringBuilder

            ' The selected item's Tag, not its display text, is the key looked up in the results.
            Dim sCountry As String = CType(cboCountry.SelectedItem, ComboBoxItem).Tag
            If StreamProviders.Results.ContainsKey(sCountry) Then
                Dim pr As WatchProviders = StreamProviders.Results(sCountry)

                ' Panels are added in the order ads, buy, subscription (FlatRate), free. A
                ' category whose list is Nothing gets no panel, while an empty list gives a panel
                ' with empty text. For example, "Prime Video" and "Netflix" become "Prime Video,
                ' Netflix", with the inner space swapped.
                If pr.Ads IsNot Nothing Then
                    StringList.Clear()
                    Dim ProviderList As New List(Of String)
                    For Each provider As WatchProviderItem In pr.Ads
                        ProviderList.Add(provider.ProviderName.Replace(" ", figureSpace))
                    Next
                    StringList.Append(String.Join(", ", ProviderList.ToArray))
                    Dim ctl As New ucWatchType(ucWatchType.eWatchType.Ads)
                    ctl.SetProviders(StringList.ToString)
                    spProviders.Children.Add(ctl)
                End If

                If pr.Buy IsNot Nothing Then
                    StringList.Clear()
                    Dim ProviderList As New List(Of String)
                    For Each provider As WatchProviderItem In pr.Buy
                        ProviderList.Add(provider.ProviderName.Replace(" ", figureSpace))
                    Next
                    StringList.Append(String.Join(", ", ProviderList.ToArray))
                    Dim ctl As New ucWatchType(ucWatchType.eWatchType.Buy)
                    ctl.SetProviders(StringList.ToString)
                    spProviders.Children.Add(ctl)
                End If

                If pr.FlatRate IsNot Nothing Then
                    StringList.Clear()
                    Dim ProviderList As New List(Of String)
                    For Each provider As WatchProviderItem In pr.FlatRate
                        ProviderList.Add(provider.ProviderName.Replace(" ", figureSpace))
                    Next
                    StringList.Append(String.Join(", ", ProviderList.ToArray))
                    Dim ctl As New ucWatchType(ucWatchType.eWatchType.Sub)
                    ctl.SetProviders(StringList.ToString)
                    spProviders.Children.Add(ctl)
                End If

                If pr.Free IsNot Nothing Then
                    StringList.Clear()
                    Dim ProviderList As New List(Of String)
                    For Each provider As WatchProviderItem In pr.Free
                        ProviderList.Add(provider.ProviderName.Replace(" ", figureSpace))
                    Next
                    StringList.Append(String.Join(", ", ProviderList.ToArray))
                    Dim ctl As New ucWatchType(ucWatchType.eWatchType.Free)
                    ctl.SetProviders(StringList.ToString)
                    spProviders.Children.Add(ctl)
                End If

            Else
                ' A country missing from the results gets one None panel instead.
                Dim ctl As New ucWatchType(ucWatchType.eWatchType.None)
                ctl.SetProviders("Not availabe")
                spProviders.Children.Add(ctl)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any m_Type other than "Movie" reloads the TV show.
    ''' </summary>
    Private Sub cboCountry_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try

            'Load providers
            If m_Type = "Movie" Then
                ShowMovieProviders(m_MovieID)
            Else
                ShowTvProviders(m_TvShowID)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub LoadCombo()
        Try

            ' Items are added only on the first call, so later calls keep the user's choice. Each
            ' dictionary key is shown, and its value becomes the Tag that ShowProviders looks up.
            If cboCountry.Items.Count = 0 Then
                For x = 0 To g_SelectedCountries.Count - 1
                    Dim item As New ComboBoxItem
                    item.Content = g_SelectedCountries.Keys(x)
                    item.Tag = g_SelectedCountries.Values(x)
                    cboCountry.Items.Add(item)
                Next
                cboCountry.SelectedIndex = 0
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
