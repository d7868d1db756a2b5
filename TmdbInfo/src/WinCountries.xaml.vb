' Lets the user choose countries by double-clicking entries to move them between an available list
' box and a selected list box. Both lists map a country's English name to its ISO 3166-1 code.
' Every move changes the backing SortedList and then rebuilds both boxes from it. On load, the
' selection comes from a JSON file in the per-user application data folder, or from defaults when
' no file exists. OK writes that file and copies the selection into g_SelectedCountries.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Newtonsoft.Json

Public Class winCountries

    Private Const cSelectedCountries As String = "SelectedCountries.json"

    ''' <summary>
    ''' Countries not selected, keyed by English name with the ISO code as value; the SortedList
    ''' keeps the list box in alphabetical order by name.
    ''' </summary>
    Private m_CountriesList As New SortedList(Of String, String)
    Private m_DataPath As String
    ''' <summary>
    ''' Chosen countries in the same name-to-code form; this is what gets saved and copied out on
    ''' OK.
    ''' </summary>
    Private m_SelectedList As New SortedList(Of String, String)

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            ' The file is written before the global list changes, so a failed write leaves
            ' g_SelectedCountries as it was and the dialog stays open.
            Dim Data As String = JsonConvert.SerializeObject(m_SelectedList)
            File.WriteAllText(Path.Combine(m_DataPath, cSelectedCountries), Data)
            ' A fresh list is filled entry by entry, so later edits in this window don't reach the
            ' global list.
            g_SelectedCountries = New SortedList(Of String, String)
            For I As Integer = 0 To m_SelectedList.Count - 1
                g_SelectedCountries.Add(m_SelectedList.Keys(I), m_SelectedList.Values(I))
            Next I
            DialogResult = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub LoadCountriesListBox()
        Try
            lstCountries.Items.Clear()
            For I As Integer = 0 To m_CountriesList.Count - 1
                Dim Item As New ListBoxItem
                ' The name is shown and the code rides in Tag, so the double-click handlers can
                ' rebuild the name-code pair from the item alone.
                Item.Content = m_CountriesList.Keys(I)
                Item.Tag = m_CountriesList.Values(I)
                lstCountries.Items.Add(Item)
            Next I
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub LoadDefaultCountries()
        Try
            Dim CurrentCountry As String = System.Globalization.RegionInfo.CurrentRegion.Name
            ' Waits synchronously for the region list from the API client.
            Dim Countries = g_Client.GetWatchProviderRegionsAsync.Result
            For Each Country In Countries.Results
                Select Case Country.Iso_3166_1
                    ' For example, with a current region of DE, the countries DE, GB and US start
                    ' selected; with US, only GB and US do, since each region matches this case
                    ' once.
                    Case CurrentCountry, "GB", "US"
                        ' SortedList.Add throws on a repeated English name; the catch then shows
                        ' the error and both boxes stay unfilled.
                        m_SelectedList.Add(Country.EnglishName, Country.Iso_3166_1)
                    Case Else
                        m_CountriesList.Add(Country.EnglishName, Country.Iso_3166_1)
                End Select
            Next Country
            LoadCountriesListBox()
            LoadSelectedListBox()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub LoadSavedCountries()
        Try
            Dim Data As String = File.ReadAllText(Path.Combine(m_DataPath, cSelectedCountries))
            ' The saved file replaces the whole selection, including names the API no longer
            ' returns.
            m_SelectedList = JsonConvert.DeserializeObject(Of SortedList(Of String, String))(Data)
            Dim Countries = g_Client.GetWatchProviderRegionsAsync.Result
            For Each Country In Countries.Results
                ' Only countries not already selected go to the available side, so a name never
                ' appears in both boxes.
                If Not m_SelectedList.ContainsKey(Country.EnglishName) Then m_CountriesList.Add(Country.EnglishName, Country.Iso_3166_1)
            Next Country
            LoadCountriesListBox()
            LoadSelectedListBox()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub LoadSelectedListBox()
        Try
            lstSelected.Items.Clear()
            For I As Integer = 0 To m_SelectedList.Count - 1
                Dim Item As New ListBoxItem
                Item.Content = m_SelectedList.Keys(I)
                Item.Tag = m_SelectedList.Values(I)
                lstSelected.Items.Add(Item)
            Next I
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub lstCountries_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstCountries.MouseDoubleClick
        Try
            If lstCountries.SelectedIndex >= 0 Then
                Dim Item As ListBoxItem = CType(lstCountries.SelectedItem, ListBoxItem)
                ' The name and code move from the available list to the selected list; both boxes
                ' are then rebuilt, which also clears the list box selection.
                m_SelectedList.Add(Item.Content, Item.Tag)
                m_CountriesList.Remove(Item.Content)
                LoadCountriesListBox()
                LoadSelectedListBox()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub lstSelected_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstSelected.MouseDoubleClick
        Try
            If lstSelected.SelectedIndex >= 0 Then
                ' At least one country must stay selected, so the last one can't be moved back.
                If lstSelected.Items.Count > 1 Then
                    Dim Item As ListBoxItem = CType(lstSelected.SelectedItem, ListBoxItem)
                    m_SelectedList.Remove(Item.Content)
                    m_CountriesList.Add(Item.Content, Item.Tag)
                    LoadCountriesListBox()
                    LoadSelectedListBox()
                Else
                    MessageBox.Show("You can't remove every country!", "TmdbInfo", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winCountries_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Initialize the where we look for settings, etc.
            m_DataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PellaRa\TmdbInfo2")
            ' A saved file takes priority over the defaults.
            If File.Exists(Path.Combine(m_DataPath, cSelectedCountries)) Then
                ' Load saved countries
                LoadSavedCountries()
            Else
                ' Load default countries
                LoadDefaultCountries()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
