' Shows an exception in a dialog together with the product name, version, current time and OS
' name, and lets the user close it or send the details by email. The constructor stores the
' exception, and the Loaded handler fills the text boxes from it. The email button builds a mailto
' link from those text boxes, so it depends on Loaded having run first.
Imports System.Text
Imports System.Windows

Public Class winError
    Private m_Ex As System.Exception

    Public Sub New(ex As System.Exception)
        InitializeComponent()
        m_Ex = ex
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub winError_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        With My.Application.Info
            txtProgram.Text = .ProductName
            txtVersion.Text = String.Format("{0}.{1}.{2}", .Version.Major, .Version.Minor, .Version.Build)
        End With

        txtTime.Text = Now().ToShortDateString & " " & Now.ToLongTimeString
        txtOS.Text = My.Computer.Info.OSFullName

        txtError.Text = FilterErrorText(m_Ex.ToString)
    End Sub

    Private Function FilterErrorText(ErrorText As String) As String
        ' The text is split on carriage returns only, so each later line keeps its leading line
        ' feed. The first line, which holds the exception type and message, is kept, followed only
        ' by stack lines that name a .vb source location.
        Dim xLines() As String = ErrorText.Split(ControlChars.Cr)
        Dim sbErrorText As New StringBuilder

        sbErrorText.Append(xLines(0))

        For Each sLine In xLines
            If sLine.Contains(".vb:") Then
                sbErrorText.Append(sLine)
            End If
        Next

        Return sbErrorText.ToString()

    End Function

    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnEmail.Click
        Try

            Dim sMailAddress As String = "developer@mail.example"
            Dim sSubject As String
            Dim sBody As String

            sSubject = String.Format("Error in {0}", txtProgram.Text)

            ' %0D%0A is a URL-escaped CR LF, so line breaks survive inside the mailto body.
            sBody = String.Format("{0} ver. {1}%0D%0ATime: {2}%0D%0AOS: {3}%0D%0A%0D%0A{4}", _
                                  txtProgram.Text, _
                                  txtVersion.Text, _
                                  txtTime.Text, _
                                  txtOS.Text, _
                                  txtError.Text.Replace(vbCrLf, "%0D%0A"))

            Process.Start(String.Format("mailto:{0}?subject={1}&body={2}", sMailAddress, sSubject, sBody))

        Catch ex As Exception
            MessageBox.Show("Unable to create email")
        Finally
            ' The dialog closes whether or not the mail client could be started.
            Me.Close()
        End Try
    End Sub
End Class
