' Shows one TMDb production company or TV network, with a sortable grid of the movies and TV shows
' linked to it. The constructor reads the ID string to decide whether the subject is a network.
' The Loaded handler then waits for the details, fills the info boxes, builds the empty table and
' starts paged movie and TV discovery. Each discovery routine adds rows to the shared DataTable
' one page at a time, calls itself for the next page and reports to AddCount at the end. The grid
' header is written only after both sides have reported.
Imports System.Data
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Win32
Imports System.Windows.Controls.Primitives
Imports TMDbLib.Objects.Companies
Imports TMDbLib.Objects.General
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.TvShows
Imports TMDbLib.Objects.Movies

Public Class winCompany

#Region "Fields"

	'Table Columns
	Private Const cTitle As String = "Title"
	Private Const cID As String = "ID"
	Private Const cOriginalTitle As String = "OriginalTitle"
	Private Const cRelease As String = "Release"
	Private Const [cType] As String = "Type"

	Private m_ID As Integer

	''' <summary>
	''' Holds the IDs of movies already added, so a movie returned on more than one page is listed
	''' once. TV rows do not consult it.
	''' </summary>
	Private m_IdList As List(Of String)

	Private m_IsNetwork As Boolean

	''' <summary>
	''' This count and m_TvCount go up by one for each row added and feed the header text built in
	''' AddCount.
	''' </summary>
	Private m_MovieCount As Integer

	''' <summary>
	''' Backs the grid through its DefaultView. Both discovery routines add rows to it while the
	''' window is open.
	''' </summary>
	Private m_Table As DataTable

	Private m_TvCount As Integer

#End Region

#Region "Constructors"

	Sub New(ID As String)

		' This call is required by the designer.
		InitializeComponent()
		' Add any initialization after the InitializeComponent() call.

		If ID.StartsWith("MW") Then
			' An ID prefixed with MW names a network: "MW49" gives network 49, while "49" gives
			' company 49. CInt throws on non-numeric text, and the constructor has no handler for
			' it.
			m_ID = CInt(ID.Substring(2))
			m_IsNetwork = True
		Else
			m_ID = CInt(ID)
			m_IsNetwork = False
		End If

	End Sub

#End Region

#Region "Methods"

	Private Sub AddCount(Count As Integer)
		Try
			' Static keeps lCount between calls for this window. The first report only counts, and
			' the second writes the totals. For example, 12 movies and 30 shows give "42 titles
			' (12 movies and 30 TV shows).".
			Static lCount As Integer = 0
			lCount += 1

			If lCount = 2 Then
				gbTitles.Header = String.Format("{0} titles ({1} movies and {2} TV shows).", m_MovieCount + m_TvCount, m_MovieCount, m_TvCount)
			End If

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub cmnuCopyCast_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCopyCast.Click
		Try
			' Runs the standard WPF Copy command on the grid, which puts the selected rows on the
			' clipboard.
			Input.ApplicationCommands.Copy.Execute(Nothing, grdTitles)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub grdTitles_AutoGeneratingColumn(sender As Object, e As Windows.Controls.DataGridAutoGeneratingColumnEventArgs) Handles grdTitles.AutoGeneratingColumn
		Try
			' The ID column is hidden, but its value stays in each row for the double-click
			' handler.
			If CStr(e.Column.Header) = cID Then e.Column.Visibility = Windows.Visibility.Collapsed

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub grdTitles_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles grdTitles.MouseDoubleClick
		Try
			If grdTitles.SelectedIndex < 0 Then Exit Sub

			Dim drv As DataRowView = CType(grdTitles.SelectedItem, DataRowView)
			Dim lID As String = CStr(drv.Row(cID))

			' Only the text "Movie" opens a movie window. Any other Type value is treated as a TV
			' show, whose window gets an empty second argument.
			If CStr(drv.Row([cType])) = "Movie" Then
				Dim frmMovie As New winMovie(lID) With {.Tag = Me}
				' clsSettings.UseDialog chooses between a modal and a modeless window. Tag links
				' the child back to this window.
				If clsSettings.UseDialog Then
					frmMovie.ShowDialog()
				Else
					frmMovie.Show()
				End If
			Else
				Dim frmTv As New winTelevision(lID, String.Empty) With {.Tag = Me}
				If clsSettings.UseDialog Then
					frmTv.ShowDialog()
				Else
					frmTv.Show()
				End If
			End If

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub hlink_Click(sender As Object, e As RoutedEventArgs) Handles hlink.Click
		Try
			Dim lUri As Uri = Nothing
			' Only absolute http or https addresses are opened. Other text, such as a relative
			' path or a file URI, is ignored without a message.
			If Uri.TryCreate(txtHomepage.Text, UriKind.Absolute, lUri) AndAlso (lUri.Scheme = Uri.UriSchemeHttp OrElse lUri.Scheme = Uri.UriSchemeHttps) Then
				Process.Start(lUri.AbsoluteUri)
			End If

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub Initialize()
		Try
			m_IdList = New List(Of String)
			m_Table = New DataTable

			'Create the columns.
			Dim colTitle As New DataColumn(cTitle)
			Dim colID As New DataColumn(cID)
			' Typing Release as Int32 makes "Release DESC" sort by number rather than as text.
			' Titles with no date carry 0 and fall to the bottom.
			Dim colRelease As New DataColumn(cRelease, Type.GetType("System.Int32"))
			Dim colType As New DataColumn([cType])

			m_Table.Columns.Add(colID)
			m_Table.Columns.Add(colTitle)
			m_Table.Columns.Add(colRelease)
			m_Table.Columns.Add(colType)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub LoadLogo(LogoPath As String)
		Try
			' LogoPath is appended to the TMDb image base at the "original" size.
			Dim uriSource As New Uri(String.Format("https://image.tmdb.org/t/p/original/{0}", LogoPath))
			imgLogo.Source = New Imaging.BitmapImage(uriSource)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub winCompany_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
		Try
			' Escape and Backspace both close the window, as the mouse back button does in
			' PreviewMouseDown.
			If e.Key = Input.Key.Escape Then
				Me.Close()
			ElseIf e.Key = Input.Key.Back Then
				Me.Close()
			End If

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub winCompany_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		Try
			clsTopmost.SetMeOntop(Me)
			Dim company As New StructCompany()

			Initialize()

			If m_IsNetwork Then
				' Result waits for the fetch before the boxes are filled. A network has no
				' description, parent or logo, so those fields are left Nothing and their boxes
				' stay hidden.
				Dim lNet As Network = modCommon.g_Client.GetNetworkAsync(m_ID).Result
				company.Name = lNet.Name
				company.OriginCountry = lNet.OriginCountry
				company.Homepage = lNet.Homepage
				company.Description = Nothing
				company.ParentCompany = Nothing
				company.LogoPath = Nothing
			Else
				Dim lComp As Company = modCommon.g_Client.GetCompanyAsync(m_ID, CompanyMethods.Movies).Result
				company.Name = lComp.Name
				company.OriginCountry = lComp.OriginCountry
				company.Homepage = lComp.Homepage
				company.Description = lComp.Description
				company.ParentCompany = lComp.ParentCompany
				company.LogoPath = lComp.LogoPath
			End If

			txtName.Text = company.Name
			' The country box appears whenever OriginCountry is not Nothing. The name shown comes
			' from clsCountries.
			If Not company.OriginCountry Is Nothing Then
				gbCountry.Visibility = Windows.Visibility.Visible
				txtCountry.Text = clsCountries.GetCountryName(company.OriginCountry)
			End If

			If Not company.Homepage Is Nothing AndAlso company.Homepage <> String.Empty Then
				gbHomepage.Visibility = Windows.Visibility.Visible
				txtHomepage.Text = company.Homepage
			End If

			If Not m_IsNetwork Then
				If Not company.Description Is Nothing AndAlso company.Description <> String.Empty Then
					gbDescription.Visibility = Windows.Visibility.Visible
					txtDescription.Text = company.Description
				End If

				If Not company.ParentCompany Is Nothing Then
					gbParent.Visibility = Windows.Visibility.Visible
					txtParent.Text = company.ParentCompany.Name
					' The parent's ID is kept in Tag beside its displayed name.
					txtParent.Tag = company.ParentCompany.Id
				End If

				If Not company.LogoPath Is Nothing Then
					LoadLogo(company.LogoPath)
				End If
			End If

			' A network has no movies, and AddCount writes the header on its second call.
			If m_IsNetwork Then AddCount(0) Else DiscoverMovies(1)
			' Both discoveries run on without being awaited. The grid is bound to the view
			' straight away, and rows appear as pages arrive.
			DiscoverTelevision(1)

			Dim dv As DataView = m_Table.DefaultView
			' Sorts newest first.
			dv.Sort = "Release DESC"

			grdTitles.ItemsSource = dv

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub winCompany_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
		Try
			If e.ChangedButton = Input.MouseButton.XButton1 Then Me.Close()

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

#End Region

#Region "Async Methods"

	''' <summary>
	''' Fetches one page of movies linked to the company and adds any not yet listed. It calls
	''' itself for the next page until TotalPages is reached; for example, with three pages it loads
	''' pages 1, 2 and 3, then calls AddCount. As an Async Sub, callers do not wait for it, and its
	''' errors go to clsError here.
	''' </summary>
	Private Async Sub DiscoverMovies(PageNum As Integer)
		Try
			Dim lMovies As SearchContainer(Of SearchMovie)

			Dim lList() As Integer = {m_ID}
			lMovies = Await modCommon.g_Client.DiscoverMoviesAsync.IncludeWithAllOfCompany(lList).Query(PageNum)

			For i As Integer = 0 To lMovies.Results.Count - 1
				Dim lMovie As SearchMovie = lMovies.Results(i)

				If Not m_IdList.Contains(CStr(lMovie.Id)) Then
					m_IdList.Add(CStr(lMovie.Id))

					Dim lTitle As String = lMovie.Title
					Dim lYear As Integer = 0

					' A movie without a release date keeps year 0.
					If lMovie.ReleaseDate.HasValue Then lYear = lMovie.ReleaseDate.Value.Year

					Dim ldr As DataRow = m_Table.NewRow
					ldr(cTitle) = lTitle
					ldr(cID) = lMovie.Id
					ldr(cRelease) = lYear
					ldr([cType]) = "Movie"
					m_Table.Rows.Add(ldr)
					m_MovieCount += 1
				End If
			Next

			If PageNum < lMovies.TotalPages Then DiscoverMovies(PageNum + 1) Else AddCount(m_MovieCount)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	''' <summary>
	''' Works like DiscoverMovies, but filters by network or company depending on m_IsNetwork. Its
	''' rows are added without checking m_IdList.
	''' </summary>
	Private Async Sub DiscoverTelevision(PageNum As Integer)
		Try
			Dim lTvShows As SearchContainer(Of SearchTv)

			Dim lList() As Integer = {m_ID}
			If m_IsNetwork Then
				lTvShows = Await modCommon.g_Client.DiscoverTvShowsAsync.WhereNetworksInclude(lList).Query(PageNum)
			Else
				lTvShows = Await modCommon.g_Client.DiscoverTvShowsAsync.WhereCompaniesInclude(lList).Query(PageNum)
			End If

			For i As Integer = 0 To lTvShows.Results.Count - 1
				Dim lTv As SearchTv = lTvShows.Results(i)

				Dim lTitle As String = lTv.Name
				Dim lYear As Integer = 0

				If lTv.FirstAirDate.HasValue Then lYear = lTv.FirstAirDate.Value.Year

				Dim ldr As DataRow = m_Table.NewRow
				ldr(cTitle) = lTitle
				ldr(cID) = lTv.Id
				ldr(cRelease) = lYear
				ldr([cType]) = "TvShow"
				m_Table.Rows.Add(ldr)
				m_TvCount += 1
			Next

			If PageNum < lTvShows.TotalPages Then DiscoverTelevision(PageNum + 1) Else AddCount(m_TvCount)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

#End Region

#Region "Structures"

	''' <summary>
	''' Gives company and network details a common shape, so one set of display code handles both.
	''' </summary>
	Public Structure StructCompany

#Region "Fields"

		Public Description As String
		Public Homepage As String
		Public LogoPath As String
		Public Name As String
		Public OriginCountry As String
		Public ParentCompany As TMDbLib.Objects.Search.SearchCompany

#End Region

	End Structure

#End Region

End Class
