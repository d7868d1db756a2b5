''' <summary>
''' Shows an exception, or a message wrapped in an ApplicationException, in a modal winError dialog
''' on the UI dispatcher, so any thread can report errors.
''' </summary>
Public Class clsError

    Friend Shared Sub ShowError(ex As Exception)
        Application.Current.Dispatcher.Invoke(
            Sub()
                DisplayError(ex)
            End Sub
            )
    End Sub
    Friend Shared Sub ShowError(Message As String)
        Dim AppEx As Exception = New ApplicationException(vbLf & Message)
        ShowError(AppEx)
    End Sub
    Private Shared Sub DisplayError(ex As Exception)
        Dim win As winError = New winError(ex)
        win.ShowDialog()
    End Sub
End Class
