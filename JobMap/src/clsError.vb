' Shows an exception's message in a message box and ignores any failure while showing it.
Imports System.Windows

Public Class clsError
    Public Shared Sub ShowError(ex As Exception)
        Try
            Dim msg As String = ex.Message
            MessageBox.Show(msg, "JobMap", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Catch
        End Try
    End Sub
End Class
