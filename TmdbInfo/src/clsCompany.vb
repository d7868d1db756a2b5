' Searches the TMDb company index for a term and fills a shared DataTable with the companies that
' pass clsSelection's filter, then reports them sorted by movie count. Initialize must run first
' because Search clears and fills m_DataTable, which Initialize creates. Search runs on a worker
' thread, checks the global g_Abort flag between pages and between results, and ends by raising
' SearchDone with the sorted view. Failures at either step are passed to clsError.
Imports System.Data
Imports TMDbLib.Objects.Search
Imports TMDbLib.Client
Imports TMDbLib.Objects.General
Public Class clsCompany
#Region "Declarations"
    Private Const cID = "ID"
    Private Const cCountry = "Country"
    Private Const cName = "Name"
    Private Const cMovies = "Movies"

    Public Shared Event SearchDone(Success As Boolean, View As DataView)

    Private Shared m_DataTable As DataTable
    Private Shared m_Searching As Boolean = False
#End Region 'Declarations

#Region "Initialize()"
    Public Shared Sub Initialize()
        Try
            'Company data table
            Dim i32 As Type = Type.GetType("System.Int32")
            m_DataTable = New DataTable
            Dim ID As DataColumn = New DataColumn(cID)
            Dim Company As DataColumn = New DataColumn(cName)
            Dim Country As DataColumn = New DataColumn(cCountry)
            Dim Movies As DataColumn = New DataColumn(cMovies, i32)
            m_DataTable.Columns.Add(ID)
            m_DataTable.Columns.Add(Company)
            m_DataTable.Columns.Add(Country)
            m_DataTable.Columns.Add(Movies)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub
#End Region 'Initialize()

#Region "Search()"
    Public Shared Async Sub Search(SearchArg As String, Selector As clsSelection.eSelector)
        Try
            m_Searching = True
            ' Clears any abort request left over from before, so only an abort raised during this
            ' search ends it.
            g_Abort = False
            Dim Selected As Boolean

            m_DataTable.Rows.Clear()
            ' The blocking .Result calls run inside Task.Run, so the UI thread stays free while
            ' the pages are fetched.
            Await Task.Run(
                Sub()
                    ' At most 40 pages are requested; an abort stops the page loop and, through
                    ' the inner check, the result loop too.
                    For PageCounter = 1 To 40
                        If g_Abort = True Then
                            Exit For
                        End If
                        Dim searchRes = g_Client.SearchCompanyAsync(SearchArg, PageCounter).Result
                        For PageIndex = 0 To searchRes.Results.Count - 1
                            If g_Abort = True Then
                                Exit For
                            End If
                            Dim comp As SearchCompany = searchRes.Results(PageIndex)
                            Selected = clsSelection.Selected(comp.Name, SearchArg, Selector)
                            If Selected = True Then
                                ' Companies that pass the filter cost a second request, which
                                ' fetches the company with its movie list so that TotalResults can
                                ' fill the Movies column.
                                Dim co As TMDbLib.Objects.Companies.Company = g_Client.GetCompanyAsync(comp.Id, TMDbLib.Objects.Companies.CompanyMethods.Movies).Result

                                Dim NewRow As DataRow = m_DataTable.NewRow
                                With co
                                    NewRow.Item(cID) = .Id
                                    NewRow.Item(cName) = .Name
                                    NewRow.Item(cCountry) = clsCountries.GetCountryName(.OriginCountry)
                                    NewRow.Item(cMovies) = .Movies.TotalResults
                                End With
                                m_DataTable.Rows.Add(NewRow)
                            End If
                        Next PageIndex
                    Next PageCounter
                End Sub)

            m_Searching = False
            Dim View As DataView = m_DataTable.DefaultView
            ' Movies is typed Int32, so the sort is numeric: a company with 120 movies comes
            ' before one with 35.
            View.Sort = "Movies DESC"
            ' Success is True unless an abort ended the search; g_Abort is then reset so the next
            ' search starts clean.
            RaiseEvent SearchDone(Not g_Abort, View)
            g_Abort = False


        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
#End Region 'Search()

End Class
