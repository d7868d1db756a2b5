' Lets the user move TV genres between an allowed list and an excluded list, by double-clicking an
' entry or through the context menu commands. Exclusions live in the shared
' clsGenres.ExcludedTvGenres. Every change is written there first, and then UpdateLists rebuilds
' both lists from it and from clsGenres.TvGenreList. The window refuses to close while no genre is
' left allowed.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Windows

Public Class winTvGenres

    Private Sub btnOK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub lstAllowed_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstAllowed.MouseDoubleClick
        Try
            If Me.lstAllowed.SelectedIndex >= 0 Then
                ' The genre name is both key and value. Only allowed entries reach this line, so
                ' the key is not yet among the exclusions.
                clsGenres.ExcludedTvGenres.Add(CStr(Me.lstAllowed.SelectedItem), CStr(Me.lstAllowed.SelectedItem))
                UpdateLists()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub lstExcluded_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstExcluded.MouseDoubleClick
        Try
            If Me.lstExcluded.SelectedIndex >= 0 Then
                clsGenres.ExcludedTvGenres.Remove(CStr(Me.lstExcluded.SelectedItem))
                UpdateLists()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Excluded shows every exclusion key, and allowed shows each TvGenreList key that is not
    ''' excluded, so a TvGenreList genre appears in exactly one list.
    ''' </summary>
    Private Sub UpdateLists()
        Try
            Me.lstAllowed.Items.Clear()
            Me.lstExcluded.Items.Clear()
            For Each Key As String In clsGenres.ExcludedTvGenres.Keys
                Me.lstExcluded.Items.Add(Key)
            Next
            For Each Key As String In clsGenres.TvGenreList.Keys
                If Not clsGenres.ExcludedTvGenres.Keys.Contains(Key) Then Me.lstAllowed.Items.Add(Key)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winTVGenres_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        UpdateLists()
    End Sub

    Private Sub cmnuAllowAll_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmnuAllowAll.Click
        Try
            ' Keys come from the displayed list, which stays unchanged until UpdateLists runs
            ' after the loop.
            For n As Integer = 0 To Me.lstExcluded.Items.Count - 1
                Dim strKey As String = CStr(Me.lstExcluded.Items(n))
                clsGenres.ExcludedTvGenres.Remove(strKey)
            Next
            UpdateLists()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuExcludeAll_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmnuExcludeAll.Click
        Try
            For n As Integer = 0 To Me.lstAllowed.Items.Count - 1
                Dim strKey As String = CStr(Me.lstAllowed.Items(n))
                clsGenres.ExcludedTvGenres.Add(strKey, strKey)
            Next
            UpdateLists()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winTVGenres_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' This also guards btnOK, because its Close raises this event. For example, after Exclude
        ' All the allowed list is empty and the window stays open.
        If Me.lstAllowed.Items.Count = 0 Then
            MessageBox.Show("You can't exclude ALL genres!", "TmdbInfo", System.Windows.MessageBoxButton.OK, MessageBoxImage.Exclamation)
            e.Cancel = True
        End If
    End Sub
End Class
