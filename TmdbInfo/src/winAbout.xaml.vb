Imports System.Windows

Public Class winAbout
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub hlink_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs) Handles hlink.RequestNavigate
        Try

            Dim psi As New ProcessStartInfo(e.Uri.AbsoluteUri)
            Process.Start(psi)
            e.Handled = True

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try

            ' The date shown is the assembly file's last write time. With version 1.2.3 the text
            ' reads "Version 1.2.3" plus that short date, and the revision number is left out.
            Dim fi As New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly.Location)
            Dim dtCompileDt As Date = fi.LastWriteTime

            txtProgram.Text = My.Application.Info.ProductName
            With My.Application.Info.Version
                txtVersion.Text = String.Format("Version {0}.{1}.{2} {3}", .Major, .Minor, .Build, dtCompileDt.ToShortDateString)
            End With
            txtCopyright.Text = My.Application.Info.Copyright

            'Check for updates
            Dim sVer As String = clsUpdate.CheckUpdate()
            ' An empty result shows the up-to-date border; any other text is shown as the newer
            ' version.
            If sVer = String.Empty Then
                brdCurrent.Visibility = Visibility.Visible
            Else
                brdNewVersion.Visibility = Visibility.Visible
                txtNewVer.Text = String.Format("Version {0} is available.", sVer)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
