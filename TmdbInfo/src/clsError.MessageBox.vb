' Formats an exception's message, source and failing method name into three lines and shows them
' in a WPF error message box.
Imports System.Windows

Public Class clsError

    Public Shared Sub ShowError(ex As Exception)

        Dim strBuffer As String = Nothing
        ' Any exception raised while building or showing the text is swallowed, so the caller
        ' never gets an error from this routine.
        Try


            strBuffer = String.Format("Error: {0}", ex.Message) & Environment.NewLine
            strBuffer = strBuffer & String.Format("Module      : {0}", ex.Source) & Environment.NewLine
            strBuffer = strBuffer & String.Format("Routine     : {0}", ex.TargetSite.Name) & Environment.NewLine

            MessageBox.Show(strBuffer, "Error", MessageBoxButton.OK, MessageBoxImage.Error)

        Catch

        End Try

    End Sub

End Class
