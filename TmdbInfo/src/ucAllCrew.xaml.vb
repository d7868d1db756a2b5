' Shows a TV show's aggregated crew in a grid and opens a person window when a row is
' double-clicked. Initialize has InitializeTable build the table on a worker thread, then fills it
' with one row per crew member: ID, a running position number, name, episode total and joined job
' titles. It then binds the default view to grdCrew and enables the given tab. The column handler
' hides ID and Order. The double-click handler still reads ID, so the handlers and the table share
' the same column-name constants.
Imports System.Data
Imports System.Windows
Imports TMDbLib.Objects.General

''' <summary>
''' Interaction logic for ucAllCrew.xaml
''' </summary>
Public Class ucAllCrew

    Const cOrder = "Order"
    Const cName = "Name"
    Const cEpisodes = "Episodes"
    Const cJobs = "Jobs"
    Const cID = "ID"

    Private m_Table As DataTable

    Public Sub New()

        ' This call is required by the designer.      
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Columns are generated in table order. ID and Order are collapsed, and Name, Episodes and
    ''' Jobs stay visible.
    ''' </summary>
    Private Sub grdCrew_AutoGeneratingColumn(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs) Handles grdCrew.AutoGeneratingColumn

        Try

            If CStr(e.Column.Header) = cID Then
                e.Column.Visibility = System.Windows.Visibility.Collapsed
            End If

            If CStr(e.Column.Header) = cOrder Then
                'Column is needed for sorting on default order 
                e.Column.Visibility = System.Windows.Visibility.Collapsed
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub grdCrew_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles grdCrew.MouseDoubleClick

        Try

            ' SelectedIndex is -1 when nothing is selected, and then no window is opened.
            If (grdCrew.SelectedIndex >= 0) Then

                ' The hidden ID value is read from the DataRowView behind the selected row and
                ' passed to winPerson as a string.
                Dim PersonID As String = CStr(DirectCast(grdCrew.SelectedItem, DataRowView).Row.Item(cID))

                Dim PersonInfo As New winPerson(PersonID)
                PersonInfo.Tag = Window.GetWindow(Me)    'set owner to actual Window

                ' UseDialog chooses a modal window or a modeless one that returns immediately.
                If clsSettings.UseDialog Then
                    PersonInfo.ShowDialog()
                Else
                    PersonInfo.Show()
                End If

            End If


        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    Private Sub InitializeTable()

        Try

            m_Table = New DataTable("Crew")

            Dim columnID = New DataColumn(cID)
            ' Order and Episodes are Int32 so sorting on them is numeric. As text, "10" would sort
            ' before "9".
            Dim columnOrder = New DataColumn(cOrder, System.Type.GetType("System.Int32"))
            Dim columnName = New DataColumn(cName)
            Dim columnJobs = New DataColumn(cJobs)
            Dim columnEpisodes = New DataColumn(cEpisodes, System.Type.GetType("System.Int32"))

            m_Table.Columns.Add(columnID)
            m_Table.Columns.Add(columnOrder)       'Als kolom toevoegen, anders wordt er bij sorteren gesorteerd op de volgorde waarin ze aan de lijst zijn toegevoegd
            m_Table.Columns.Add(columnName)
            m_Table.Columns.Add(columnEpisodes)
            m_Table.Columns.Add(columnJobs)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Async Sub Initialize(ByVal DetailTV As TMDbLib.Objects.TvShows.TvShow, ByVal MyTab As System.Windows.Controls.TabItem)

        Try

            ' The table is filled off the UI thread, and the grid is bound only after the Await
            ' returns. An exception from the lambda is caught below, and MyTab then stays as it
            ' was.
            Await Task.Run(Sub()

                                               InitializeTable()

                                               ' The counter is incremented before use, so the
                                               ' first crew member gets 1. Three members give 1, 2
                                               ' and 3, which is their order in
                                               ' AggregateCredits.Crew.
                                               Dim Order As Integer = 0
                                               For Each CrewMember As CrewAggregate In DetailTV.AggregateCredits.Crew
                                                   Order += 1
                                                   Dim jobs As New List(Of String)
                                                   For Each job As CrewJob In CrewMember.Jobs
                                                       ' Job names are trimmed but not filtered, unlike
                                                       ' cast roles. An empty job still adds an entry, so
                                                       ' "Writer" and "" give "Writer / ".
                                                       jobs.Add(job.Job.Trim())
                                                   Next

                                                   Dim jobString As String = String.Join(" / ", jobs.ToArray())

                                                   Dim MyNewRow = m_Table.NewRow()
                                                   MyNewRow(cID) = CrewMember.Id
                                                   MyNewRow(cOrder) = Order
                                                   MyNewRow(cName) = CrewMember.Name
                                                   MyNewRow(cJobs) = jobString
                                                   MyNewRow(cEpisodes) = CrewMember.TotalEpisodeCount
                                                   m_Table.Rows.Add(MyNewRow)
                                               Next


                                           End Sub)

            grdCrew.ItemsSource = m_Table.DefaultView

            ' Reached only when filling and binding have both succeeded.
            MyTab.IsEnabled = True

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
