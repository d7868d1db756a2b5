' Builds and shows the cast and crew of selected TV episodes in two tables, one row per credit,
' each tagged with a season and episode index. In normal mode, choosing episodes clears the tables
' and fetches each episode's credits from TMDb. In prescreening mode the tables already hold every
' row, and only a row filter on Snum and Epnum changes. Reparse commands rename a person's first,
' middle and last name across both tables at once, and double-clicking a row opens that person's
' window. Filters compare Snum and Epnum with positions in lstSeasons and lstEpisodes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports TMDbLib.Objects.TvShows

Partial Public Class winTelevision

#Region "Events/Methods"

  ''' <summary>
  ''' In normal mode the tables are cleared once, then each checked episode's credits are appended
  ''' in list order. In prescreening mode nothing is fetched, and FilterCastCrew narrows the rows
  ''' already loaded.
  ''' </summary>
  Private Sub btnShowEpisodes_Click(sender As Object, e As RoutedEventArgs) Handles btnShowEpisodes.Click

    Try

      If m_PreScreening = False Then

        '
        ' Get Selected Episodes
        '
        m_CastDataTable.Clear()
        m_CrewDataTable.Clear()

        For x = 0 To lstEpisodes.Items.Count - 1
          If CType(CType(lstEpisodes.Items(x), ListBoxItem).Content, CheckBox).IsChecked = True Then
            ShowCastCrew(lstSeasons.SelectedIndex, x)
          End If
        Next

      Else

        '
        ' Filter on Season and Episode already loaded
        '
        FilterCastCrew()

      End If

      ' The load status is cleared only after every checked episode has loaded.
      txtLoadStatus.Text = String.Empty

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  Private Sub cmnuCopyCast_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCopyCast.Click
    clsProfilerCopy.CopyCast(m_CastDataTable, txtTitle.Text)
  End Sub

  Private Sub cmnuCopyCrew_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCopyCrew.Click
    clsProfilerCopy.CopyCrew(m_CrewDataTable, txtTitle.Text)
  End Sub

  Private Sub cmnuReparseCast_Click(sender As Object, e As RoutedEventArgs) Handles cmnuReparseCast.Click

    Try
      If grdCast.SelectedIndex < 0 Then Return
      If grdCast.SelectedItem Is Nothing Then Return

      Dim drv As DataRowView = grdCast.SelectedItem
      ' Rows with an empty person ID are not reparsed.
      If Not drv.Row(cPersonID) = String.Empty Then

        ' Topmost is turned off while the reparse dialog is open, so the dialog is not hidden
        ' behind this window, and the old value is restored afterwards.
        Dim Topper = Me.Topmost
        Me.Topmost = False

        ' RowID identifies the selected row inside the table passed to the dialog.
        Dim iRow_ID = CInt(drv.Row(cRowID))

        Dim ReParse As New winReparse(m_CastDataTable, iRow_ID)
        ReParse.ShowDialog()
        Me.Topmost = Topper
        If ReParse.DialogResult = True Then

          Dim SelectedItem As ColoredName = ReParse.SelectedItem

          '
          ' Get current parsed name
          '
          Dim ParsedName As clsParser.sParsedName
          ' Single quotes in the current name parts are doubled for the Select filter in
          ' UpdateTable, so a name such as O'Neil becomes O''Neil.
          ParsedName.FirstName = drv(cFname).ToString.Replace("'", "''")
          ParsedName.MiddleName = drv(cMname).ToString.Replace("'", "''")
          ParsedName.LastName = drv(cLName).ToString.Replace("'", "''")

          ' Both tables are updated so a person who appears in both cast and crew keeps one
          ' spelling. Matching is by the old name parts, so every row with that exact name
          ' changes, not only the selected one.
          UpdateTable(m_CrewDataTable, ParsedName, SelectedItem)

          UpdateTable(m_CastDataTable, ParsedName, SelectedItem)

        End If

      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Follows the same steps as the cast reparse, but gives the dialog the crew table and the
  ''' selected crew row's RowID.
  ''' </summary>
  Private Sub cmnuReparseCrew_Click(sender As Object, e As RoutedEventArgs) Handles cmnuReparseCrew.Click

    Try
      If grdCrew.SelectedIndex < 0 Then Return
      If grdCrew.SelectedItem Is Nothing Then Return

      Dim drv As DataRowView = grdCrew.SelectedItem
      If Not drv.Row(cPersonID) = String.Empty Then

        Dim Topper = Me.Topmost
        Me.Topmost = False

        Dim iRow_ID = CInt(drv.Row(cRowID))

        Dim ReParse As New winReparse(m_CrewDataTable, iRow_ID)
        ReParse.ShowDialog()
        Me.Topmost = Topper
        If ReParse.DialogResult = True Then

          Dim SelectedItem As ColoredName = ReParse.SelectedItem

          '
          ' Get current parsed name
          '
          Dim ParsedName As clsParser.sParsedName
          ParsedName.FirstName = drv(cFname).ToString.Replace("'", "''")
          ParsedName.MiddleName = drv(cMname).ToString.Replace("'", "''")
          ParsedName.LastName = drv(cLName).ToString.Replace("'", "''")

          UpdateTable(m_CrewDataTable, ParsedName, SelectedItem)

          UpdateTable(m_CastDataTable, ParsedName, SelectedItem)

        End If

      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Builds one filter from the selected season position and every checked episode position; with
  ''' none checked, nothing changes. For example, season 1 with episodes 0 and 2 checked gives Snum
  ''' = 1 AND Epnum IN (0, 2).
  ''' </summary>
  Private Sub FilterCastCrew()

    Try

      '
      ' Find Selected Episodes
      '
      Dim EpList As New List(Of Integer)
      For x = 0 To lstEpisodes.Items.Count - 1
        If CType(CType(lstEpisodes.Items(x), ListBoxItem).Content, CheckBox).IsChecked = True Then
          EpList.Add(x)
        End If
      Next

      Dim EpListString As String = String.Join(", ", EpList.ToArray)

      If Not EpListString = String.Empty Then

        Dim RowFilter As String

        RowFilter = $"Snum = {lstSeasons.SelectedIndex} AND Epnum IN ({EpListString})"

        '
        ' Show Cast - Season & Episode(s)
        '
        Dim dv As New DataView(m_CastDataTable)
        dv.RowFilter = RowFilter
        grdCast.ItemsSource = dv

        '
        ' Show Crew - Season & Episode(s)
        '
        Dim dvc As New DataView(m_CrewDataTable)
        dvc.RowFilter = RowFilter
        ' Crew rows are sorted by season, episode, then CrewOrder, while cast rows keep table
        ' order.
        dvc.Sort = "SNum ASC, EpNum ASC, CrewOrder ASC"
        grdCrew.ItemsSource = dvc

        tabCastCrew.IsEnabled = True
        tabMain.SelectedItem = tabCastCrew

      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Returns the TMDb birth year only when it also begins one of the years that the birth-year data
  ''' holds for this lowercased name; otherwise it returns 0. For example, a 1950 birthday with
  ''' entries 1948 and 1950 gives 1950. A name with no entry never reaches TMDb, and an error is
  ''' reported and gives 0.
  ''' </summary>
  Private Function GetBirthYear(Name As String, PersonID As Integer) As Integer

    Dim strYear As String = "0"
    Dim intYear As Integer

    Try

      Dim BY As BirthYear.clsByEntry = g_ByData.GetBirthYears(Name.ToLower)

      If BY IsNot Nothing Then

        Dim person = g_Client.GetPersonAsync(PersonID).Result
        If person.Birthday IsNot Nothing Then

          Dim Birthdate As Date = person.Birthday.Value
          Dim BirthYear As String = Birthdate.Year

          For Each Year As String In BY.BirthYears
            If Year.StartsWith(BirthYear) Then
              strYear = BirthYear
              Exit For
            End If
          Next

        End If

      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

    intYear = CInt(strYear)

    Return intYear

  End Function

  Private Sub grdCast_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles grdCast.MouseDoubleClick

    Try

      If grdCast.SelectedIndex < 0 Then Return

      Dim drv As DataRowView = CType(grdCast.SelectedItem, DataRowView)

      ' Rows whose first name equals cEPISODE are skipped and open no window.
      If drv(cFname) <> cEPISODE Then
        Dim PersonID As String = drv(cPersonID)
        Dim win As New winPerson(PersonID) With {
          .Tag = Me
        }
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

  Private Sub grdCrew_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles grdCrew.MouseDoubleClick

    Try

      If grdCrew.SelectedIndex < 0 Then Return
      Dim drv As DataRowView = CType(grdCrew.SelectedItem, DataRowView)

      If drv(cFname) <> cEPISODE Then
        Dim PersonID As String = drv(cPersonID)
        Dim win As New winPerson(PersonID) With {
          .Tag = Me
        }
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
  ''' Both tables use the same column constants, so filters, sorts and UpdateTable work on either
  ''' one. Cast adds Role and Uncredited, and crew adds Department, Role and CrewOrder. RowID, Snum,
  ''' Epnum and CrewOrder are integers, so filters and sorts compare them as numbers.
  ''' </summary>
  Private Sub InitCastCrewTables()

    Try

      '
      ' Setup Cast DataTable
      '
      ' 2023 Fields:  RowID, Name, Fname, Mname, Lname, GreyName, BirthYear, PersonID, Snum, Epnum, Profile, Pic, CreditAs, BC
      '

      '
      ' Cast DataTable
      '
      m_CastDataTable = New DataTable("Cast")

      Dim dcRowId As New DataColumn(cRowID, GetType(Integer))
      Dim dcName As New DataColumn(cName, GetType(String))
      Dim dcFname As New DataColumn(cFname, GetType(String))
      Dim dcMname As New DataColumn(cMname, GetType(String))
      Dim dcLname As New DataColumn(cLName, GetType(String))
      Dim dcGreyName As New DataColumn(cGreyName, GetType(String))

      Dim dcRole As New DataColumn(cRole, GetType(String))
      Dim dcUncredited As New DataColumn(cUncredited, GetType(String))

      Dim dcBirthYear As New DataColumn(cBirthYear, GetType(String))
      Dim dcPersonID As New DataColumn(cPersonID, GetType(String))
      Dim dcSnum As New DataColumn(cSnum, GetType(Integer))
      Dim dcEpnum As New DataColumn(cEpnum, GetType(Integer))
      Dim dcProfile As New DataColumn(cProfile, GetType(String))
      Dim dcPic As New DataColumn(cPic, GetType(Boolean))
      Dim dcCredAs As New DataColumn(cCredAs, GetType(String))
      Dim dcBC As New DataColumn(cBC, GetType(String))

      m_CastDataTable.Columns.Add(dcRowId)
      m_CastDataTable.Columns.Add(dcName)
      m_CastDataTable.Columns.Add(dcFname)
      m_CastDataTable.Columns.Add(dcMname)
      m_CastDataTable.Columns.Add(dcLname)
      m_CastDataTable.Columns.Add(dcGreyName)

      m_CastDataTable.Columns.Add(dcRole)
      m_CastDataTable.Columns.Add(dcUncredited)

      m_CastDataTable.Columns.Add(dcBirthYear)
      m_CastDataTable.Columns.Add(dcPersonID)
      m_CastDataTable.Columns.Add(dcSnum)
      m_CastDataTable.Columns.Add(dcEpnum)
      m_CastDataTable.Columns.Add(dcProfile)
      m_CastDataTable.Columns.Add(dcPic)
      m_CastDataTable.Columns.Add(dcCredAs)
      m_CastDataTable.Columns.Add(dcBC)

      '
      ' Crew DataTable
      '
      m_CrewDataTable = New DataTable("Crew")

      Dim dcCRowId As New DataColumn(cRowID, GetType(Integer))
      Dim dcCName As New DataColumn(cName, GetType(String))
      Dim dcCFname As New DataColumn(cFname, GetType(String))
      Dim dcCMname As New DataColumn(cMname, GetType(String))
      Dim dcCLname As New DataColumn(cLName, GetType(String))
      Dim dcCGreyName As New DataColumn(cGreyName, GetType(String))

      Dim dcDept As New DataColumn(cDepartment, GetType(String))
      Dim dcCRole As New DataColumn(cRole, GetType(String))

      Dim dcCBirthYear As New DataColumn(cBirthYear, GetType(String))
      Dim dcCPersonID As New DataColumn(cPersonID, GetType(String))
      Dim dcCSnum As New DataColumn(cSnum, GetType(Integer))
      Dim dcCEpnum As New DataColumn(cEpnum, GetType(Integer))
      Dim dcCProfile As New DataColumn(cProfile, GetType(String))
      Dim dcCPic As New DataColumn(cPic, GetType(Boolean))
      Dim dcOrder As New DataColumn(cCrewOrder, GetType(Integer))
      Dim dcCCredAs As New DataColumn(cCredAs, GetType(String))
      Dim dcCBC As New DataColumn(cBC, GetType(String))

      m_CrewDataTable.Columns.Add(dcCRowId)
      m_CrewDataTable.Columns.Add(dcCName)
      m_CrewDataTable.Columns.Add(dcCFname)
      m_CrewDataTable.Columns.Add(dcCMname)
      m_CrewDataTable.Columns.Add(dcCLname)
      m_CrewDataTable.Columns.Add(dcCGreyName)

      m_CrewDataTable.Columns.Add(dcDept)
      m_CrewDataTable.Columns.Add(dcCRole)

      m_CrewDataTable.Columns.Add(dcCBirthYear)
      m_CrewDataTable.Columns.Add(dcCPersonID)
      m_CrewDataTable.Columns.Add(dcCSnum)
      m_CrewDataTable.Columns.Add(dcCEpnum)
      m_CrewDataTable.Columns.Add(dcCProfile)
      m_CrewDataTable.Columns.Add(dcCPic)
      m_CrewDataTable.Columns.Add(dcOrder)
      m_CrewDataTable.Columns.Add(dcCCredAs)
      m_CrewDataTable.Columns.Add(dcCBC)

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  Private Sub lstEpisodes_PreviewMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstEpisodes.PreviewMouseDoubleClick

    Try

      ' The click source can be an element inside an item, so the visual tree is walked up to the
      ' enclosing ListBoxItem; a click outside any item finds none and does nothing.
      Dim obj As DependencyObject = CType(e.OriginalSource, DependencyObject)

      While obj IsNot Nothing AndAlso Not TypeOf obj Is ListBoxItem
        obj = VisualTreeHelper.GetParent(obj)
      End While

      If obj IsNot Nothing Then

        ' ClearFlags runs first, then the clicked item is selected and checked.
        ClearFlags()

        Dim lbi As ListBoxItem = CType(obj, ListBoxItem)
        Dim chk As CheckBox = CType(lbi.Content, CheckBox)

        lstEpisodes.SelectedItem = lbi
        chk.IsChecked = True

        ' Normal mode empties the tables so that only this episode's credits load; prescreening
        ' keeps all rows for filtering.
        If m_PreScreening = False Then
          m_CastDataTable.Clear()
          m_CrewDataTable.Clear()
        End If
        ShowCastCrew(lstSeasons.SelectedIndex, lstEpisodes.SelectedIndex)

      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Sindex and Epindex are list positions. In normal mode they pick the season from m_Seasons and
  ''' that season's episode number for the request, and then header, regular cast, guest star and
  ''' crew rows are appended. Guest stars go into the cast table after the regular cast.
  ''' </summary>
  Private Sub ShowCastCrew(Sindex As Integer, Epindex As Integer)

    Try

      If m_PreScreening = False Then

        Dim Season As TvSeason = m_Seasons.Values(Sindex)
        ' One blocking request per episode, with credits requested along with the episode.
        Dim Episode = g_Client.GetTvEpisodeAsync(m_ShowID, Season.SeasonNumber, Season.Episodes(Epindex).EpisodeNumber, TvEpisodeMethods.Credits).Result

        ShowLoadStatus($"Loading Cast & Crew for Episode {Epindex + 1} of {Season.Episodes.Count}")

        AddEpisodeHeaders(Episode, Sindex, Epindex)

        AddEpisodeCast(Sindex, Epindex, Episode.Credits.Cast)
        AddEpisodeCast(Sindex, Epindex, Episode.Credits.GuestStars)

        AddEpisodeCrew(Sindex, Epindex, Episode.Credits.Crew)

        ' The cast grid is bound to the whole table, with no filter or sort.
        grdCast.ItemsSource = m_CastDataTable.DefaultView

        Dim dvCrew As New DataView(m_CrewDataTable)
        dvCrew.Sort = "SNum ASC, EpNum ASC, CrewOrder ASC"
        grdCrew.ItemsSource = dvCrew

      Else

        '
        ' Grid Filtere on Snum and Epnum from PreScreening
        '
        Dim RowFilter As String = $"Snum = {Sindex} AND Epnum = {Epindex}"

        Dim dvCast As New DataView(m_CastDataTable)
        dvCast.RowFilter = RowFilter
        grdCast.ItemsSource = dvCast

        Dim dvCrew As New DataView(m_CrewDataTable)
        dvCrew.RowFilter = RowFilter
        dvCrew.Sort = "SNum ASC, EpNum ASC, CrewOrder ASC"
        grdCrew.ItemsSource = dvCrew

      End If

      tabCastCrew.IsEnabled = True
      tabMain.SelectedItem = tabCastCrew

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Replaces the name parts on every row whose first, middle and last names all equal the old
  ''' ones. The old parts must already have their single quotes doubled, as the reparse handlers do,
  ''' and the new parts are written unchanged.
  ''' </summary>
  Private Sub UpdateTable(Table As DataTable, ParsedName As clsParser.sParsedName,
                          SelectedItem As ColoredName)

    Try

      Dim SearchString As String = $"{cFname} = '{ParsedName.FirstName}' AND {cMname} = '{ParsedName.MiddleName}' AND {cLName} = '{ParsedName.LastName}'"
      Dim DataRows As DataRow() = Table.Select(SearchString)
      For Each DataRow As DataRow In DataRows
        DataRow(cFname) = SelectedItem.FirstName
        DataRow(cMname) = SelectedItem.MiddleName
        DataRow(cLName) = SelectedItem.LastName
      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

#End Region ' Events/Methods

End Class
