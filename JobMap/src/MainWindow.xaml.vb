' Keeps a table that maps each TMDb department and job pair to a Profiler credit type and subtype,
' and shows it in the grid sorted by department, then job. On load, an empty four-column table is
' built first and then replaced by the table read from a JSON file in the user's application data
' folder, if that file exists. Closing the window writes the table back to the same file. Adding,
' editing and deleting work through a dialog or the selected grid row, and they find rows with a
' Select filter on department and job. Errors are reported in a message box by clsError.ShowError
' and are not passed on.
Imports System.ComponentModel
Imports System.IO
Imports Newtonsoft.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Data

Class MainWindow
    ''' <summary>
    ''' These column names serve as table columns, filter and sort fields and grid header keys; a
    ''' loaded file brings its own column names, so they must match these.
    ''' </summary>
    Private Const cDepartment As String = "Department"
    Private Const cJob As String = "Job"
    Private Const cCreditType As String = "CreditType"
    Private Const cCreditSubType As String = "CreditSubType"

    ''' <summary>
    ''' Set only by LoadData; Save writes to this path, so LoadData has to have run first.
    ''' </summary>
    Private m_DataFile As String
    Private m_DataPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PellaRa\TmdbInfo2")
    ''' <summary>
    ''' The one table shared by every handler; the grid is bound to its DefaultView.
    ''' </summary>
    Private m_JobTable As DataTable

    Private Sub AddNewMapping()
        Try
            Dim win As New winNewMapping
            win.Owner = Me
            ' ShowDialog returns a nullable Boolean, and Nothing counts as False here, so only a
            ' dialog that sets DialogResult to True adds anything.
            If win.ShowDialog Then
                Dim Department As String = win.cboDepartment.Text
                Dim Job As String = win.cboJob.Text
                ' Single quotes are doubled so the literal still parses, e.g. job Writer's
                ' Assistant gives Job='Writer''s Assistant'.
                Dim Filter As String = String.Format("{0}='{1}' AND {2}='{3}'", cDepartment, Department.Replace("'", "''"), cJob, Job.Replace("'", "''"))
                Dim dr As DataRow() = m_JobTable.Select(Filter)
                ' A pair that is already present is refused, so each department and job pair has
                ' at most one row; the edit and delete handlers depend on this when they take the
                ' first match.
                If dr.Count = 0 Then
                    Dim CreditType As String = win.cboCreditType.Text
                    Dim CreditSubtype As String = win.cboCreditSubtype.Text
                    Dim NewRow As DataRow
                    NewRow = m_JobTable.NewRow
                    NewRow.Item(cDepartment) = Department
                    NewRow.Item(cJob) = Job
                    NewRow.Item(cCreditType) = CreditType
                    NewRow.Item(cCreditSubType) = CreditSubtype
                    m_JobTable.Rows.Add(NewRow)
                    ' Sorting the view and assigning it again makes the grid show the new row in
                    ' department, then job order.
                    m_JobTable.DefaultView.Sort = String.Format("{0} ASC, {1} ASC", cDepartment, cJob)
                    grdJobs.ItemsSource = m_JobTable.DefaultView
                Else
                    MessageBox.Show("That mapping already exists!" & vbCrLf &
                                "Edit mapping if you wish to change it!", "TmdbInfo",
                                MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuAddMapping_Click(sender As Object, e As RoutedEventArgs) Handles cmnuAddMapping.Click
        AddNewMapping()
    End Sub

    Private Sub cmnuDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmnuDelete.Click
        Try
            Dim MappedDepartment As String
            Dim MappedJob As String
            Dim Answer As MessageBoxResult

            ' SelectedIndex is -1 when no row is selected, and then the command does nothing.
            If grdJobs.SelectedIndex >= 0 Then
                ' GET SELECTED MAPPING
                With CType(grdJobs.SelectedItem, DataRowView)
                    ' A DBNull cell makes CStr throw, and the Catch below reports it.
                    MappedDepartment = CStr(.Item(cDepartment))
                    MappedJob = CStr(.Item(cJob))
                End With
                Answer = MessageBox.Show(String.Format("Delete the mapping for ""{0}/{1}""{2}Are you sure?", MappedDepartment, MappedJob, vbCrLf),
                                         "JobMap",
                                         MessageBoxButton.YesNo,
                                         MessageBoxImage.Question)
                If Answer = MessageBoxResult.Yes Then
                    ' DELETE MAPPING
                    Dim Filter As String = String.Format("{0}='{1}' AND {2}='{3}'", cDepartment, MappedDepartment.Replace("'", "''"), cJob, MappedJob.Replace("'", "''"))
                    Dim dr As DataRow() = m_JobTable.Select(Filter)
                    ' Only the first match is removed, which is enough because pairs are kept
                    ' unique when added.
                    If dr.Count > 0 Then
                        m_JobTable.Rows.Remove(dr(0))
                    End If
                    m_JobTable.DefaultView.Sort = String.Format("{0} ASC, {1} ASC", cDepartment, cJob)
                    grdJobs.ItemsSource = m_JobTable.DefaultView
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub InitializeDataTable()
        Try
            ' Columns made from a name alone default to the String type.
            m_JobTable = New DataTable("Mapping")
            Dim ColDepartment As New DataColumn(cDepartment)
            Dim ColJob As New DataColumn(cJob)
            Dim ColCreditType As New DataColumn(cCreditType)
            Dim ColCreditSubtype As New DataColumn(cCreditSubType)
            With m_JobTable.Columns
                .Add(ColDepartment)
                .Add(ColJob)
                .Add(ColCreditType)
                .Add(ColCreditSubtype)
            End With
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub LoadData()
        Try
            m_DataFile = Path.Combine(m_DataPath, "TmdbMapping.json")
            If Not Directory.Exists(m_DataPath) Then
                ' Creating the folder here lets Save write the file on close, even on a first run.
                Directory.CreateDirectory(m_DataPath)
            End If
            If File.Exists(m_DataFile) Then
                Dim json As String = File.ReadAllText(m_DataFile)
                ' The table from the file replaces the empty one, including its columns, and
                ' without a file the empty table stays. An empty table is saved as [], which
                ' reads back without columns, so they are created again.
                m_JobTable = JsonConvert.DeserializeObject(Of DataTable)(json)
                If m_JobTable.Columns.Count = 0 Then InitializeDataTable()
            End If
            ' The same sort is used after every add and delete, so the grid order stays the same.
            m_JobTable.DefaultView.Sort = String.Format("{0} ASC, {1} ASC", cDepartment, cJob)
            grdJobs.ItemsSource = m_JobTable.DefaultView
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every close, including Exit, because Close raises Closing; the close is never
    ''' cancelled.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Save()
    End Sub

    Private Sub MainWindow_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        ' The check runs on key release and reads whether Ctrl is still held at that moment.
        If My.Computer.Keyboard.CtrlKeyDown AndAlso e.Key = Key.A Then
            AddNewMapping()
        End If
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Order matters: when there is no file, LoadData keeps this empty table and binds it.
        InitializeDataTable()
        LoadData()
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
        Dim win As New winAbout
        win.ShowDialog()
    End Sub

    Private Sub mnuNewMapping_Click(sender As Object, e As RoutedEventArgs) Handles mnuNewMapping.Click
        AddNewMapping()
    End Sub

    Private Sub Save()
        Try
            ' The table is written with its column names, except when it has no rows; LoadData
            ' creates the columns again then.
            Dim json As String = JsonConvert.SerializeObject(m_JobTable)
            ' WriteAllText replaces the whole file with the current table.
            File.WriteAllText(m_DataFile, json)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub grdJobs_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs) Handles grdJobs.AutoGeneratingColumn
        Dim sHeader As String = e.Column.Header.ToString
        Select Case sHeader
            Case cDepartment, cJob
                ' For example, Department becomes TMDb Department.
                e.Column.Header = "TMDb " & e.Column.Header
            Case cCreditType
                e.Column.Header = "Profiler Category"
            Case cCreditSubType
                e.Column.Header = "Profiler Role"
        End Select

    End Sub

    Private Sub cmnuEditMapping_Click(sender As Object, e As RoutedEventArgs) Handles cmnuEditMapping.Click
        If grdJobs.SelectedIndex >= 0 Then
            ' GET SELECTED MAPPING
            Dim MappedDepartment As String
            Dim MappedJob As String
            Dim MappedCreditType As String
            Dim MappedCreditSubType As String
            ' These are the current values of the selected row, passed in so the dialog opens
            ' already filled.
            With CType(grdJobs.SelectedItem, DataRowView)
                MappedDepartment = CStr(.Item(cDepartment))
                MappedJob = CStr(.Item(cJob))
                MappedCreditType = CStr(.Item(cCreditType))
                MappedCreditSubType = CStr(.Item(cCreditSubType))
            End With
            ' BRING UP WINDOW AND SHOW SELECTED MAPPING
            Dim win As New winNewMapping(MappedDepartment, MappedJob, MappedCreditType, MappedCreditSubType)
            If win.ShowDialog Then
                ' SAVE EDITED MAPPING
                MappedDepartment = win.cboDepartment.Text
                MappedJob = win.cboJob.Text
                ' The row is looked up by the department and job as they read in the dialog after
                ' editing; only its credit type and subtype are written, and the pair on the row
                ' is left as it is.
                Dim Filter As String = String.Format("{0}='{1}' AND {2} = '{3}'", cDepartment, MappedDepartment.Replace("'", "''"), cJob, MappedJob.Replace("'", "''"))
                Dim dr As DataRow = m_JobTable.Select(Filter)(0)
                ' Writing through the DataRow updates the bound view directly, so no rebinding is
                ' needed.
                dr(cCreditType) = win.cboCreditType.Text
                dr(cCreditSubType) = win.cboCreditSubtype.Text
            End If

        End If
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        ' Close raises Closing, which saves the table.
        Me.Close()
    End Sub

End Class
