' A WPF window that shows a wrapping gallery of cast or crew photos, each with a caption. The
' people come either from a TMDb movie fetched by ID or from a TV episode's rows passed in as a
' DataView. The Loaded handler fills two fields and a local list in step: captions, person IDs,
' and image URLs. It then hands the URLs to LoadImages, which downloads them one at a time and
' calls DisplayImage with each index, and DisplayImage uses that index to read the caption and ID.
' Double-clicking a tile, or choosing its Show menu item, opens a person window for that tile's
' ID.
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports TMDbLib.Objects.Movies

Public Class winGallery
    Inherits Window

    ''' <summary>
    ''' Movie mode: ProgramID is later passed to GetMovieAsync, and ForCast chooses between the cast
    ''' list and the crew list.
    ''' </summary>
    Sub New(ProgramID As String, ForCast As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_ProgramID = ProgramID
        m_ForCast = ForCast
    End Sub

    ''' <summary>
    ''' TV mode: the rows of TvData are listed by ListTvShowCast, and EpName is used only in the
    ''' title. Here ForCast changes only the title, since the rows are listed the same way in both
    ''' cases.
    ''' </summary>
    Sub New(TvData As DataView, EpName As String, ForCast As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_TvData = TvData
        m_IsTvShow = True
        m_EpName = EpName
        m_ForCast = ForCast
    End Sub

    ' Definition
    Const ImagePrefix = "http://image.tmdb.org/t/p/w185"

    ''' <summary>
    ''' Captions, index-aligned with m_IdList and with the URL list handed to LoadImages; a row
    ''' skipped in one must be skipped in all three.
    ''' </summary>
    Dim m_DataList As New List(Of String)
    Dim m_EpName As String
    Dim m_ForCast As Boolean = False
    ''' <summary>
    ''' Person IDs, converted to text on Add through VB's implicit conversion, and read back by
    ''' index into each tile's panel and menu Tag.
    ''' </summary>
    Dim m_IdList As New List(Of String)
    Dim m_IsTvShow As Boolean = False
    Dim m_ProgramID As String
    Dim m_TvData As DataView


    ''' <summary>
    ''' The menu item's Tag holds the person ID set in DisplayImage. The new window gets this
    ''' gallery as its Tag, and UseDialog decides whether it opens modal or modeless.
    ''' </summary>
    Private Sub cmnu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim l_mi As MenuItem = CType(sender, MenuItem)
            Dim l_Str = CType(l_mi.Tag, String)
            Dim l_winPerson As New winPerson(l_Str)
            l_winPerson.Tag = Me
            If UseDialog Then
                l_winPerson.ShowDialog()
            Else
                l_winPerson.Show()
            End If

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs through Dispatcher.Invoke so the controls are touched only on the UI thread; ic is the
    ''' position in the URL list and therefore in both index-aligned fields.
    ''' </summary>
    Private Sub DisplayImage(bitmap As BitmapImage, ic As Integer)
        Dispatcher.Invoke(Sub()
                              Try
                                  ' With 5 images, ic = 2 shows "Loading image 3 of 5", and the
                                  ' last one, ic = 4, shows "All images loaded."
                                  If ic < m_DataList.Count - 1 Then
                                      txtInfo.Text = $"Loading image {ic + 1} of {m_DataList.Count}."
                                  Else
                                      txtInfo.Text = "All images loaded."
                                  End If
                                  Dim l_img As New Image With {.Source = bitmap, .Height = 300}
                                  Dim l_panel As New StackPanel()
                                  Dim l_txtblk As New TextBlock With {.Text = m_DataList(ic), .MaxWidth = 200, .TextWrapping = TextWrapping.Wrap}
                                  l_panel.Children.Add(l_img)
                                  l_panel.Children.Add(l_txtblk)
                                  l_panel.Margin = New Thickness(3)
                                  ' The ID stored here is what StackPanel_MouseDown passes to
                                  ' winPerson on double-click.
                                  l_panel.Tag = m_IdList(ic)
                                  AddHandler l_panel.MouseDown, AddressOf StackPanel_MouseDown
                                  Dim l_mnu As New ContextMenu
                                  Dim l_mi As New MenuItem
                                  l_mi.Header = "Show"
                                  l_mi.InputGestureText = "Dbl-Click"
                                  AddHandler l_mi.Click, AddressOf cmnu_Click
                                  l_mnu.Items.Add(l_mi)
                                  l_mi.Tag = m_IdList(ic)
                                  l_panel.ContextMenu = l_mnu
                                  wrpImages.Children.Add(l_panel)

                              Catch ex As Exception
                                  ShowError(ex)
                              End Try
                          End Sub)

    End Sub

    ''' <summary>
    ''' Cast without a profile path is skipped entirely, which keeps captions, IDs and URLs aligned;
    ''' each caption is the name and the character on two lines.
    ''' </summary>
    Private Sub ListMovieCast(movie As Movie)
        Try
            Dim l_CastImageList As New List(Of String)
            Dim l_lstCast = movie.Credits.Cast
            For Each l_cast In l_lstCast
                If l_cast.ProfilePath Is Nothing OrElse l_cast.ProfilePath = String.Empty Then
                    ' No photo
                Else
                    Dim l_url = $"{ImagePrefix}{l_cast.ProfilePath}"
                    Dim l_str = $"{l_cast.Name}{vbCrLf}{l_cast.Character}"
                    l_CastImageList.Add(l_url)
                    m_DataList.Add(l_str)
                    m_IdList.Add(l_cast.Id)
                End If
            Next
            LoadImages(l_CastImageList)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the cast listing but the caption's second line is the job; a person listed more than
    ''' once in the crew gets one tile per listing.
    ''' </summary>
    Private Sub ListMovieCrew(Movie As Movie)
        Try
            Dim l_CrewImageList As New List(Of String)
            Dim l_lstCrew = Movie.Credits.Crew
            For Each l_crew In l_lstCrew
                If l_crew.ProfilePath Is Nothing OrElse l_crew.ProfilePath = String.Empty Then
                    ' No photo
                Else
                    Dim l_url = $"{ImagePrefix}{l_crew.ProfilePath}"
                    Dim l_str = $"{l_crew.Name}{vbCrLf}{l_crew.Job}"
                    l_CrewImageList.Add(l_url)
                    m_DataList.Add(l_str)
                    m_IdList.Add(l_crew.Id)
                End If
            Next
            LoadImages(l_CrewImageList)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rows with a null or empty PersonID are skipped first, then rows with no Profile path.
    ''' LoadImages sits outside the Try, so any tiles gathered before an error are still shown.
    ''' </summary>
    Private Sub ListTvShowCast()
        Dim l_CastImageList As New List(Of String)
        Try
            For Each l_drv As DataRowView In m_TvData
                Dim l_dr = l_drv.Row
                If l_dr("PersonID") IsNot DBNull.Value AndAlso l_dr("PersonID") <> String.Empty Then
                    ' The ID is stored as an Integer here and added to the string-typed ID list.
                    Dim l_PersonID = CType(l_dr("PersonID"), Integer)
                    Dim l_Name = CType(l_dr("Name"), String)
                    Dim l_Role = CType(l_dr("Role"), String)
                    Dim l_Profile = CType(l_dr("Profile"), String)
                    If l_Profile Is Nothing OrElse l_Profile = String.Empty Then
                        ' No photo
                    Else
                        Dim l_url = $"{ImagePrefix}{l_Profile}"
                        Dim l_str = $"{l_Name}{vbCrLf}{l_Role}"
                        l_CastImageList.Add(l_url)
                        m_DataList.Add(l_str)
                        m_IdList.Add(l_PersonID)
                    End If
                End If
            Next
        Catch ex As Exception
            ShowError(ex)
        End Try
        LoadImages(l_CastImageList)
    End Sub

    Private Sub StackPanel_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Try
            ' Only a double-click (ClickCount of 2 or more) opens the person window; single clicks
            ' do nothing.
            If e.ClickCount > 1 Then
                Dim l_sp As StackPanel = CType(sender, StackPanel)
                Dim l_Str = CType(l_sp.Tag, String)
                Dim l_winPerson As New winPerson(l_Str)
                l_winPerson.Tag = Me
                If UseDialog Then
                    l_winPerson.ShowDialog()
                Else
                    l_winPerson.Show()
                End If
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub winGallery_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        Try
            If e.Key = Key.Escape Then
                Close()
            ElseIf e.Key = Key.Back Then
                Close()
            End If
            ' Every key release is marked handled, not only the two keys that close the window.
            e.Handled = True
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub winGallery_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Set window always top
            SetMeOntop(Me)
            If m_IsTvShow Then
                ListTvShowCast()
                If m_ForCast Then
                    Title = $"Cast gallery for {m_EpName}"
                Else
                    Title = $"Crew gallery for {m_EpName}"
                End If
            Else
                ' .Result blocks the UI thread until the movie arrives; MovieMethods.Credits asks
                ' for the credits so that movie.Credits is filled for the listing methods.
                Dim l_movie = g_Client.GetMovieAsync(m_ProgramID, MovieMethods.Credits).Result
                If m_ForCast Then
                    Title = $"Cast gallery for {l_movie.Title}"
                    ListMovieCast(l_movie)
                Else
                    Title = $"Crew gallery for {l_movie.Title}"
                    ListMovieCrew(l_movie)
                End If
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub winGallery_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        Try
            ' XButton1, the mouse's back button, closes the window like Escape and Backspace do.
            If e.ChangedButton = Input.MouseButton.XButton1 Then
                Close()
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On any download or decode failure it reports the error and returns Nothing, so LoadImages
    ''' skips that tile while the index stays aligned.
    ''' </summary>
    Private Async Function DownloadImageAsync(url As String) As Task(Of BitmapImage)
        Try
            Using httpClient As New HttpClient()
                ' Download the image as a byte array
                Dim imageBytes As Byte() = Await httpClient.GetByteArrayAsync(url)

                ' Create a BitmapImage from the downloaded bytes
                Dim bitmap As New BitmapImage()
                Using stream As New IO.MemoryStream(imageBytes)
                    bitmap.BeginInit()
                    bitmap.StreamSource = stream
                    ' OnLoad decodes the whole stream during EndInit, which is what lets the
                    ' MemoryStream be disposed straight after.
                    bitmap.CacheOption = BitmapCacheOption.OnLoad
                    bitmap.EndInit()
                End Using

                Return bitmap
            End Using
        Catch ex As Exception
            ' Handle exceptions (e.g., invalid URL, network error)
            ShowError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Async Sub, so callers continue without waiting. Each download is awaited before the next one
    ''' starts, so tiles appear in list order, and an empty list only sets the status text.
    ''' </summary>
    Private Async Sub LoadImages(imageUrls As List(Of String))
        Try
            If imageUrls.Count = 0 Then
                txtInfo.Text = "No images available."
            Else
                ' Asynchronously fetch and display images
                For ix As Integer = 0 To imageUrls.Count - 1
                    ' ix is passed on so DisplayImage picks the matching caption and ID even when
                    ' an earlier download failed.
                    Dim bitmap = Await DownloadImageAsync(imageUrls(ix))
                    If bitmap IsNot Nothing Then
                        DisplayImage(bitmap, ix)
                    End If
                Next
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub


End Class
