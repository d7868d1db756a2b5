' Fills the cast and crew DataTables with one block of rows per episode and handles the window's
' menu, mouse and load events. For each episode, AddEpisodeHeaders adds header rows first, then
' AddEpisodeCast and AddEpisodeCrew add member rows. All of these rows share the Snum and Epnum
' values that OpenGallery later filters on. A member's name is replaced by a common name when
' g_CommonNames returns exactly one different match, and the name TMDb gave is kept as CredAs.
' When m_SearchedPerson is set, matching rows bold their season in lstSeasons and
' CountSeasonOccurances appends per-season counts; both reach the list through the Dispatcher
' because they run off the UI thread during prescreening.
Imports System.ComponentModel
Imports System.Threading
Imports BirthYear
Imports System.IO
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Newtonsoft.Json
Imports TMDbLib.Client
Imports TMDbLib.Objects.General
Imports TMDbLib.Objects.People
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.TvShows

Partial Public Class winTelevision

#Region "Private Members"

  ''' <summary>
  ''' Crew display order: AddEpisodeCrew stores the position of a job's CreditSubType in this list
  ''' as CrewOrder, so Director gives 1 and Producer gives 8; a subtype not listed gives 999, and
  ''' crew spacer rows get 1000.
  ''' </summary>
  Private ReadOnly CrewRoles As New List(Of String) From {
   "Divider", "Director", "Original Material By", "Screenwriter", "Writer",
    "Original Characters By", "Created By", "Developed By", "Producer", "Executive Producer",
    "Director of Photography", "Cinematography", "Film Editor", "Composer", "Song Writer",
    "Theme By", "Sound", "Sound Designer", "Supervising Sound Designer", "Sound Editor",
    "Sound Re-Recording Mixer", "Production Sound Mixer", "Production Designer",
    "Art Director", "Costume Designer", "Make-up Artist", "Visual Effects", "Make-up Effects",
    "Creature Design"}

  ''' <summary>
  ''' Column names shared by the cast and crew tables; Uncredited is written only to cast rows,
  ''' Department and CrewOrder only to crew rows.
  ''' </summary>
  Private Const cRowID As String = "RowID"
  Private Const cName As String = "Name"
  Private Const cRole As String = "Role"
  Private Const cDepartment As String = "Department"
  Private Const cFname As String = "Fname"
  Private Const cMname As String = "Mname"
  Private Const cLName As String = "Lname"
  Private Const cGreyName As String = "GreyName"

  Private Const cBirthYear As String = "BirthYear"
  Private Const cUncredited As String = "Uncredited"
  Private Const cCredAs As String = "CredAs"
  Private Const cPersonID As String = "PersonID"
  Private Const cSnum As String = "Snum"
  Private Const cEpnum As String = "Epnum"

  Private Const cProfile As String = "Profile"
  Private Const cCrewOrder As String = "CrewOrder"
  Private Const cPic As String = "Pic"
  Private Const cBC As String = "BC"
  ''' <summary>
  ''' Marker placed in the Fname column of episode header rows, which also carry an empty PersonID
  ''' so OpenGallery ignores them as people.
  ''' </summary>
  Private Const cEPISODE As String = "EPISODE"

  Private m_CastDataTable As DataTable
  Private m_CrewDataTable As DataTable
  ''' <summary>
  ''' Set only while LoadDataTables runs; winTelevision_PreviewKeyUp cancels through it when it is
  ''' set and closes the window when it is Nothing.
  ''' </summary>
  Private m_Cts As CancellationTokenSource

  ''' <summary>
  ''' Stays empty until winTelevision_Loaded fetches the external ids, and txtTitle_MouseDown does
  ''' nothing while it is empty.
  ''' </summary>
  Private m_ImdbId As String

  ''' <summary>
  ''' When True, LoadDataTables fills both tables with every episode of every season; it is set back
  ''' to False if that load is cancelled, after which cmnuGetCastCrew_Click clears the tables before
  ''' each load.
  ''' </summary>
  Private m_PreScreening As Boolean = False
  ''' <summary>
  ''' An empty value turns off season flagging in AddEpisodeCast and AddEpisodeCrew.
  ''' </summary>
  Private m_SearchedPerson As String
  ''' <summary>
  ''' Display name of the most recent row that matched m_SearchedPerson; each later match overwrites
  ''' it.
  ''' </summary>
  Private m_Credit As String
  Private m_SeasonNumber As Integer
  ''' <summary>
  ''' Keyed by season number, so Values come out in ascending season order; LoadDataTables walks
  ''' them by position.
  ''' </summary>
  Private m_Seasons As New SortedList(Of Integer, TvSeason)

  Private m_ShowID As Integer
  Private m_Token As CancellationToken

#End Region ' Private Members

  ''' <summary>
  ''' Appends one cast row per member of an episode. Members whose Character ends in (uncredited)
  ''' are skipped unless clsSettings.AllowUncredited is set. Any exception stops the loop for the
  ''' rest of this list and is reported through clsError.
  ''' </summary>
  Private Sub AddEpisodeCast(SeasonNumber As Integer, Episodenumber As Integer, CastList As List(Of Cast))

    Try

      For Each CastMember In CastList

#Region "Parse Common name"

        '
        ' Does the Common name {CastMember.Name] match a Common name (Matures, Shatner...)
        '
        Dim sCommon As String
        Dim sName As String

        Dim cnn = g_CommonNames.GetCommonName(CastMember.Name)

        '
        ' Extract name from pipe if found
        '
        If cnn.Count = 1 AndAlso Not cnn(0).Split("|"c)(0) = CastMember.Name Then
          sCommon = cnn(0).Split("|"c)(0)
          sName = CastMember.Name
        Else
          sCommon = CastMember.Name
          sName = String.Empty
        End If
#End Region

        '
        ' Character includes (uncredited)
        '
        ' {Name}(voice) (uncredited) needs to be added as {Name] - removed or kept on Settings
        '
        Dim UnCredited As Boolean = CastMember.Character.ToLower.EndsWith("(uncredited)")
        Dim Credited As Boolean = Not UnCredited

        '
        ' Add Castmember if (uncredited) NOT noted, OR Include Uncredited is set on Settings
        '
        If clsSettings.AllowUncredited OrElse Credited Then

          Dim BY As Integer = GetBirthYear(sCommon, CastMember.Id)

          ' BC column flags: B when a positive birth year came back, C when credited under a
          ' different name; a member with both gets "BC", one with neither an empty string.
          Dim Info As String = String.Empty
          If BY > 0 Then
            Info = "B"
          End If

          '
          ' Flag credited under a different name
          '
          If Not sName = String.Empty Then
            Info &= "C"
          End If

          Dim drCastMember = m_CastDataTable.NewRow

          ' Taken from the row count before this row is added, so it rises with each row;
          ' cmnuEditCastName_Click finds the row again by this value.
          drCastMember(cRowID) = m_CastDataTable.Rows.Count - 1
          drCastMember(cName) = sCommon
          drCastMember(cFname) = clsParser.ParseName(sCommon).FirstName
          drCastMember(cMname) = clsParser.ParseName(sCommon).MiddleName
          drCastMember(cLName) = clsParser.ParseName(sCommon).LastName

          drCastMember(cRole) = CastMember.Character
          drCastMember(cUncredited) = UnCredited.ToString

          drCastMember(cBirthYear) = BY
          drCastMember(cPersonID) = CastMember.Id
          drCastMember(cSnum) = SeasonNumber
          drCastMember(cEpnum) = Episodenumber
          drCastMember(cProfile) = If(CastMember.ProfilePath IsNot Nothing, CastMember.ProfilePath, String.Empty)
          ' Pic is True only for a non-empty profile path, and Profile stores an empty string in
          ' place of Nothing.
          drCastMember(cPic) = CastMember.ProfilePath IsNot Nothing AndAlso Not CastMember.ProfilePath = String.Empty
          drCastMember(cCredAs) = sName
          drCastMember(cBC) = Info

          m_CastDataTable.Rows.Add(drCastMember)

          '
          ' Prescreening - Flag matched Credited name
          '
          If Not m_SearchedPerson = String.Empty AndAlso (sName = m_SearchedPerson OrElse sCommon = m_SearchedPerson) Then
            m_Credit = sCommon
            PreScreenFlagSeason(SeasonNumber)
          End If

        End If

      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Appends one crew row per member of an episode, with no uncredited filter. g_MapDataTable is
  ''' read by ReadMapData on first use and kept for later calls. It maps the job to a CreditSubType,
  ''' whose position in CrewRoles becomes CrewOrder. Errors inside the loop end it and are shown
  ''' through clsError.
  ''' </summary>
  Private Sub AddEpisodeCrew(SeasonNumber As Integer, Episodenumber As Integer, CrewList As List(Of Crew))

    '
    ' Get Map Data File
    '
    If g_MapDataTable Is Nothing Then
      g_MapDataTable = ReadMapData()
    End If

    Try

      For Each CrewMember In CrewList

#Region "Parse Common name"

        '
        ' Does the Common name {CastMember.Name] match a Common name (Matures, Shatner...)
        '
        Dim sCommon As String
        Dim sName As String

        Dim cnn = g_CommonNames.GetCommonName(CrewMember.Name)

        '
        ' Extract name from pipe if found
        '
        If cnn.Count = 1 AndAlso Not cnn(0).Split("|"c)(0) = CrewMember.Name Then
          sCommon = cnn(0).Split("|"c)(0)
          sName = CrewMember.Name
        Else
          sCommon = CrewMember.Name
          sName = String.Empty
        End If
#End Region

        Dim CreditSubType As String = String.Empty
        ' Single quotes are doubled to fit DataTable filter syntax, so O'Brien's Assistant is
        ' matched as 'O''Brien''s Assistant'. A subtype is used only on exactly one match; none or
        ' several leave it empty, which yields CrewOrder 999.
        Dim mapRows = g_MapDataTable.Select($"Job = '{CrewMember.Job.Replace("'", "''")}'")
        If mapRows.Count = 1 Then
          CreditSubType = mapRows(0)("CreditSubType")
        End If


        Dim BY As Integer = GetBirthYear(sCommon, CrewMember.Id)

        Dim Info As String = String.Empty
        If BY > 0 Then
          Info = "B"
        End If

        If Not sName = String.Empty Then
          Info &= "C"
        End If

        Dim drCrewMember = m_CrewDataTable.NewRow

        drCrewMember(cRowID) = m_CrewDataTable.Rows.Count - 1
        drCrewMember(cName) = sCommon
        drCrewMember(cFname) = clsParser.ParseName(sCommon).FirstName
        drCrewMember(cMname) = clsParser.ParseName(sCommon).MiddleName
        drCrewMember(cLName) = clsParser.ParseName(sCommon).LastName
        drCrewMember(cDepartment) = CrewMember.Department
        drCrewMember(cRole) = CrewMember.Job
        drCrewMember(cBirthYear) = BY
        drCrewMember(cPersonID) = CrewMember.Id
        drCrewMember(cSnum) = SeasonNumber
        drCrewMember(cEpnum) = Episodenumber
        drCrewMember(cProfile) = If(CrewMember.ProfilePath IsNot Nothing, CrewMember.ProfilePath, String.Empty)
        drCrewMember(cPic) = CrewMember.ProfilePath IsNot Nothing AndAlso Not CrewMember.ProfilePath = String.Empty

        ' Example: a job mapped to Composer gets 13; an unmapped job, or one whose subtype is not
        ' in CrewRoles, gets 999.
        drCrewMember(cCrewOrder) = If(CrewRoles.Contains(CreditSubType), CrewRoles.IndexOf(CreditSubType), 999)

        drCrewMember(cCredAs) = sName
        drCrewMember(cBC) = Info

        m_CrewDataTable.Rows.Add(drCrewMember)

        '
        ' Prescreening - Flag matched Credited name
        '
        If Not m_SearchedPerson = String.Empty AndAlso (sName = m_SearchedPerson OrElse sCommon = m_SearchedPerson) Then
          m_Credit = sCommon
          PreScreenFlagSeason(SeasonNumber)
        End If

      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Adds an episode header row to each table, preceded by a blank spacer row unless that table is
  ''' still empty, so the first episode starts without a gap. Headers hold EPISODE in Fname,
  ''' "number: name" in Mname and the episode's Snum and Epnum; OpenGallery reads the gallery title
  ''' from them.
  ''' </summary>
  Private Sub AddEpisodeHeaders(Episode As TvEpisode, SNum As Integer, EpNum As Integer)

    Try

      '
      ' Cast
      '
      ' Spacer
      '
      Dim drSpacer As DataRow = m_CastDataTable.NewRow
      drSpacer(cPic) = False
      drSpacer(cPersonID) = String.Empty
      drSpacer(cFname) = String.Empty
      drSpacer(cMname) = String.Empty

      '
      ' Name Header
      '
      Dim drEpisode As DataRow = m_CastDataTable.NewRow
      ' Computed before the spacer is added; for the first episode the table is empty and the
      ' header gets RowID -1.
      drEpisode(cRowID) = m_CastDataTable.Rows.Count - 1
      drEpisode(cFname) = cEPISODE
      drEpisode(cMname) = $"{Episode.EpisodeNumber}: {Episode.Name}"
      drEpisode(cSnum) = SNum
      drEpisode(cEpnum) = EpNum
      drEpisode(cPic) = False
      drEpisode(cPersonID) = String.Empty
      If m_CastDataTable.Rows.Count > 0 Then
        m_CastDataTable.Rows.Add(drSpacer)
      End If
      m_CastDataTable.Rows.Add(drEpisode)

      '
      ' Crew
      '
      ' Spacer
      '
      Dim drCrewSpacer As DataRow = m_CrewDataTable.NewRow
      drCrewSpacer(cPic) = False
      drCrewSpacer(cPersonID) = String.Empty
      drCrewSpacer(cFname) = String.Empty
      drCrewSpacer(cMname) = String.Empty
      ' The crew spacer is tagged with the previous episode's Epnum and CrewOrder 1000, above the
      ' 999 of unordered jobs, so ordering by Snum, Epnum and CrewOrder places it after the
      ' previous episode's crew rather than before this header.
      drCrewSpacer(cSnum) = SNum
      drCrewSpacer(cEpnum) = EpNum - 1
      drCrewSpacer(cCrewOrder) = 1000

      Dim drCrewName As DataRow = m_CrewDataTable.NewRow
      drCrewName(cRowID) = m_CrewDataTable.Rows.Count - 1
      drCrewName(cFname) = cEPISODE
      drCrewName(cMname) = $"{Episode.EpisodeNumber}: {Episode.Name}"
      drCrewName(cSnum) = SNum
      drCrewName(cEpnum) = EpNum
      drCrewName(cPic) = False
      drCrewName(cPersonID) = String.Empty
      If m_CrewDataTable.Rows.Count > 0 Then
        m_CrewDataTable.Rows.Add(drCrewSpacer)
      End If
      m_CrewDataTable.Rows.Add(drCrewName)

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Runs on the prescreen worker thread after all episodes are loaded. For each season position it
  ''' counts m_SearchedPerson as cast and as crew and, when either count is non-zero, appends them
  ''' to that season's item. For example, 2 as cast and 1 as crew appends "   (As cast: 2, As crew:
  ''' 1)"; seasons without a match stay unchanged.
  ''' </summary>
  Private Sub CountSeasonOccurances(SeasonCount As Integer)

    Try

      '
      ' Done in background while load of Season is in progress
      '
      For x = 0 To SeasonCount - 1

        ' Fixed copy of the loop index for the Dispatcher lambda.
        Dim LocalSValue As Integer = x

        '
        ' Count in Cast/Crew list if Searched person added
        '
        Dim AsCast As Integer = CountOccurrences(x, m_SearchedPerson, True)
        Dim AsCrew As Integer = CountOccurrences(x, m_SearchedPerson, False)

        Dim Info As String = String.Empty
        If (AsCast + AsCrew) = 0 Then

          '
          ' Do nothing - not added
          '
        ElseIf AsCast > 0 AndAlso AsCrew > 0 Then
          Info = $"As cast: {AsCast}, As crew: {AsCrew}"
        ElseIf AsCast > 0 Then
          Info = $"As cast: {AsCast}"
        Else
          Info = $"As crew {AsCrew}"
        End If

        If Not Info = String.Empty Then
          ' Invoke runs the change on the UI thread and waits for it, since lstSeasons may only be
          ' touched there.
          Me.Dispatcher.Invoke(Sub()
                                 Dim lstItem As ListBoxItem = CType(lstSeasons.Items(LocalSValue), ListBoxItem)
                                 lstItem.Content = $"{lstItem.Content}   ({Info})"
                               End Sub)
        End If

      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Bolds the lstSeasons item at the given position through the Dispatcher, because AddEpisodeCast
  ''' and AddEpisodeCrew call this from the prescreen worker thread; a position outside the list
  ''' throws out of Invoke and is reported.
  ''' </summary>
  Private Sub PreScreenFlagSeason(SeasonNumber As Integer)

    Try

      Me.Dispatcher.Invoke(Sub()
                             Dim lstItem As ListBoxItem = CType(lstSeasons.Items(SeasonNumber), ListBoxItem)
                             lstItem.FontWeight = FontWeights.Bold
                           End Sub)
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

#Region "Private Subs"

  ''' <summary>
  ''' Opens winEditName on the selected cast row, looked up again in m_CastDataTable by its RowID;
  ''' the dialog receives the DataRow itself. Topmost is cleared while the dialog is open and
  ''' restored to its earlier value afterwards.
  ''' </summary>
  Private Sub cmnuEditCastName_Click(sender As Object, e As RoutedEventArgs) Handles cmnuEditCastName.Click

    Try

      If grdCast.SelectedIndex < 0 Then Return
      If grdCast.SelectedItem Is Nothing Then Return

      Dim Topper = Me.Topmost
      Me.Topmost = False

      '
      ' Get current HCCN selected Person
      '
      Dim drv As DataRowView = CType(grdCast.SelectedItem, DataRowView)
      Dim rwID As Integer = CInt(drv.Row(cRowID))


      ' Taking the first item of the Select result throws when no row has that RowID, and clsError
      ' reports it.
      Dim row As DataRow = m_CastDataTable.Select($"RowID = {rwID}")(0)

      Dim editName As New winEditName(row) With {
        .Owner = Me
      }
      editName.ShowDialog()

      Me.Topmost = Topper

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Same steps as cmnuEditCastName_Click, applied to grdCrew and m_CrewDataTable.
  ''' </summary>
  Private Sub cmnuEditCrewName_Click(sender As Object, e As RoutedEventArgs) Handles cmnuEditCrewName.Click

    Try

      If grdCrew.SelectedIndex < 0 Then Return
      If grdCrew.SelectedItem Is Nothing Then Return

      Dim Topper = Me.Topmost
      Me.Topmost = False

      '
      ' Get current HCCN selected Person
      '
      Dim drv As DataRowView = CType(grdCrew.SelectedItem, DataRowView)
      Dim rwID As Integer = CInt(drv.Row(cRowID))


      Dim row As DataRow = m_CrewDataTable.Select($"RowID = {rwID}")(0)

      Dim editName As New winEditName(row) With {
        .Owner = Me
      }
      editName.ShowDialog()

      Me.Topmost = Topper

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  Private Sub cmnuGalleryCrew_Click(sender As Object, e As RoutedEventArgs) Handles cmnuGalleryCrew.Click

    OpenGallery(False)

  End Sub

  Private Sub cmnuGallery_Click(sender As Object, e As RoutedEventArgs) Handles cmnuGallery.Click

    OpenGallery(True)

  End Sub

  ''' <summary>
  ''' Unchecks every episode, checks only the clicked one and shows its cast and crew for the
  ''' selected season and episode positions.
  ''' </summary>
  Private Sub cmnuGetCastCrew_Click(sender As Object, e As RoutedEventArgs) Handles cmnuGetCastCrew.Click

    Try

      '
      ' Add Clicked Episode to list
      '
      ClearFlags()
      Dim lbi As ListBoxItem = CType(lstEpisodes.SelectedItem, ListBoxItem)
      Dim chk As CheckBox = CType(lbi.Content, CheckBox)

      lstEpisodes.SelectedItem = lbi
      chk.IsChecked = True

      ' In prescreen mode the tables already hold every episode loaded by LoadDataTables, so they
      ' are kept.
      If m_PreScreening = False Then
        m_CastDataTable.Clear()
        m_CrewDataTable.Clear()
      End If
      ShowCastCrew(lstSeasons.SelectedIndex, lstEpisodes.SelectedIndex)

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  Private Sub cmnuGetEpisodes_Click(sender As Object, e As RoutedEventArgs) Handles cmnuGetEpisodes.Click

    GetEpisodes()

  End Sub

  ''' <summary>
  ''' Opens winGallery on the cast or crew of the selected member's episode; an empty selection or a
  ''' row with an empty PersonID, such as a header or spacer, opens nothing.
  ''' </summary>
  Private Sub OpenGallery(ForCast As Boolean)

    Dim Grid As DataGrid = If(ForCast, grdCast, grdCrew)
    Dim Table As DataTable = If(ForCast, m_CastDataTable, m_CrewDataTable)

    Dim dv As New DataView(Table)

    If Grid.SelectedIndex >= 0 AndAlso Grid.SelectedItem IsNot Nothing Then

      Dim drv As DataRowView = CType(Grid.SelectedItem, DataRowView)
      If Not drv.Row(cPersonID) = String.Empty Then

        Dim Snum As Integer = drv.Row(cSnum)
        Dim EpNum As Integer = drv.Row(cEpnum)

        ' The episode header is added before its members, so the first row with the same Snum and
        ' Epnum is taken as the header and its Mname ("3: Pilot") is appended to the show title.
        Dim drEpisode = dv.Table.Select($"Snum = {Snum} AND Epnum = {EpNum}")(0)

        Dim Title = $"{txtTitle.Text} {drEpisode(cMname)}"

        ' The gallery receives a view limited to that one episode.
        dv.RowFilter = $"Snum = {Snum} AND Epnum = {EpNum}"

        Dim Gallery As New winGallery(dv, Title, ForCast)
        Gallery.Tag = Me
        ' Modal or modeless depending on clsSettings.UseDialog.
        If clsSettings.UseDialog Then
          Gallery.ShowDialog()
        Else
          Gallery.Show()
        End If

      End If
    End If

  End Sub

  ''' <summary>
  ''' Moves back one tab and repeats while the tab reached is disabled; it stops at the first tab
  ''' even if that one is disabled.
  ''' </summary>
  Private Sub SelectPreviousTab()

    Try

      If tabMain.SelectedIndex > 0 Then
        tabMain.SelectedIndex -= 1
        If Not CType(tabMain.SelectedItem, TabItem).IsEnabled Then
          SelectPreviousTab()
        End If
      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  Private Sub txtTitle_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles txtTitle.MouseDown

    Try

      ' Acts on double-click only and only once the IMDb id is known, opening the title's IMDb
      ' reference page through the shell.
      If e.ClickCount > 1 AndAlso Not m_ImdbId = String.Empty Then
        Process.Start($"https://www.imdb.com/title/{m_ImdbId}/reference/")
      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Fetches the show with .Result, which blocks the UI thread until TMDb answers, then fills the
  ''' title, the seasons and the tab controls.
  ''' </summary>
  Private Sub winTelevision_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    Try

      '
      ' Check for Prescreen - 
      '
      If Not m_SearchedPerson = String.Empty Then
        ' In prescreen mode the season list stays disabled until LoadDataTables finishes or is
        ' cancelled.
        If m_PreScreening Then
          txtName.Visibility = Visibility.Visible
          lstSeasons.IsEnabled = False
        End If
      End If

      '
      ' Make sure we have fresh tables
      '
      InitCastCrewTables()

      '
      ' Get TV Show info and credits
      '
      Dim DetailTV = g_Client.GetTvShowAsync(m_ShowID, cShowMethods).Result

      '
      ' Show Title (Year)
      '
      txtTitle.Text = $"{DetailTV.Name} ({If(DetailTV.FirstAirDate.HasValue, CStr(DetailTV.FirstAirDate.Value.Year), "year unknown")})"

      '
      ' Show IMDB link and enable middle mouse
      '
      LoadSeasons(DetailTV)

      ' LoadSeasons returns at its first Await, so this and the steps below run while seasons are
      ' still loading in the background.
      m_ImdbId = g_Client.GetTvShowExternalIdsAsync(DetailTV.Id).Result.ImdbId

      '
      ' Initialize User controls
      '
      TvInfo.ShowInfo(DetailTV)
      AllCast.Initialize(DetailTV, tabAllCast)
      AllCrew.Initialize(DetailTV, tabAllCrew)

      clsTopmost.SetMeOntop(Me)

      ' The Similar tab is hidden when TMDb reports no similar shows.
      If DetailTV.Similar.TotalResults > 0 Then
        Similar.Initialize(DetailTV.Similar.Results)
      Else
        tabSimilar.Visibility = Visibility.Collapsed
      End If

      '
      ' Get Movie Gallery Images
      '
      Images.ShowTvImages(m_ShowID)

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' The mouse back button steps back through tabs, and closes the window when already on the first
  ''' tab.
  ''' </summary>
  Private Sub winTelevision_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDown

    Try

      If e.ChangedButton = MouseButton.XButton1 Then
        If tabMain.SelectedIndex > 0 Then
          SelectPreviousTab()
        Else
          Me.Close()
        End If
      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Reuses the grid's double-click handler, passing Nothing as the event arguments.
  ''' </summary>
  Private Sub cmnuShowCastMember_Click(sender As Object, e As RoutedEventArgs) Handles cmnuShowCastMember.Click

    grdCast_MouseDoubleClick(grdCast, Nothing)

  End Sub

  Private Sub cmnuShowCrewMember_Click(sender As Object, e As RoutedEventArgs) Handles cmnuShowCrewMember.Click

    grdCrew_MouseDoubleClick(grdCrew, Nothing)

  End Sub

#End Region ' Private Subs

End Class
