' Shows one TMDb movie by ID in a window, with cast and crew grids backed by two DataTables that
' the Loaded handler builds and fills from the movie's credits. Each credit name is swapped for a
' single known common name if one exists, and a birth year is attached when the TMDb birthday
' agrees with the local birth-year data. Crew rows also get a department order and a job-map
' match. Context menus find the selected row by its RowID to edit or reparse names, copy to the
' profiler, or open person and gallery windows. Picture flags are filled in later on a background
' task.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Newtonsoft.Json
Imports TmdbInfo.clsParser
Imports TMDbLib.Objects.Movies
Imports TMDbLib.Objects.Search

Public Class winMovie

#Region "Fields"

  ''' <summary>
  ''' Flags OR-ed together tell GetMovieAsync which extra sections to return with the movie; the
  ''' Loaded handler reads Credits and Similar directly, so removing either flag changes what it
  ''' finds there.
  ''' </summary>
  Private Const cTitleMethods As MovieMethods =
    MovieMethods.AlternativeTitles Or
    MovieMethods.Credits Or
    MovieMethods.Keywords Or
    MovieMethods.Releases Or
    MovieMethods.ReleaseDates Or
    MovieMethods.Similar

  ''' <summary>
  ''' Column names shared by InitializeTable, the Add methods, the grid header checks and the row
  ''' filters; Select filters and the crew Sort string spell some of them as literals ("RowID",
  ''' "Match", "Order"), so a rename must change those too.
  ''' </summary>
  Private Const cRowID = "RowID"
  Private Const cID = "ID"
  Private Const cName = "Name"
  Private Const cRole = "Role"
  Private Const cDepartment = "Department"
  Private Const cOrder = "Order"
  Private Const cMatch = "Match"
  Private Const cHasPic = "Pic"
  Private Const cFname = "Fname"
  Private Const cMname = "Mname"
  Private Const cLName = "Lname"
  Private Const cBirthYear = "BirthYear"
  Private Const cUncredited = "Uncredited"
  Private Const cCredAs = "CredAs"
  ''' <summary>
  ''' The BC column holds "B" when a birth year was found, "C" when the shown name differs from the
  ''' credited name, or "BC" for both.
  ''' </summary>
  Private Const cBC = "BC"

  Private m_CastDataTable As DataTable
  Private m_CrewDataTable As DataTable
  Private m_DetailMovie As Movie
  ''' <summary>
  ''' Movie ID kept as text; it goes to GetMovieAsync and winGallery, and through CInt to the images
  ''' control.
  ''' </summary>
  Private m_ID As String
  ''' <summary>
  ''' Stays empty until Loaded copies the IMDb ID; the title double-click only acts when it is
  ''' non-empty.
  ''' </summary>
  Private m_ImdbID As String = String.Empty
  ''' <summary>
  ''' Department/Job map used by CheckMatch; Nothing when reading it failed, and then no crew row
  ''' matches.
  ''' </summary>
  Private m_JobTable As DataTable
  ''' <summary>
  ''' Name to select in the grids after loading; Nothing means no preselection.
  ''' </summary>
  Private m_Person As String

#End Region ' Fields

#Region "Constructors"

  ''' <summary>
  ''' Opens the movie without picking a person.
  ''' </summary>
  Public Sub New(ID As String)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    m_ID = ID
    m_Person = Nothing

  End Sub

  ''' <summary>
  ''' Opens the movie and later selects the first cast and crew row whose Name equals Person.
  ''' </summary>
  Public Sub New(ID As String, Person As String)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    m_ID = ID
    m_Person = Person

  End Sub

#End Region ' Constructors

#Region "Methods"

  ''' <summary>
  ''' Appends one row per cast member, skipping "(uncredited)" roles unless the setting allows them.
  ''' If the common-name lookup returns exactly one entry and its first pipe-separated field differs
  ''' from the TMDb name, that field becomes Name and the TMDb name goes to CredAs. Example: TMDb
  ''' "Jon Smith" with one entry "John Smith|…" gives Name "John Smith", CredAs "Jon Smith", BC "C",
  ''' or "BC" if a birth year is found. An exception stops the loop, and rows already added remain.
  ''' </summary>
  Private Sub AddCast(CastMembers As List(Of Cast))

    Dim commonName As String
    Dim uncredited As Boolean
    Dim birthYear As Integer
    Dim bcFlag As String
    Dim credas As String

    Try

      For Each castmember In CastMembers

        Dim commonNames = g_CommonNames.GetCommonName(castmember.Name)
        ' With zero or several matches, or a match equal to the TMDb name, the TMDb name is kept
        ' unchanged.
        If commonNames.Count = 1 AndAlso commonNames(0).Split("|"c)(0) <> castmember.Name Then
          commonName = commonNames(0).Split("|"c)(0)
          credas = castmember.Name
        Else
          commonName = castmember.Name
          credas = String.Empty
        End If
        ' Tested in lower case, so "(Uncredited)" also counts.
        uncredited = castmember.Character.ToLower.EndsWith("(uncredited)")
        If clsSettings.AllowUncredited = True OrElse uncredited = False Then
          ' May fetch the person from TMDb, so each cast row can cost one request on the calling
          ' thread.
          birthYear = GetBirthYear(commonName, castmember.Id)
          bcFlag = String.Empty
          If birthYear > 0 Then
            bcFlag = "B"
          End If
          If credas <> String.Empty Then
            bcFlag &= "C"
          End If
          With Me.m_CastDataTable
            Dim cr = .NewRow
            ' RowID counts up from 1 in insertion order; the edit and reparse handlers look rows
            ' up by it, so each value must stay unique within the table.
            cr(cRowID) = .Rows.Count + 1
            cr(cID) = castmember.Id
            cr(cName) = commonName
            cr(cFname) = ParseName(commonName).FirstName
            cr(cMname) = ParseName(commonName).MiddleName
            cr(cLName) = ParseName(commonName).LastName
            cr(cRole) = castmember.Character
            cr(cUncredited) = uncredited
            cr(cBirthYear) = birthYear
            cr(cCredAs) = credas
            cr(cBC) = bcFlag
            .Rows.Add(cr)
          End With
        End If

      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Same name and birth-year handling as AddCast, but no crew row is skipped; it also records
  ''' department, job, the department's sort order and whether the department/job pair is in the job
  ''' map.
  ''' </summary>
  Private Sub AddCrew(CrewMembers As List(Of TMDbLib.Objects.General.Crew))

    Dim commonName As String
    Dim credas As String
    Dim birthYear As Integer
    Dim bcFlag As String

    Try
      For Each crewmember In CrewMembers

        Dim commonNames = g_CommonNames.GetCommonName(crewmember.Name)
        If commonNames.Count = 1 AndAlso commonNames(0).Split("|"c)(0) <> crewmember.Name Then
          commonName = commonNames(0).Split("|"c)(0)
          credas = crewmember.Name
        Else
          commonName = crewmember.Name
          credas = String.Empty
        End If
        birthYear = GetBirthYear(commonName, crewmember.Id)
        bcFlag = String.Empty
        If birthYear > 0 Then
          bcFlag = "B"
        End If
        If credas <> String.Empty Then
          bcFlag &= "C"
        End If
        With Me.m_CrewDataTable
          Dim cr = .NewRow
          cr(cRowID) = .Rows.Count + 1
          cr(cID) = crewmember.Id
          cr(cName) = commonName
          cr(cFname) = ParseName(commonName).FirstName
          cr(cMname) = ParseName(commonName).MiddleName
          cr(cLName) = ParseName(commonName).LastName
          cr(cDepartment) = crewmember.Department
          cr(cRole) = crewmember.Job
          cr(cOrder) = GetOrder(crewmember.Department)
          cr(cMatch) = CheckMatch(crewmember.Department, crewmember.Job)
          cr(cBirthYear) = birthYear
          cr(cCredAs) = credas
          cr(cBC) = bcFlag
          .Rows.Add(cr)
        End With
      Next
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Looks up the exact department and job pair in the job map with a DataTable.Select expression.
  ''' </summary>
  Private Function CheckMatch(department As String, job As String) As Boolean

    CheckMatch = False

    Try
      ' Without a job map (its file missing or unreadable) nothing matches.
      If m_JobTable Is Nothing Then Exit Function
      ' Doubling single quotes keeps a job such as "Director's Assistant" valid inside the quoted
      ' filter literal ("Director''s Assistant").
      Dim newjob = job.Replace("'", "''")
      CheckMatch = m_JobTable.Select(String.Format("Department = '{0}' AND Job = '{1}'", department, newjob)).Count > 0
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Function

  ''' <summary>
  ''' Copies only the cast when CastCrewCheckRunning returns False or Ctrl is held; otherwise cast
  ''' and crew are copied together.
  ''' </summary>
  Private Sub cmnuCopyCast_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCopyCast.Click
    If CastCrewCheckRunning() = False OrElse My.Computer.Keyboard.CtrlKeyDown Then
      clsProfilerCopy.CopyCast(m_CastDataTable, m_DetailMovie.Title)
    Else
      clsProfilerCopy.CopyBoth(m_CastDataTable, m_CrewDataTable, m_DetailMovie.Title)
    End If
  End Sub

  ''' <summary>
  ''' Same rule as the cast copy: crew alone when CastCrewCheckRunning returns False or Ctrl is
  ''' held, otherwise both tables.
  ''' </summary>
  Private Sub cmnuCopyCrew_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCopyCrew.Click
    If CastCrewCheckRunning() = False OrElse My.Computer.Keyboard.CtrlKeyDown Then
      clsProfilerCopy.CopyCrew(m_CrewDataTable, m_DetailMovie.Title)
    Else
      clsProfilerCopy.CopyBoth(m_CastDataTable, m_CrewDataTable, m_DetailMovie.Title)
    End If
  End Sub

  ''' <summary>
  ''' Topmost is switched off while the name editor is open and set back to its earlier value
  ''' afterward.
  ''' </summary>
  Private Sub cmnuEditCastName_Click(sender As Object, e As RoutedEventArgs) Handles cmnuEditCastName.Click

    Try
      If grdCast.SelectedIndex >= 0 AndAlso
          grdCast.SelectedItem IsNot Nothing Then
        Dim tempTop = Me.Topmost
        Me.Topmost = False
        Dim selected = DirectCast(grdCast.SelectedItem, DataRowView)
        Dim rowId = CInt(selected.Row(cRowID))
        ' The DataRow is taken from the table by RowID, not from the view, and is handed to
        ' winEditName; indexing (0) needs exactly that RowID to exist.
        Dim record = m_CastDataTable.Select(String.Format("RowID = {0}", rowId.ToString))(0)
        Dim win = New winEditName(record)
        win.Owner = Me
        win.ShowDialog()
        Me.Topmost = tempTop
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  Private Sub cmnuEditCrewName_Click(sender As Object, e As RoutedEventArgs) Handles cmnuEditCrewName.Click

    Try
      If grdCrew.SelectedIndex >= 0 AndAlso
          grdCrew.SelectedItem IsNot Nothing Then
        Dim tempTop = Me.Topmost
        Me.Topmost = False
        Dim selected = DirectCast(grdCrew.SelectedItem, DataRowView)
        Dim rowId = CInt(selected.Row(cRowID))
        Dim record = m_CrewDataTable.Select(String.Format("RowID = {0}", rowId.ToString))(0)
        Dim win = New winEditName(record)
        win.Owner = Me
        win.ShowDialog()
        Me.Topmost = tempTop
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Opens the gallery with False as the second argument, where the cast gallery passes True; it is
  ''' modal only when UseDialog is set.
  ''' </summary>
  Private Sub cmnuGalleryCrew_Click(sender As Object, e As RoutedEventArgs) Handles cmnuGalleryCrew.Click

    Try
      Dim win = New winGallery(m_ID, False)
      win.Tag = Me
      If clsSettings.UseDialog Then
        win.ShowDialog()
      Else
        win.Show()
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  Private Sub cmnuGallery_Click(sender As Object, e As RoutedEventArgs) Handles cmnuGallery.Click

    Try
      Dim win = New winGallery(m_ID, True)
      win.Tag = Me
      If clsSettings.UseDialog Then
        win.ShowDialog()
      Else
        win.Show()
      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' After the reparse dialog is accepted, every row in both tables whose first, middle and last
  ''' names equal the selected row's current parts takes the chosen parts. This keeps a person who
  ''' appears in both cast and crew consistent. The cast table is updated first.
  ''' </summary>
  Private Sub cmnuReparseCast_Click(sender As Object, e As RoutedEventArgs) Handles cmnuReparseCast.Click

    Try
      If grdCast.SelectedIndex >= 0 AndAlso
          grdCast.SelectedItem IsNot Nothing Then
        Dim tempTop = Me.Topmost
        Me.Topmost = False
        Dim selected = DirectCast(grdCast.SelectedItem, DataRowView)
        Dim rowId = CInt(selected.Row(cRowID))
        Dim win = New winReparse(m_CastDataTable, rowId)
        win.ShowDialog()
        Me.Topmost = tempTop
        ' DialogResult is a nullable Boolean, so a closed or cancelled dialog (Nothing or False)
        ' makes no change.
        If win.DialogResult = True Then
          Dim selectedItem = win.SelectedItem
          ' Quotes are doubled because UpdateTable places these parts inside a quoted filter.
          Dim parsedname As New sParsedName With {
            .FirstName = selected(cFname).ToString.Replace("'", "''"),
            .MiddleName = selected(cMname).ToString.Replace("'", "''"),
            .LastName = selected(cLName).ToString.Replace("'", "''")
          }
          UpdateTable(m_CastDataTable, parsedname, selectedItem)
          UpdateTable(m_CrewDataTable, parsedname, selectedItem)
        End If
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Mirror of the cast reparse: the crew table is updated first, then the cast table.
  ''' </summary>
  Private Sub cmnuReparseCrew_Click(sender As Object, e As RoutedEventArgs) Handles cmnuReparseCrew.Click

    Try
      If grdCrew.SelectedIndex >= 0 AndAlso
          grdCrew.SelectedItem IsNot Nothing Then
        Dim tempTop = Me.Topmost
        Me.Topmost = False
        Dim selected = DirectCast(grdCrew.SelectedItem, DataRowView)
        Dim rowId = CInt(selected.Row(cRowID))
        Dim win = New winReparse(m_CrewDataTable, rowId)
        win.ShowDialog()
        Me.Topmost = tempTop
        If win.DialogResult = True Then
          Dim selectedItem = win.SelectedItem
          Dim parsedname As New sParsedName With {
            .FirstName = selected(cFname).ToString.Replace("'", "''"),
            .MiddleName = selected(cMname).ToString.Replace("'", "''"),
            .LastName = selected(cLName).ToString.Replace("'", "''")
          }
          UpdateTable(m_CrewDataTable, parsedname, selectedItem)
          UpdateTable(m_CastDataTable, parsedname, selectedItem)
        End If
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  Private Sub cmnuShowCastMember_Click(sender As Object, e As RoutedEventArgs) Handles cmnuShowCastMember.Click
    ShowCastMember()
  End Sub

  Private Sub cmnuShowCrewMember_Click(sender As Object, e As RoutedEventArgs) Handles cmnuShowCrewMember.Click
    ShowCrewMember()
  End Sub

  ''' <summary>
  ''' Runs on the worker thread started by FlagPictures and blocks on one TMDb person request per
  ''' row; Pic becomes True when a profile image path exists. An exception stops the rest of the
  ''' cast rows only, because the crew pass has its own Try.
  ''' </summary>
  Private Sub FlagCastPictures()
    Try
      For Each drow As DataRow In m_CastDataTable.Rows
        Dim person = g_Client.GetPersonAsync(CInt(drow(cID))).Result
        ' The request runs on the worker; the bound row is written on the window's thread.
        Dispatcher.Invoke(Sub() drow(cHasPic) = (person.ProfilePath IsNot Nothing))
      Next
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Crew counterpart of FlagCastPictures, run after it on the same worker.
  ''' </summary>
  Private Sub FlagCrewPictures()
    Try
      For Each drow As DataRow In m_CrewDataTable.Rows
        Dim person = g_Client.GetPersonAsync(CInt(drow(cID))).Result
        ' The request runs on the worker; the bound row is written on the window's thread.
        Dispatcher.Invoke(Sub() drow(cHasPic) = (person.ProfilePath IsNot Nothing))
      Next
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Async Sub, so the Loaded handler does not wait for it; cast flags are set first, then crew
  ''' flags, while the window is already usable.
  ''' </summary>
  Private Async Sub FlagPictures()
    Await Task.Run(Sub()
                     FlagCastPictures()
                     FlagCrewPictures()
                   End Sub)
  End Sub

  ''' <summary>
  ''' Returns the TMDb birth year only if the local birth-year data has an entry for the lowercased
  ''' name and one of its listed years begins with that year; otherwise 0. Example: birthday
  ''' 1956-07-09 with listed years {"1956", "1962"} returns 1956. The person is fetched only when
  ''' the name is known locally. Errors are shown and give 0.
  ''' </summary>
  Private Function GetBirthYear(Name As String, PersonID As Integer) As Integer

    Dim strRetVal = "0"

    Try
      Dim nameMatch = g_ByData.GetBirthYears(Name.ToLower)

      If nameMatch IsNot Nothing Then
        Dim person = g_Client.GetPersonAsync(PersonID).Result
        If person.Birthday IsNot Nothing Then
          Dim bd = person.Birthday.Value
          Dim year = CStr(bd.Year)
          For Each entry In nameMatch.BirthYears
            If entry.StartsWith(year) Then
              strRetVal = year
              Exit For
            End If
          Next
        End If
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

    Return CInt(strRetVal)

  End Function

  ''' <summary>
  ''' Gives the department's position in a fixed list for the crew sort, e.g. "Sound" gives 6. A
  ''' department not listed gives -1, so those rows sort ahead of Directing.
  ''' </summary>
  Private Function GetOrder(department As String) As Integer

    Dim deptarr = {
      "Directing",
      "Writing",
      "Production",
      "Camera",
      "Lighting",
      "Editing",
      "Sound",
      "Art",
      "Costume & Make-Up",
      "Crew",
      "Visual Effects"
    }

    Return Array.IndexOf(deptarr, department)

  End Function

  Private Sub grdCast_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles grdCast.MouseDoubleClick
    ShowCastMember()
  End Sub

  ''' <summary>
  ''' Selects the row under the pointer on right-click, so context-menu commands act on the row that
  ''' was clicked.
  ''' </summary>
  Private Sub grdCast_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles grdCast.PreviewMouseRightButtonDown
    Try
      Dim dgrid = DirectCast(sender, DataGrid)

      ' Get the element clicked.  (Will usually be be something in the datagrid
      ' instead of the datagrid row itself.)
      Dim clickedPoint As System.Windows.Point = e.GetPosition(dgrid)
      Dim clickedElement As DependencyObject =
          System.Windows.Media.VisualTreeHelper.HitTest(dgrid, clickedPoint).VisualHit

      ' Search up the visual tree until you hit the containing DataGridRow.
      While Not (TypeOf clickedElement Is DataGridRow) AndAlso (clickedElement IsNot Nothing)
        clickedElement = System.Windows.Media.VisualTreeHelper.GetParent(clickedElement)
      End While

      ' Cast clickedElement to a DataGridRow and set the DataGrid's selected item
      ' to this row (this does not happen automatically!).
      If TypeOf clickedElement Is DataGridRow Then
        Dim row = DirectCast(clickedElement, DataGridRow)
        dgrid.SelectedItem = row.Item
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Hides the ID, Order and Match columns, and hides Pic unless picture flagging is on. The Pic
  ''' header is blanked last, because after that the header no longer equals cHasPic.
  ''' </summary>
  Private Sub grdCrew_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs) _
                                                      Handles grdCrew.AutoGeneratingColumn
    Try
      Select Case CStr(e.Column.Header)
        Case cID,
            cOrder,
            cMatch
          e.Column.Visibility = Visibility.Collapsed
      End Select
      If CStr(e.Column.Header) = cHasPic AndAlso
            clsSettings.FlagPictures = False Then
        e.Column.Visibility = Visibility.Collapsed
      End If
      If CStr(e.Column.Header) = cHasPic Then
        e.Column.Header = " "
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub grdCrew_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles grdCrew.MouseDoubleClick
    ShowCrewMember()
  End Sub

  ''' <summary>
  ''' Crew copy of the cast right-click row selection.
  ''' </summary>
  Private Sub grdCrew_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles grdCrew.PreviewMouseRightButtonDown
    Try
      Dim dgrid = DirectCast(sender, DataGrid)

      ' Get the element clicked.  (Will usually be be something in the datagrid
      ' instead of the datagrid row itself.)
      Dim clickedPoint As System.Windows.Point = e.GetPosition(dgrid)
      Dim clickedElement As DependencyObject =
          System.Windows.Media.VisualTreeHelper.HitTest(dgrid, clickedPoint).VisualHit

      ' Search up the visual tree until you hit the containing DataGridRow.
      While Not (TypeOf clickedElement Is DataGridRow) AndAlso (clickedElement IsNot Nothing)
        clickedElement = System.Windows.Media.VisualTreeHelper.GetParent(clickedElement)
      End While

      ' Cast clickedElement to a DataGridRow and set the DataGrid's selected item
      ' to this row (this does not happen automatically!).
      If TypeOf clickedElement Is DataGridRow Then
        Dim row = DirectCast(clickedElement, DataGridRow)
        dgrid.SelectedItem = row.Item
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the job map from ReadMapData, or Nothing after showing the error.
  ''' </summary>
  Private Function InitializeJobTable() As DataTable

    InitializeJobTable = Nothing

    Try

      InitializeJobTable = ReadMapData()

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Function

  Private Function InitializeTable(forCrew As Boolean) As DataTable

    InitializeTable = New DataTable()

    Try

      Dim rowid As New DataColumn(cRowID, Type.GetType("System.Int32"))
      Dim id As New DataColumn(cID)
      Dim name As New DataColumn(cName)
      Dim department As New DataColumn(cDepartment)
      Dim role As New DataColumn(cRole)
      Dim order As New DataColumn(cOrder, Type.GetType("System.Int32"))
      Dim match As New DataColumn(cMatch, Type.GetType("System.Boolean"))
      Dim haspic As New DataColumn(cHasPic, Type.GetType("System.Boolean"))
      Dim fname As New DataColumn(cFname)
      Dim mname As New DataColumn(cMname)
      Dim lname As New DataColumn(cLName)
      Dim birthyear As New DataColumn(cBirthYear, Type.GetType("System.Int32"))
      Dim uncredited As New DataColumn(cUncredited, Type.GetType("System.Boolean"))
      Dim credas As New DataColumn(cCredAs)
      Dim bc As New DataColumn(cBC)

      With InitializeTable.Columns

        .Add(rowid)
        .Add(id)
        .Add(name)
        .Add(fname)
        .Add(mname)
        .Add(lname)
        If forCrew = True Then
          .Add(department)
          .Add(order)
          .Add(match)
        Else
          .Add(uncredited)
        End If
        .Add(role)
        .Add(haspic)
        .Add(birthyear)
        .Add(credas)
        .Add(bc)

      End With

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Function

  ''' <summary>
  ''' Compares against Name, which holds the common name, so a person passed under a credited-as
  ''' name is not found. The grid scrolls to the top before scrolling to the match.
  ''' </summary>
  Private Sub SearchPerson(dgrid As DataGrid)
    Try
      For x = 0 To dgrid.Items.Count - 1
        If CStr(CType(dgrid.Items(x), DataRowView).Row(cName)) = m_Person Then
          dgrid.SelectedIndex = x
          dgrid.ScrollIntoView(dgrid.Items(0))
          dgrid.ScrollIntoView(dgrid.Items(x))
          Exit For
        End If
      Next
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Opens the person window using the TMDb person ID from the hidden ID column; nothing happens
  ''' with no selection.
  ''' </summary>
  Private Sub ShowCastMember()
    Try
      If grdCast.SelectedIndex >= 0 Then
        Dim selected = DirectCast(grdCast.SelectedItem, DataRowView)
        Dim id = CStr(selected(cID))
        Dim win = New winPerson(id)
        win.Tag = Me
        If clsSettings.UseDialog Then
          win.ShowDialog()
        Else
          win.Show()
        End If
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Crew counterpart of ShowCastMember.
  ''' </summary>
  Private Sub ShowCrewMember()
    Try
      If grdCrew.SelectedIndex >= 0 Then
        Dim selected = DirectCast(grdCrew.SelectedItem, DataRowView)
        Dim id = CStr(selected(cID))
        Dim win = New winPerson(id)
        win.Tag = Me
        If clsSettings.UseDialog Then
          win.ShowDialog()
        Else
          win.Show()
        End If
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' A double-click opens the movie's IMDb reference page with the system's default handler.
  ''' </summary>
  Private Sub txtTitle_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles txtTitle.MouseDown
    Try
      If e.ClickCount > 1 AndAlso
          m_ImdbID <> String.Empty Then
        Process.Start(String.Format("https://www.imdb.com/title/{0}/reference/", m_ImdbID))
      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Matches rows on all three name parts exactly. The caller must pass parts with quotes already
  ''' doubled, e.g. "O''Brien" to find O'Brien. Only the three part columns are replaced, with
  ''' trimmed values; Name and the other columns keep their values.
  ''' </summary>
  Private Sub UpdateTable(Table As DataTable, ParsedName As sParsedName, SelectedItem As ColoredName)

    Try

      Dim filter = String.Format(
        "{0} = '{1}' AND {2} = '{3}' AND {4} = '{5}'",
        cFname, ParsedName.FirstName,
        cMname, ParsedName.MiddleName,
        cLName, ParsedName.LastName)
      Dim records = Table.Select(filter)
      For Each row In records
        row(cFname) = SelectedItem.FirstName.Trim
        row(cMname) = SelectedItem.MiddleName.Trim
        row(cLName) = SelectedItem.LastName.Trim
      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Escape or Backspace moves back one tab and closes the window from the first tab; Ctrl+G opens
  ''' the same gallery as the cast gallery menu.
  ''' </summary>
  Private Sub winMovie_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
    Try
      If e.Key = Key.Escape OrElse
          e.Key = Key.Back Then
        If tabMain.SelectedIndex > 0 Then
          tabMain.SelectedIndex -= 1
        Else
          Me.Close()
        End If
      ElseIf e.Key = Key.G AndAlso
          My.Computer.Keyboard.CtrlKeyDown Then
        Dim win = New winGallery(m_ID, True)
        win.Tag = Me
        If clsSettings.UseDialog Then
          win.ShowDialog()
        Else
          win.Show()
        End If
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Order matters here: the job map must exist before AddCrew calls CheckMatch. The sort is set
  ''' before the crew view is bound, and the grids must be bound before SearchPerson walks their
  ''' Items. The movie request blocks the window's thread until TMDb answers.
  ''' </summary>
  Private Sub winMovie_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    Try
      clsTopmost.SetMeOntop(Me)

      m_CastDataTable = InitializeTable(False)
      m_CrewDataTable = InitializeTable(True)
      m_JobTable = InitializeJobTable()
      m_DetailMovie = g_Client.GetMovieAsync(m_ID, cTitleMethods).Result

      ' The title reads as "Title (1999)", or "Title (year unknown)" when TMDb gives no release
      ' date.
      Dim year = "year unknown"
      If m_DetailMovie.ReleaseDate IsNot Nothing Then
        year = m_DetailMovie.ReleaseDate.Value.Year.ToString
      End If
      txtTitle.Text = $"{m_DetailMovie.Title} ({year})"
      m_ImdbID = m_DetailMovie.ImdbId

      m_CastDataTable.Rows.Clear()
      m_CrewDataTable.Rows.Clear()

      AddCast(m_DetailMovie.Credits.Cast)
      AddCrew(m_DetailMovie.Credits.Crew)

      grdCast.ItemsSource = m_CastDataTable.DefaultView
      With m_CrewDataTable.DefaultView
        ' With ProfilerFirst, crew rows whose job is in the map come first, then department order,
        ' role and name.
        If clsSettings.ProfilerFirst Then
          .Sort = "Match DESC, Order ASC, Role ASC, Name ASC"
        Else
          .Sort = "Order ASC, Role ASC, Name ASC"
        End If
      End With
      grdCrew.ItemsSource = m_CrewDataTable.DefaultView

      movieInfo.ShowInfo(m_DetailMovie)

      If m_Person IsNot Nothing Then
        SearchPerson(grdCast)
        SearchPerson(grdCrew)
      End If

      If clsSettings.FlagPictures Then
        FlagPictures()
      End If

      Images.ShowMovieImages(CInt(m_ID))

      ' The Similar tab is hidden when TMDb reports no similar titles.
      If m_DetailMovie.Similar.TotalResults > 0 Then
        Me.Similar.Initialize(m_DetailMovie.Similar.Results)
      Else
        tabSimilar.Visibility = Visibility.Collapsed
      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' The mouse back button behaves like Escape: one tab back, or close from the first tab.
  ''' </summary>
  Private Sub winMovie_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDown
    Try
      If e.ChangedButton = MouseButton.XButton1 Then
        If tabMain.SelectedIndex > 0 Then
          tabMain.SelectedIndex -= 1
        Else
          Me.Close()
        End If
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

#End Region ' Methods

End Class
