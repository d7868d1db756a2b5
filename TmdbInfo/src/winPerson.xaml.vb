' Shows one person's details from TMDbLib in a WPF window: portrait, name with life years,
' aliases, biography, homepage, birthplace, and a grid of movie and TV credits. On load it builds
' an in-memory DataTable and fetches the person together with both credit lists. Each credit
' becomes a row through AddToTable, and the grid is bound to the table's default view sorted
' newest first. The table and the movie and TV counters are shared state written only by
' AddToTable, so Initialize must run before any row is added. The grid drives the rest: opening a
' title by its hidden ID column, a forward find bar and a sort dialog that replaces the view's
' sort string.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports TMDbLib.Objects.People
Imports System.Windows.Media

Public Class winPerson
    Private Const cID As String = "ID"
    Private Const cTitle As String = "Title"
    Private Const cRole As String = "Role"
    Private Const cYear As String = "Year"
    Private Const cCredType As String = "Type"
    ''' <summary>
    ''' Combining both flags makes the single person request also return movie and TV credits, which
    ''' AddMovieTitles and AddTvCredits read from the returned Person.
    ''' </summary>
    Private cMethods As PersonMethods = PersonMethods.MovieCredits Or PersonMethods.TvCredits
    ''' <summary>
    ''' One row per credit, with columns ID, Title, Role, Year (Int32) and Type; created by
    ''' Initialize and bound to the grid through its DefaultView.
    ''' </summary>
    Private m_DataTable As DataTable
    Private m_ID As Integer
    Private m_ImdbId As String
    ''' <summary>
    ''' Counts rows rather than distinct titles, so a person who both acted in and directed the same
    ''' movie adds two to this count.
    ''' </summary>
    Private m_MovieCount As Integer
    Private m_Person As String
    Private m_TvCount As Integer

    Public Sub New(ByVal ID As String)
        InitializeComponent()
        ' The string argument is implicitly converted to the Integer field here.
        m_ID = ID
    End Sub

    ''' <summary>
    ''' Adds cast credits first and then crew credits, as Movie rows. Adult titles are skipped
    ''' unless the setting allows them. A cast credit with character "Rick" gets the role "Actor:
    ''' Rick".
    ''' </summary>
    Private Sub AddMovieTitles(ByVal Creds As MovieCredits)
        Dim Role As String
        Dim Title As String
        Dim Year As Integer
        Dim ID As String

        Try
            For Each m In Creds.Cast
                If m.Adult Then
                    If Not clsSettings.AllowAdultTitles Then Continue For
                End If
                ID = m.Id
                Title = m.Title
                Role = "Actor"
                ' In VB, a Nothing character compares equal to String.Empty, so a missing
                ' character also leaves the role as plain "Actor".
                If Not m.Character = String.Empty Then Role = String.Format("Actor: {0}", m.Character)
                ' Year is reset on every pass because the variable is reused; without this, a
                ' credit with no release date would inherit the previous credit's year. A value of
                ' 0 marks an unknown date.
                Year = 0
                If m.ReleaseDate.HasValue Then Year = m.ReleaseDate.Value.Year

                AddToTable(ID, Title, Role, Year, "Movie")
            Next

            For Each c In Creds.Crew
                If c.Adult Then
                    If Not clsSettings.AllowAdultTitles Then Continue For
                End If
                ID = c.Id
                Title = c.Title
                Role = c.Job
                Year = 0
                If c.ReleaseDate.HasValue Then Year = c.ReleaseDate.Value.Year

                AddToTable(ID, Title, Role, Year, "Movie")
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Any Type other than "Movie" is counted as TV. If building or adding the row throws, the
    ''' error is shown and neither counter changes.
    ''' </summary>
    Private Sub AddToTable(ByVal ID As String,
                           ByVal Title As String,
                           ByVal Role As String,
                           ByVal Year As Integer,
                           ByVal Type As String)

        Try
            Dim dr As DataRow
            dr = m_DataTable.NewRow
            dr.Item(cID) = ID
            dr.Item(cTitle) = Title
            dr.Item(cRole) = Role
            dr.Item(cYear) = Year
            dr.Item(cCredType) = Type
            m_DataTable.Rows.Add(dr)
            If Type = "Movie" Then
                m_MovieCount += 1
            Else
                m_TvCount += 1
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors AddMovieTitles for series: it uses Name and FirstAirDate in place of Title and
    ''' ReleaseDate and tags each row "Television".
    ''' </summary>
    Private Sub AddTvCredits(ByVal Creds As TvCredits)
        Dim Role As String
        Dim Title As String
        Dim Year As Integer
        Dim ID As String

        Try
            For Each t In Creds.Cast
                ID = t.Id
                Title = t.Name
                Role = "Actor"
                If Not t.Character = String.Empty Then Role = String.Format("Actor: {0}", t.Character)
                Year = 0
                If t.FirstAirDate.HasValue Then Year = t.FirstAirDate.Value.Year

                AddToTable(ID, Title, Role, Year, "Television")
            Next

            For Each c In Creds.Crew
                ID = c.Id
                Title = c.Name
                Role = c.Job
                Year = 0
                If c.FirstAirDate.HasValue Then Year = c.FirstAirDate.Value.Year

                AddToTable(ID, Title, Role, Year, "Television")
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub btnCloseSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseSearch.Click
        Try
            ' Clears the OrangeRed "not found" marker left by txtFind_KeyDown before the find bar
            ' is hidden.
            txtClose.Background = Brushes.Transparent
            txtFind.Text = String.Empty
            dpFind.Visibility = Visibility.Collapsed
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the portrait as currently displayed. It paints the image control with a VisualBrush
    ''' onto a DrawingVisual, then renders that into a bitmap of the control's actual size.
    ''' </summary>
    Private Sub cmnuCopy_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCopy.Click
        Try
            Dim w = imgPerson.ActualWidth
            Dim h = imgPerson.ActualHeight

            'Setting the default pixel size to 96 ensures that the bitmap created for the Visual will be 1 pixel for 1 unit in the XAML.

            Dim rtb As New System.Windows.Media.Imaging.RenderTargetBitmap(w, h, 96, 96, PixelFormats.Default)
            Dim dv As New DrawingVisual()
            Using dc As DrawingContext = dv.RenderOpen()
                'Use a brush to fill a rectangle with the same size as the Visual.
                Dim vb As New VisualBrush(imgPerson)
                ' The rectangle starts at the origin and matches the bitmap size, so the brush
                ' fills the whole bitmap.
                dc.DrawRectangle(vb, Nothing, New Rect(New Point(), New Size(w, h)))
            End Using

            rtb.Render(dv)
            Clipboard.SetImage(rtb)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub cmnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles cmnuOpen.Click
        OpenTitle()
    End Sub

    Private Sub cmnuSort_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSort.Click
        Try
            Dim Win As New winSortPerson
            With Win
                .Owner = Me
                ' The dialog starts from the view's current sort string, which is "Year DESC"
                ' after load.
                .SortOrder = CType(grdTitles.ItemsSource, DataView).Sort
                If Win.ShowDialog Then
                    Dim view = CollectionViewSource.GetDefaultView(grdTitles.ItemsSource)
                    ' Clears any SortDescriptions on the grid's default view, such as those a
                    ' column header click adds, so that only the chosen Sort string applies.
                    view.SortDescriptions.Clear()
                    m_DataTable.DefaultView.Sort = .SortOrder
                    grdTitles.ItemsSource = m_DataTable.DefaultView
                End If
            End With
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub grdTitles_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs) Handles grdTitles.AutoGeneratingColumn
        Try
            ' The ID column stays hidden because it is needed only by OpenTitle to open the
            ' selected title.
            If CStr(e.Column.Header) = cID Then e.Column.Visibility = Visibility.Collapsed
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub grdTitles_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles grdTitles.MouseDoubleClick
        OpenTitle()
    End Sub

    Private Sub hlink_Click(sender As Object, e As RoutedEventArgs) Handles hlink.Click
        Try
            Dim Target As Uri = hlink.NavigateUri
            ' The homepage URI is built as RelativeOrAbsolute, so relative or non-web values stop
            ' here and only absolute http or https links reach Process.Start.
            If Target Is Nothing OrElse Not Target.IsAbsoluteUri Then Exit Sub
            If Target.Scheme <> Uri.UriSchemeHttp AndAlso Target.Scheme <> Uri.UriSchemeHttps Then Exit Sub
            Process.Start(Target.AbsoluteUri)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub Initialize()
        Try
            m_DataTable = New DataTable
            Dim colID As DataColumn = New DataColumn(cID)
            Dim colTitle As DataColumn = New DataColumn(cTitle)
            Dim colRole As DataColumn = New DataColumn(cRole)
            Dim colYear As DataColumn = New DataColumn(cYear, Type.GetType("System.Int32"))
            Dim colCredType As DataColumn = New DataColumn(cCredType)
            With m_DataTable.Columns
                .Add(colID)
                .Add(colTitle)
                .Add(colRole)
                .Add(colYear)
                .Add(colCredType)
            End With
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the selected row's title using the hidden ID and the Type column, passing the person's
    ''' name set during load. The new window gets this window as its Tag.
    ''' </summary>
    Private Sub OpenTitle()
        Try
            If grdTitles.SelectedItem Is Nothing Then Exit Sub

            Dim Selection As DataRowView = grdTitles.SelectedItem

            Dim ID As String = CStr(Selection.Item(cID))
            Select Case CStr(Selection.Item(cCredType))
                Case "Movie"
                    Dim Win As New winMovie(ID, m_Person)
                    Win.Tag = Me
                    If (clsSettings.UseDialog) Then
                        Win.ShowDialog()
                    Else
                        Win.Show()
                    End If

                Case "Television"
                    ' Holding Shift inverts PreScreen only for this television window. The saved
                    ' value is restored once Show or ShowDialog returns.
                    Dim SavePreScreen As Boolean = clsSettings.PreScreen

                    If My.Computer.Keyboard.ShiftKeyDown Then
                        clsSettings.PreScreen = Not clsSettings.PreScreen
                    End If

                    Dim Win As New winTelevision(ID, m_Person)
                    Win.Tag = Me
                    If clsSettings.UseDialog Then Win.ShowDialog() Else Win.Show()

                    clsSettings.PreScreen = SavePreScreen
            End Select
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub Portrait(ByVal DetailPerson As Person)
        Dim PortraitUri As Uri
        Dim strImage As String

        Try
            ' With no profile path the image is left empty. Otherwise the path is appended to
            ' TMDB's image host at the h632 size.
            If DetailPerson.ProfilePath Is Nothing Then Exit Sub

            strImage = String.Format("https://image.tmdb.org/t/p/h632/{0}", DetailPerson.ProfilePath)

            PortraitUri = New Uri(strImage)
            imgPerson.Source = New BitmapImage(PortraitUri)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub txtFind_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles txtFind.KeyDown
        Try
            ' Matching is case-insensitive because both the search text and each title are
            ' lowered.
            Dim FindString As String = txtFind.Text.Trim.ToLower
            Dim FoundValue As Boolean = False

            ' Every key clears the not-found marker, but only Enter with non-blank text runs a
            ' search.
            txtClose.Background = Brushes.Transparent
            If Not e.Key = Key.Enter Then Exit Sub
            If FindString.Length = 0 Then Exit Sub

            ' The search starts just after the current selection, so repeated Enter steps through
            ' matches in the grid's current sort order. With matches at rows 2 and 7 and row 2
            ' selected, it finds 7. The next Enter finds nothing and resets the selection to -1,
            ' so the following search starts at 0 and finds 2 again.
            For k As Integer = grdTitles.SelectedIndex + 1 To grdTitles.Items.Count - 1
                Dim Title As String = CStr(CType(grdTitles.Items.Item(k), DataRowView).Row.Item(cTitle)).ToLower
                ' Combo index 0 means exact match, 1 means prefix and 2 means substring; any other
                ' index never matches.
                Select Case cboSearch.SelectedIndex
                    Case 0 ' Equals
                        FoundValue = (FindString = Title)
                    Case 1 ' StartsWith
                        FoundValue = Title.StartsWith(FindString)
                    Case 2 'Contains
                        FoundValue = Title.Contains(FindString)
                End Select

                If FoundValue Then
                    grdTitles.SelectedIndex = k
                    grdTitles.ScrollIntoView(grdTitles.Items(0))
                    grdTitles.ScrollIntoView(grdTitles.SelectedItem)
                    Exit For
                End If
            Next

            If Not FoundValue Then
                ' On no match the grid scrolls to the top, the selection is cleared and the close
                ' button turns OrangeRed.
                If grdTitles.Items.Count > 0 Then grdTitles.ScrollIntoView(grdTitles.Items(0))
                grdTitles.SelectedIndex = -1
                txtClose.Background = Brushes.OrangeRed
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub txtName_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles txtName.MouseDown
        Try
            ' Only a double click opens the person's IMDb page, using the ImdbId stored during
            ' load.
            If Not e.ClickCount > 1 Then Exit Sub
            Process.Start(String.Format("https://www.imdb.com/name/{0}/", m_ImdbId))
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub winPerson_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        Try
            ' Escape and Backspace both close the window, and Ctrl+F reveals the find bar and
            ' focuses its text box.
            If e.Key = Key.Escape Then
                Me.Close()
            ElseIf e.Key = Key.Back Then
                Me.Close()
            End If

            If My.Computer.Keyboard.CtrlKeyDown AndAlso e.Key = Key.F Then
                dpFind.Visibility = Visibility.Visible
                txtFind.Focus()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub winPerson_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If Not clsSettings.PreScreen Then PIcon.Visibility = Visibility.Hidden

            clsTopmost.SetMeOntop(Me)
            Initialize()
            ' Result blocks the UI thread until the request finishes. Initialize must come first,
            ' because the Add methods below write into m_DataTable.
            Dim Person As Person = g_Client.GetPersonAsync(m_ID, cMethods).Result
            ' m_Person is kept for OpenTitle, which passes it to the movie and television windows.
            m_Person = Person.Name
            m_ImdbId = Person.ImdbId

            Portrait(Person)

            ' A person born 1930 who died 2020 shows "Name (1930 - 2020)". A living person shows
            ' "Name (1930)", and with no birthday the text is "Name (birth year unknown)".
            Dim BirthYear As String = "birth year unknown"
            Dim DeathYear As String = Nothing
            If Not IsNothing(Person.Birthday) Then
                BirthYear = CStr(Person.Birthday.Value.Year)
            End If
            If Not IsNothing(Person.Deathday) Then
                DeathYear = CStr(Person.Deathday.Value.Year)
            End If

            If DeathYear Is Nothing Then
                txtName.Text = String.Format("{0} ({1})", Person.Name, BirthYear)
            Else
                txtName.Text = String.Format("{0} ({1} - {2})", Person.Name, BirthYear, DeathYear)
            End If

            ' Aliases are shown one per line.
            If Not Person.AlsoKnownAs Is Nothing Then txtKnownAs.Text = String.Join(vbCrLf, Person.AlsoKnownAs.ToArray)
            If Not Person.Biography Is Nothing Then txtBiography.Text = Person.Biography
            If Not Person.Homepage Is Nothing AndAlso
               Not Person.Homepage = String.Empty Then
                hlink.NavigateUri = New Uri(Person.Homepage, UriKind.RelativeOrAbsolute)
                txtHomepage.Text = Person.Homepage
            Else
                gbHomePage.Visibility = Visibility.Collapsed
            End If
            If Not Person.PlaceOfBirth Is Nothing Then txtPlaceOfBirth.Text = Person.PlaceOfBirth

            AddMovieTitles(Person.MovieCredits)
            AddTvCredits(Person.TvCredits)

            Dim DView As DataView = m_DataTable.DefaultView
            ' Newest credits come first, and undated credits with Year 0 fall to the bottom.
            DView.Sort = "Year DESC"
            grdTitles.ItemsSource = DView
            Images.ShowPersonImages(m_ID)

            ' The counts come from AddToTable and include adult movies only when they were not
            ' skipped.
            txtTitleCount.Text = String.Format("{0} movies and {1} TV shows.", m_MovieCount, m_TvCount)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winPerson_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        ' The mouse back button (XButton1) closes the window, like Escape and Backspace.
        If e.ChangedButton = Input.MouseButton.XButton1 Then Close()
    End Sub
End Class
