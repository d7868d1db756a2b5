' Shows a TV show's aggregated cast in a grid and opens a person window when a row is
' double-clicked. Initialize stores the show, then on a worker thread has InitializeTable build
' the table and fills one row per cast member with ID, name, episode total and joined character
' names. After that it binds the table's default view to grdCast and enables the given tab. The
' column handler hides ID, but the double-click handler reads it back, so both depend on the same
' cID name.
Imports System.Data
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports TMDbLib.Objects.TvShows

''' <summary>
''' Interaction logic for ucAllCast.xaml
''' </summary>
Public Class ucAllCast

    Const cName = "Name"
    Const cRole = "Role"
    Const cEpisodes = "Episodes"
    Const cID = "ID"

    ''' <summary>
    ''' Set before Task.Run starts, so the worker lambda in Initialize reads the show that was
    ''' passed in.
    ''' </summary>
    Private m_DetailTV As TMDbLib.Objects.TvShows.TvShow
    Private m_Table As DataTable

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Grid columns are generated in the order InitializeTable adds them. Only the column headed
    ''' cID is collapsed, which leaves Name, Episodes and Role visible.
    ''' </summary>
    Private Sub grdCast_AutoGeneratingColumn(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs) Handles grdCast.AutoGeneratingColumn

        Try

            If (CStr(e.Column.Header) = cID) Then

                e.Column.Visibility = System.Windows.Visibility.Collapsed

            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub grdCast_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles grdCast.MouseDoubleClick

        Try

            ' SelectedIndex is -1 when no row is selected, so a double-click with no selection
            ' opens nothing.
            If (grdCast.SelectedIndex >= 0) Then

                ' Rows are DataRowViews of m_Table.DefaultView. The hidden ID value is read back
                ' as a string and passed to winPerson.
                Dim PersonID As String = CStr(DirectCast(grdCast.SelectedItem, DataRowView).Row.Item(cID))

                Dim PersonInfo As New winPerson(PersonID)
                PersonInfo.Tag = Window.GetWindow(Me)    'set owner to actual Window

                ' UseDialog chooses a modal window that blocks until it is closed, or a modeless
                ' one that returns at once.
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

            m_Table = New DataTable("Cast")

            Dim columnName = New DataColumn(cName)
            Dim columnRole = New DataColumn(cRole)
            ' Typed as Int32 so episode counts compare as numbers when sorted. Columns.Add(cID)
            ' below creates a plain string column.
            Dim columnEpisodes = New DataColumn(cEpisodes, System.Type.GetType("System.Int32"))

            m_Table.Columns.Add(cID)
            m_Table.Columns.Add(columnName)
            m_Table.Columns.Add(columnEpisodes)
            m_Table.Columns.Add(columnRole)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Public Async Sub Initialize(ByVal DetailTV As TMDbLib.Objects.TvShows.TvShow, mytab As System.Windows.Controls.TabItem)

        Try

            m_DetailTV = DetailTV

            ' The table is built and filled off the UI thread, and grdCast is touched only after
            ' the Await, back on the calling context. An exception from the lambda resurfaces at
            ' the Await and is caught below, so mytab is not enabled.
            Await Task.Run(Sub()

                                               InitializeTable()

                                               For Each CastMember As TMDbLib.Objects.TvShows.CastAggregate In m_DetailTV.AggregateCredits.Cast

                                                   Dim jobs As New List(Of String)
                                                   For Each job As TMDbLib.Objects.TvShows.CastRole In CastMember.Roles
                                                       ' Blank or whitespace-only character names are
                                                       ' dropped, so roles "Anna ", "" and "Self" give
                                                       ' "Anna / Self".
                                                       If job.Character.Trim() <> String.Empty Then
                                                           jobs.Add(job.Character.Trim())
                                                       End If
                                                   Next
                                                   Dim RoleString As String = String.Join(" / ", jobs.ToArray())

                                                   Dim MyNewRow = m_Table.NewRow()
                                                   MyNewRow(cID) = CastMember.Id
                                                   MyNewRow(cName) = CastMember.Name
                                                   MyNewRow(cRole) = RoleString
                                                   MyNewRow(cEpisodes) = CastMember.TotalEpisodeCount
                                                   m_Table.Rows.Add(MyNewRow)
                                               Next

                                           End Sub)

            grdCast.ItemsSource = m_Table.DefaultView

            ' Reached only after filling and binding have both succeeded.
            mytab.IsEnabled = True

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
