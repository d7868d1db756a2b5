' Hosts the search window. On load it reads settings, genres, parser data and common names, makes
' sure the job map file exists in the roaming data folder, and fills the search-mode and
' search-type lists. A search picks one of four static search classes by the chosen type text.
' Each class reports back through its SearchDone event, which this window handles by showing the
' result view and a match count. GridStatus remembers the type of the last search, so that
' double-clicking a hit opens the matching detail window for its hidden ID. Escape sets the shared
' g_Abort flag that search loops check, and closing saves the chosen type and mode.
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Class MainWindow

    ''' <summary>
    ''' The shared TMDb client is created with this key in the constructor.
    ''' </summary>
    Private Const APIKey As String = "YOUR_TMDB_API_KEY"

    ''' <summary>
    ''' These four texts are both the items added to cboSearchType on load and the cases matched in
    ''' Search and OpenSearched, so changing one changes the visible label and the dispatch
    ''' together.
    ''' </summary>
    Private Const cMovieTitle As String = "Movie title"
    Private Const cTvTitle As String = "TV show title"
    Private Const cPerson As String = "Person"
    Private Const cCompany As String = "Company"

    ''' <summary>
    ''' Set from the search type when a search starts and read by OpenSearched to decide which
    ''' detail window an ID belongs to; it stays empty until the first search.
    ''' </summary>
    Private GridStatus As String = String.Empty

    ''' <summary>
    ''' This is the same roaming folder that JobMap uses, so both programs work on the one
    ''' TmdbMapping.json file.
    ''' </summary>
    Private m_AppDataPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                                   "PellaRa\TmdbInfo2")

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' The client is created and its configuration fetched before the window loads, because the
        ' search classes and detail windows all go through g_Client; Wait blocks the constructor
        ' until the configuration call finishes.
        g_Client = New TMDbLib.Client.TMDbClient(APIKey)
        g_Client.GetConfigAsync().Wait()

    End Sub

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click

        Search(txtSearch.Text)

    End Sub

    Private Sub cmnuShow_Click(sender As Object, e As RoutedEventArgs) Handles cmnuShow.Click

        OpenSearched()

    End Sub

    Private Sub grdHits_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs) Handles grdHits.AutoGeneratingColumn

        Try

            ' The ID column stays in the data so OpenSearched can read it, but it is hidden from
            ' the user.
            If CStr(e.Column.Header) = "ID" Then
                e.Column.Visibility = Windows.Visibility.Collapsed
            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub grdHits_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles grdHits.MouseDoubleClick

        OpenSearched()

    End Sub


    ''' <summary>
    ''' Runs once on load and stores the mapping path in g_MapDataFile for ReadMapData. Only a first
    ''' run, with no mapping file yet, copies the InitialData.json shipped in the program folder, so
    ''' an existing user map is never overwritten.
    ''' </summary>
    Private Sub InitialData()

        Try

            g_MapDataFile = Path.Combine(m_AppDataPath,
                                             "TmdbMapping.json")

            Dim strInitialDataFile As String = Path.Combine(My.Application.Info.DirectoryPath,
                                                            "InitialData.json")

            If Not Directory.Exists(m_AppDataPath) Then
                Directory.CreateDirectory(m_AppDataPath)
            End If

            If Not File.Exists(g_MapDataFile) Then
                File.Copy(strInitialDataFile, g_MapDataFile)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        Try

            ' The index is saved, and MainWindow_Loaded restores it against the four type items it
            ' adds in a fixed order.
            clsSettings.SearchType = cboSearchType.SelectedIndex
            ' The mode is saved as the enum value held in the selected item's Tag, so loading
            ' matches it by Tag rather than by position.
            clsSettings.SearchMode = CType(CType(cboSearchMode.SelectedItem,
                                                 ComboBoxItem).Tag,
                                           clsSelection.eSelector)

            ' Settings, genre exclusion lists and parser data are saved in turn inside one Try, so
            ' an exception in one is reported and the saves after it are skipped.
            clsSettings.Save()
            clsGenres.SaveExclusionLists()
            clsParser.Save()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub MainWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        Try

            ' Escape does two jobs. It sets g_Abort, which the background search loops check, and
            ' it clears the screen in two steps: a press with text in the box clears the search
            ' text, and a press on an empty box clears the hits and status.
            If e.Key = Key.Escape Then

                g_Abort = True

                If txtSearch.Text = String.Empty Then
                    grdHits.ItemsSource = Nothing
                    txtStatus.Text = String.Empty
                Else
                    txtSearch.Text = String.Empty
                End If

                txtSearch.Focus()

            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click

        ' Topmost keeps the About box above the main window, which may itself be topmost when
        ' SetOnTop is on.
        Dim frmAbout As New winAbout() With {
            .Topmost = True
        }

        frmAbout.ShowDialog()

    End Sub

    Private Sub mnuCountries_Click(sender As Object, e As RoutedEventArgs) Handles mnuCountries.Click

        Dim frmCountries As New winCountries()

        frmCountries.ShowDialog()

    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click

        Me.Close()

    End Sub

    Private Sub mnuMovieGenreExclusions_Click(sender As Object, e As RoutedEventArgs) Handles mnuMovieGenreExclusions.Click

        Dim frmMovieGenres As New winMovieGenres

        frmMovieGenres.ShowDialog()

    End Sub

    Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click

        Try

            Dim strHelpFile As String = Path.Combine(My.Application.Info.DirectoryPath,
                                                     "TmdbInfo.chm")

            If File.Exists(strHelpFile) Then
                Process.Start(strHelpFile)
            Else
                MessageBox.Show("No help file available", "TmdbInfo", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try


    End Sub

    Private Sub mnuJobMap_Click(sender As Object, e As RoutedEventArgs) Handles mnuJobMap.Click

        Try

            Dim strJobMapFile As String = Path.Combine(My.Application.Info.DirectoryPath,
                                                       "JobMap.exe")

            If File.Exists(strJobMapFile) Then
                Process.Start(strJobMapFile)
            Else
                MessageBox.Show("Oops! JobMap.exe seems to be missing!", "TmdbInfo", MessageBoxButton.OK, MessageBoxImage.Stop)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click

        Try

            Dim frmSettings As New winSettings() With {
                .Topmost = True,
                .Owner = Me
            }

            ' ShowDialog gives a nullable Boolean, so only an accepted dialog reapplies the on-top
            ' setting; turning it off clears Topmost directly.
            If frmSettings.ShowDialog Then

                If clsSettings.SetOnTop Then
                    clsTopmost.SetMeOntop(Me)
                Else
                    Me.Topmost = False
                End If

            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuTvGenreExclusions_Click(sender As Object, e As RoutedEventArgs) Handles mnuTvGenreExclusions.Click

        Dim frmTvGenres As New winTvGenres

        frmTvGenres.ShowDialog()

    End Sub

    Private Sub OpenSearched()

        Try

            ' With no selected row, nothing is opened.
            If grdHits.SelectedIndex < 0 Then Exit Sub

            ' The hidden ID column is read as a string and passed unchanged to the detail window.
            Dim strID As String = CStr(CType(grdHits.SelectedItem, DataRowView)("ID"))

            ' GridStatus decides the window, not the current combo text, so changing the search
            ' type after a search still opens hits as the type they were found with.
            Select Case GridStatus

                Case cMovieTitle
                    Dim frmMovie As New winMovie(strID) With {
                        .Tag = Me
                    }

                    ' UseDialog chooses between a modal window and a modeless one; a modeless
                    ' window lets several detail windows stay open at once.
                    If clsSettings.UseDialog Then
                        frmMovie.ShowDialog()
                    Else
                        frmMovie.Show()
                    End If

                Case cTvTitle

                    ' The television window takes a second argument, which is passed empty here.
                    Dim frmTeleVision As New winTelevision(strID, String.Empty) With {
                        .Tag = Me
                    }

                    If clsSettings.UseDialog Then
                        frmTeleVision.ShowDialog()
                    Else
                        frmTeleVision.Show()
                    End If

                Case cPerson

                    Dim frmPerson As New winPerson(strID) With {
                        .Tag = Me
                    }

                    If clsSettings.UseDialog Then
                        frmPerson.ShowDialog()
                    Else
                        frmPerson.Show()
                    End If

                Case cCompany

                    Dim frmCompany As New winCompany(strID) With {
                        .Tag = Me
                    }

                    If clsSettings.UseDialog Then
                        frmCompany.ShowDialog()
                    Else
                        frmCompany.Show()
                    End If

            End Select

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Starts a search without waiting for its rows, which arrive later through SearchDone rather
    ''' than as a return value. Blank or whitespace-only text clears the status and returns before
    ''' anything else changes.
    ''' </summary>
    Private Sub Search(SearchArg As String)

        Try

            txtStatus.Text = String.Empty

            If SearchArg.Trim.Length = 0 Then Exit Sub

            ' GridStatus is set before the search runs, so it matches the rows SearchDone will
            ' show.
            GridStatus = cboSearchType.Text

            ' The search button is swapped for a progress bar and disabled until SearchDone
            ' restores it.
            ShowSearchBar(True)
            txtStatus.Text = "Searching ..."

            ' The Tag of the selected mode item holds its clsSelection.eSelector value.
            Dim enuSearch As clsSelection.eSelector = CType(cboSearchMode.SelectedItem.Tag, clsSelection.eSelector)

            Select Case cboSearchType.Text

                Case cMovieTitle
                    clsMovieSearch.Search(SearchArg.Trim, enuSearch)

                Case cTvTitle
                    clsTvSearch.Search(SearchArg.Trim, enuSearch)

                Case cPerson
                    clsPersonSearch.Search(SearchArg.Trim, enuSearch)

                Case cCompany
                    clsCompany.Search(SearchArg.Trim, enuSearch)

            End Select

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Handles the SearchDone event of all four search classes. Success is False when the search
    ''' stopped on g_Abort, and the rows found so far are still shown. ItemsSource is cleared first
    ''' so that a view the grid already holds, such as the same table's DefaultView from a repeat
    ''' search, is bound again.
    ''' </summary>
    Private Sub SearchDone(Success As Boolean, View As DataView)
        Try

            ShowSearchBar(False)
            grdHits.ItemsSource = Nothing
            grdHits.ItemsSource = View
            If Success Then
                txtStatus.Text = $"{View.Count} matches."
            Else
                txtStatus.Text = "Aborted!"
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub ShowSearchBar(Show As Boolean)

        Try

            If Show Then
                txtSearchButton.Visibility = Windows.Visibility.Hidden
                pbarSearchButton.Visibility = Windows.Visibility.Visible
                btnSearch.IsEnabled = False
            Else
                txtSearchButton.Visibility = Windows.Visibility.Visible
                pbarSearchButton.Visibility = Windows.Visibility.Hidden
                btnSearch.IsEnabled = True
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub txtSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyUp

        Try

            If e.Key = Key.Return Then
                Search(txtSearch.Text)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Order matters here. Settings load before anything reads clsSettings, selector items exist
    ''' before the saved mode is matched by Tag, the four type items are added before SearchType
    ''' restores the index, and each search class is initialized before its SearchDone is wired.
    ''' dockMain is enabled only after every step succeeds; an exception skips it.
    ''' </summary>
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try

            clsSettings.Load()
            clsGenres.Initialize()
            clsParser.Load()

            ' The common names load is awaited before the rest of startup; a load error only
            ' warns, and startup continues.
            Await g_CommonNames.LoadNames()

            If g_CommonNames.LoadError Then
                MessageBox.Show("Common name list could not be loaded!" & vbCrLf &
                                "Common names will not be assigned automatically!", "TmdbInfo",
                                MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If

            If clsSettings.SetOnTop Then
                clsTopmost.SetMeOntop(Me)
            End If

            InitialData()

            ' The birth-year data is created here for later lookups such as GetBirthYear in the
            ' television window.
            g_ByData = New BirthYear.ByData
            g_ByData.Initialize()

            clsSelection.InitiateSelector(cboSearchMode)

            For ix = 0 To cboSearchMode.Items.Count - 1

                Dim cbo As ComboBoxItem = CType(cboSearchMode.Items(ix), ComboBoxItem)
                ' The first item whose Tag equals the saved mode is selected.
                If cbo.Tag = clsSettings.SearchMode Then
                    cbo.IsSelected = True
                    Exit For
                End If

            Next

            Dim cboMovie As New ComboBoxItem
            cboMovie.Content = cMovieTitle
            cboSearchType.Items.Add(cboMovie)

            Dim cboTv As New ComboBoxItem
            cboTv.Content = cTvTitle
            cboSearchType.Items.Add(cboTv)

            Dim cboPerson As New ComboBoxItem
            cboPerson.Content = cPerson
            cboSearchType.Items.Add(cboPerson)

            Dim cboCompany As New ComboBoxItem
            cboCompany.Content = cCompany
            cboSearchType.Items.Add(cboCompany)
            ' Restores the saved index, which depends on the items being added in this order.
            cboSearchType.SelectedIndex = clsSettings.SearchType

            clsMovieSearch.Initialize()
            AddHandler clsMovieSearch.SearchDone, AddressOf Me.SearchDone

            clsTvSearch.Initialize()
            AddHandler clsTvSearch.SearchDone, AddressOf Me.SearchDone

            clsPersonSearch.Initialize()
            AddHandler clsPersonSearch.SearchDone, AddressOf Me.SearchDone

            clsCompany.Initialize()
            AddHandler clsCompany.SearchDone, AddressOf Me.SearchDone

            clsCountries.Initialize()

            dockMain.IsEnabled = True

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

End Class
