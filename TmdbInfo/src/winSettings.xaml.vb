' Edits the application settings held in clsSettings through a modal dialog. Loaded copies each
' setting into its check box and into the delay text box, and OK copies them back. OK closes the
' dialog only when the delay text is numeric. The adult images box is enabled only while adult
' titles is checked: it is set once on load and then kept in step by the Checked and Unchecked
' handlers.
Imports System.Windows

Public Class winSettings
    ''' <summary>
    ''' Cancel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub
    ''' <summary>
    ''' OK
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            Dim OK As Boolean = True
            ' IsChecked.Value needs a non-null state, so each box must stay two-state. The flags
            ' are written before the delay is checked, so they are already stored even when the
            ' dialog stays open.
            clsSettings.AllowAdultTitles = Me.chkAdultTitles.IsChecked.Value
            clsSettings.AllowAdultImages = Me.chkAdultImages.IsChecked.Value
            clsSettings.PreScreen = Me.chkPreScreen.IsChecked.Value
            clsSettings.UseGuestDivider = Me.chkGuest.IsChecked.Value
            clsSettings.ProfilerFirst = Me.chkProfilerFirst.IsChecked.Value
            clsSettings.HideLetterboxd = Me.chkHideLetterboxd.IsChecked.Value
            clsSettings.FlagPictures = Me.chkFlagPictures.IsChecked.Value
            clsSettings.AllowUncredited = Me.chkUncredited.IsChecked.Value
            clsSettings.SetOnTop = Me.chkSetOnTop.IsChecked.Value
            clsSettings.UseDialog = Me.chkUseDialog.IsChecked.Value
            ' IsNumeric accepts decimals, which CInt rounds to even, so "2.5" stores 2; a value
            ' too large for Integer throws and is reported by ShowError.
            If IsNumeric(Me.txtDelay.Text) Then
                clsSettings.LetterboxdDelay = CInt(Me.txtDelay.Text)
            Else
                MessageBox.Show("Letterboxd delay must be numeric!")
                OK = False
            End If
            ' Leaving DialogResult unset keeps the window open so the delay can be corrected.
            If OK Then Me.DialogResult = True
        Catch exp As Exception
            clsError.ShowError(exp)
        End Try
    End Sub
    ''' <summary>
    ''' Adult titles checked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub chkAdultTitles_Checked(sender As Object, e As RoutedEventArgs) Handles chkAdultTitles.Checked
        Me.chkAdultImages.IsEnabled = True
    End Sub
    ''' <summary>
    ''' Adult titles unchecked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub chkAdultTitles_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkAdultTitles.Unchecked
        Me.chkAdultImages.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Load settings
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub winSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            Me.chkPreScreen.IsChecked = clsSettings.PreScreen
            Me.chkAdultTitles.IsChecked = clsSettings.AllowAdultTitles
            Me.chkAdultImages.IsChecked = clsSettings.AllowAdultImages
            ' Set directly because the check events fire only when the state changes, so they may
            ' not run during load.
            Me.chkAdultImages.IsEnabled = clsSettings.AllowAdultTitles
            Me.chkGuest.IsChecked = clsSettings.UseGuestDivider
            Me.chkProfilerFirst.IsChecked = clsSettings.ProfilerFirst
            Me.chkHideLetterboxd.IsChecked = clsSettings.HideLetterboxd
            Me.chkFlagPictures.IsChecked = clsSettings.FlagPictures
            Me.chkUncredited.IsChecked = clsSettings.AllowUncredited
            Me.chkSetOnTop.IsChecked = clsSettings.SetOnTop
            Me.chkUseDialog.IsChecked = clsSettings.UseDialog
            Me.txtDelay.Text = clsSettings.LetterboxdDelay.ToString()
        Catch exp As Exception
            clsError.ShowError(exp)
        End Try
    End Sub
End Class
