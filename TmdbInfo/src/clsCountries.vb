' Maps ISO 3166-1 country codes to English names taken from TMDb, and sets up g_SelectedCountries,
' keyed by English name with the code as value. The code-to-name list is built by Initialize, or
' on the first GetCountryName call if it does not exist yet.
Imports TMDbLib.Objects.Countries
Public Class clsCountries
#Region "Declarations"
    Private Shared CountryList As SortedList(Of String, String)
#End Region 'Declarations

#Region "GetCountryName()"
    Public Shared Function GetCountryName(ISO As String) As String
        If CountryList Is Nothing Then InitializeCountryList()
        ' A missing code gives an empty string, and an unknown code is returned as it stands, e.g.
        ' "ZZ" gives "ZZ".
        If ISO Is Nothing Then
            GetCountryName = String.Empty
        ElseIf CountryList.ContainsKey(ISO) = True Then
            GetCountryName = CountryList(ISO)
        Else
            GetCountryName = ISO
        End If
    End Function
#End Region 'GetCountryName()

#Region "InitializeCountryList()"
    Private Shared Sub InitializeCountryList()
        Try
            ' The list is assigned before the fetch, so a failed fetch leaves it empty or partial,
            ' and later lookups fall back to returning the code instead of fetching again.
            CountryList = New SortedList(Of String, String)

            Dim countryResp As List(Of Country) = g_Client.GetCountriesAsync().Result
            For Each Item In countryResp
                CountryList.Add(Item.Iso_3166_1, Item.EnglishName)
            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
#End Region 'InitializeCountryList()

#Region "Initialize()"
    Public Shared Sub Initialize()
        Try

            Dim Iso As String = Globalization.RegionInfo.CurrentRegion.Name
            Dim EngName As String = Globalization.RegionInfo.CurrentRegion.EnglishName
            Dim FilePath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PellaRa\TmdbInfo2\SelectedCountries.json")
            If IO.File.Exists(FilePath) = True Then
                g_SelectedCountries = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SortedList(Of String, String))(IO.File.ReadAllText(FilePath))
            Else
                g_SelectedCountries = New SortedList(Of String, String)
                g_SelectedCountries.Add("Great Britain", "GB")
                g_SelectedCountries.Add("United States of America", "US")
                ' The current region is added only if its code is not already present: region "US"
                ' adds nothing, while region "DE" adds ("Germany", "DE").
                If g_SelectedCountries.ContainsValue(Iso) = False Then
                    g_SelectedCountries.Add(EngName, Iso)
                End If
            End If

            'This initializes the country list
            InitializeCountryList()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
#End Region 'Initialize()

End Class
