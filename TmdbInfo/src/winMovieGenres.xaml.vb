' A window for choosing which movie genres are excluded, shown as an allowed list and an excluded
' list. The clsGenres.ExcludedMovieGenres collection holds the state, so each handler edits that
' collection and then calls UpdateLists to rebuild both lists from it. Closing is refused while no
' genre is left allowed.
Imports System.ComponentModel
Imports System.Windows

Public Class winMovieGenres

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Closing raises the Closing handler below, which can cancel it.
        Me.Close()
    End Sub

    Private Sub lstAllowed_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstAllowed.MouseDoubleClick
        Try
            If lstAllowed.SelectedIndex >= 0 Then
                ' The genre name is both key and value, and UpdateLists reads only the keys.
                clsGenres.ExcludedMovieGenres.Add(CStr(lstAllowed.SelectedItem), CStr(lstAllowed.SelectedItem))
                UpdateLists()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub lstExcluded_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstExcluded.MouseDoubleClick
        Try
            If lstExcluded.SelectedIndex >= 0 Then
                clsGenres.ExcludedMovieGenres.Remove(CStr(lstExcluded.SelectedItem))
                UpdateLists()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub UpdateLists()
        Try
            lstAllowed.Items.Clear()
            lstExcluded.Items.Clear()
            For Each g As String In clsGenres.ExcludedMovieGenres.Keys
                lstExcluded.Items.Add(g)
            Next
            ' The allowed list is every genre in clsGenres.MovieGenreList minus the excluded keys.
            ' For example, with genres Action, Drama and Horror and Horror excluded, it shows
            ' Action and Drama.
            For Each gName As String In clsGenres.MovieGenreList.Keys
                If Not clsGenres.ExcludedMovieGenres.Keys.Contains(gName) Then
                    lstAllowed.Items.Add(gName)
                End If
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub winMovieGenres_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdateLists()
    End Sub

    Private Sub cmnuAllowAll_Click(sender As Object, e As RoutedEventArgs) Handles cmnuAllowAll.Click
        Try
            ' The loop reads the list box items, which are not rebuilt until UpdateLists runs, so
            ' removing entries from the collection does not shift the indices.
            For cnt As Integer = 0 To lstExcluded.Items.Count - 1
                Dim item As String = CStr(lstExcluded.Items.Item(cnt))
                clsGenres.ExcludedMovieGenres.Remove(item)
            Next
            UpdateLists()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuExcludeAll_Click(sender As Object, e As RoutedEventArgs) Handles cmnuExcludeAll.Click
        Try
            For cnt As Integer = 0 To lstAllowed.Items.Count - 1
                Dim item As String = CStr(lstAllowed.Items.Item(cnt))
                clsGenres.ExcludedMovieGenres.Add(item, item)
            Next
            UpdateLists()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winMovieGenres_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' This can use the list box count because every edit ends by rebuilding the lists.
        If lstAllowed.Items.Count = 0 Then
            MessageBox.Show("You can't exclude ALL genres!", "TmdbInfo", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            e.Cancel = True
        End If
    End Sub
End Class
