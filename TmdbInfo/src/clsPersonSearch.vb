' Runs a people search against the TMDb client and hands back matching people as a sorted
' DataView. Initialize builds the shared four-column table once. Each Search call clears that
' table and walks result pages on a pool thread. For each name that clsSelection.Selected accepts,
' it fetches the full person record and adds a row. When the walk ends, Search raises the shared
' SearchDone event with a view sorted by birth year. Callers can stop a running search by setting
' g_Abort, which both loops poll.
Imports System.Threading.Tasks
Imports System.Threading
Imports System.Data
Imports TMDbLib.Objects.People
Imports TMDbLib.Objects.Search

Public Class clsPersonSearch

    Public Delegate Sub SearchDoneEventHandler(Success As Boolean, View As DataView)

    ''' <summary>
    ''' Raised at most once per Search, and only when no exception occurred; Success is False if the
    ''' search was aborted, and the view may then hold partial rows.
    ''' </summary>
    Public Shared Event SearchDone As SearchDoneEventHandler

    Private Const cID As String = "ID"
    Private Const cName As String = "Name"
    Private Const cBirthYear As String = "BirthYear"
    Private Const cFunction As String = "Function"

    ''' <summary>
    ''' One table serves every search: Initialize creates it and each Search clears and refills it,
    ''' so a view handed out earlier shows the rows of later searches too.
    ''' </summary>
    Private Shared m_DataTable As DataTable
    Private Shared m_Searching As Boolean = False

    ''' <summary>
    ''' Must run before Search, because Search clears m_DataTable's rows but never creates the
    ''' table.
    ''' </summary>
    Public Shared Sub Initialize()
        Try
            m_DataTable = New DataTable

            Dim dColumn As New DataColumn(cID)
            Dim nColumn As New DataColumn(cName)
            ' Typed as Int32 so sorting is numeric; as text, "980" would sort above "1999" in a
            ' descending sort.
            Dim yColumn As New DataColumn(cBirthYear, Type.GetType("System.Int32"))
            Dim fColumn As New DataColumn(cFunction)

            With m_DataTable.Columns
                .Add(dColumn)
                .Add(nColumn)
                .Add(yColumn)
                .Add(fColumn)
            End With

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Shared Async Sub Search(SearchArg As String, Selector As clsSelection.eSelector)

        Try
            m_Searching = True
            ' Clears any abort left from before, so a stale flag cannot stop the new search at
            ' once.
            g_Abort = False

            m_DataTable.Rows.Clear()

            ' The blocking .Result calls run on a pool thread; Await resumes here only after every
            ' page is done or the loops exit.
            Await Task.Run(Sub()

                               Dim NewRow As DataRow
                               Dim Found As Boolean

                               ' Pages 1 to 40 are requested however many results each page
                               ' returns; only the abort flag ends the walk early.
                               For page As Integer = 1 To 40

                                   If g_Abort Then Exit For

                                   Dim res As SearchContainer(Of SearchPerson) = g_Client.SearchPersonAsync(SearchArg, page, True, Nothing, CancellationToken.None).Result

                                   For idx As Integer = 0 To res.Results.Count - 1

                                       ' This Exit For leaves only the item loop; the check at the
                                       ' top of the page loop then ends the walk.
                                       If g_Abort Then Exit For

                                       Dim item As SearchPerson = res.Results(idx)
                                       Found = clsSelection.Selected(item.Name, SearchArg, Selector)

                                       If Found Then

                                           ' Birthday and KnownForDepartment come from this full
                                           ' Person record, which costs one extra request per
                                           ' matching name.
                                           Dim foundPerson As Person = g_Client.GetPersonAsync(item.Id).Result
                                           ' 0 marks an unknown birthday; a birthday of 1956-07-09
                                           ' gives 1956.
                                           Dim BirthYear As Integer = 0

                                           If foundPerson.Birthday.HasValue Then
                                               BirthYear = foundPerson.Birthday.Value.Year
                                           End If

                                           NewRow = m_DataTable.NewRow()

                                           With foundPerson
                                               NewRow(cID) = .Id
                                               NewRow(cName) = .Name
                                               NewRow(cBirthYear) = BirthYear
                                               NewRow(cFunction) = .KnownForDepartment
                                           End With

                                           m_DataTable.Rows.Add(NewRow)
                                       End If

                                   Next
                               Next
                           End Sub)

            m_Searching = False

            Dim View As DataView = m_DataTable.DefaultView
            ' Descending order puts unknown years (0) last: rows with 1980, 0 and 1956 come out as
            ' 1980, 1956, 0.
            View.Sort = cBirthYear & " DESC"

            RaiseEvent SearchDone(Not g_Abort, View)
            ' Cleared after raising, so the next search starts unaborted even if no caller resets
            ' the flag.
            g_Abort = False

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
