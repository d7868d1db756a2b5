' Fills a list box with movies or TV shows, each shown as "Title (Year)" with its id stored in the
' item's Tag and in alternating background colors. Double-clicking an item reads that id and opens
' a movie or television window for it. The new window's Tag holds the window that contains this
' control, and a setting decides whether it opens modally. Exceptions from filling the movie list
' and from both click handlers are passed to clsError.ShowError.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports TMDbLib.Objects.Search

Partial Public Class ucSimilar

    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#Region "Public Methods"

    ''' <summary>
    ''' Items are appended to whatever the list box already holds, so calling Initialize twice lists
    ''' both sets.
    ''' </summary>
    Public Sub Initialize(list As List(Of SearchMovie))

        Try

            '   fill list box
            For i = 0 To list.Count - 1
                ' The year stays empty when there is no release date, so the text becomes "Title "
                ' with a trailing space; a 1999 release gives "Title (1999)".
                Dim movieYear As String = String.Empty

                Dim movie As SearchMovie = list(i)

                If movie.ReleaseDate.HasValue Then movieYear = String.Format("({0})", movie.ReleaseDate.Value.Year)

                '   set listboxitem properties
                Dim lbi As New ListBoxItem
                lbi.Content = String.Format("{0} {1}", movie.Title, movieYear)
                ' The double-click handler reads this id back from the Tag and passes it,
                ' converted to a string, to the detail window.
                lbi.Tag = movie.Id

                '   set alternating colors
                If i Mod 2 = 0 Then
                    ' Even indexes (0, 2, 4...) get AliceBlue and odd ones get
                    ' LightGoldenrodYellow, which stripes the rows.
                    lbi.Background = Brushes.AliceBlue
                Else
                    lbi.Background = Brushes.LightGoldenrodYellow
                End If

                '   add double click handler
                AddHandler lbi.MouseDoubleClick, AddressOf lbi_MovieDoubleClick

                '   add listboxitem to listbox
                lstSimilar.Items.Add(lbi)

            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same layout and coloring as the movie overload, but takes Name and FirstAirDate and
    ''' wires the TV double-click handler.
    ''' </summary>
    Public Sub Initialize(list As List(Of SearchTv))

        '   fill list box
        For i = 0 To list.Count - 1
            Dim showYear As String = String.Empty

            Dim show As SearchTv = list(i)

            If show.FirstAirDate.HasValue Then showYear = String.Format("({0})", show.FirstAirDate.Value.Year)

            '   set listboxitem properties
            Dim lbi As New ListBoxItem
            lbi.Content = String.Format("{0} {1}", show.Name, showYear)
            lbi.Tag = show.Id

            '   set alternating colors
            If i Mod 2 = 0 Then
                lbi.Background = Brushes.AliceBlue
            Else
                lbi.Background = Brushes.LightGoldenrodYellow
            End If

            '   add double click handler
            AddHandler lbi.MouseDoubleClick, AddressOf lbi_TvDoubleClick

            '   add listboxitem to listbox
            lstSimilar.Items.Add(lbi)
        Next

    End Sub

#End Region

#Region "Private Methods"

    Private Sub lbi_MovieDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)

        Try

            Dim li As ListBoxItem = DirectCast(sender, ListBoxItem)

            ' The Tag set in Initialize supplies the id as text.
            Dim win As New winMovie(CStr(li.Tag))
            win.Tag = Window.GetWindow(Me)

            ' UseDialog chooses between ShowDialog, which blocks the parent until closed, and
            ' Show, which opens the window alongside it.
            If clsSettings.UseDialog Then
                win.ShowDialog()
            Else
                win.Show()
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub lbi_TvDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)

        Try

            Dim li As ListBoxItem = DirectCast(sender, ListBoxItem)

            ' The second constructor argument is always passed as an empty string here.
            Dim win As New winTelevision(CStr(li.Tag), String.Empty)
            win.Tag = Window.GetWindow(Me)

            If clsSettings.UseDialog Then
                win.ShowDialog()
            Else
                win.Show()
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

#End Region

End Class
