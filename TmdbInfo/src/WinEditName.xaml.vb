' Edits one credit DataRow in place: Loaded copies the name fields into the text boxes, and OK
' writes them back before closing through DialogResult. The row's shape decides how the Uncredited
' value is handled. If there is no such column, the row is crew and the check box is disabled. A
' String value marks TV and is stored as text; any other value is treated as a nullable Boolean.
Imports System.Windows

Public Class winEditName
    Private Const cName As String = "Name"
    Private Const cFname As String = "Fname"
    Private Const cMname As String = "Mname"
    Private Const cLName As String = "Lname"
    Private Const cBirthYear As String = "BirthYear"
    Private Const cCredAs As String = "CredAs"
    Private Const cBC As String = "BC"
    Private Const cUncredited As String = "Uncredited"

    Private m_Row As DataRow
    ''' <summary>
    ''' Set in Loaded and read in OK, so both places convert Uncredited the same way.
    ''' </summary>
    Private m_IsTV As Boolean
    Private m_IsCrew As Boolean

    Public Sub New(Row As DataRow)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        m_Row = Row
    End Sub

    Private Sub winEditName_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If Not m_Row.Table.Columns.Contains(cUncredited) Then
                m_IsCrew = True
                chkUncredited.IsEnabled = False
            ElseIf TypeOf (m_Row(cUncredited)) Is String Then
                m_IsTV = True
            End If
            txtFirstName.Text = m_Row(cFname)
            txtMiddleName.Text = m_Row(cMname)
            txtLastName.Text = m_Row(cLName)
            txtBirtYear.Text = m_Row(cBirthYear)
            txtCreditedAs.Text = m_Row(cCredAs)
            If Not m_IsCrew Then
                If m_IsTV Then
                    ' The text form, such as "True", is turned back into a Boolean for the check
                    ' box.
                    chkUncredited.IsChecked = CBool(m_Row(cUncredited))
                Else
                    chkUncredited.IsChecked = CType(m_Row(cUncredited), Boolean?)
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            ' Save changes; a birth year that is no number stops here, before the row changes,
            ' and the dialog stays open.
            m_Row(cBirthYear) = CInt(txtBirtYear.Text)
            m_Row(cFname) = txtFirstName.Text
            m_Row(cMname) = txtMiddleName.Text
            m_Row(cLName) = txtLastName.Text
            m_Row(cCredAs) = txtCreditedAs.Text
            If Not m_IsCrew Then
                If m_IsTV Then
                    ' Stored as the Boolean's text, such as "True" or "False", to match the String
                    ' column.
                    m_Row(cUncredited) = chkUncredited.IsChecked.ToString
                Else
                    m_Row(cUncredited) = chkUncredited.IsChecked
                End If
            End If
            Dim BC As String = String.Empty
            ' BC marks a known birth year with B and a credited-as name with C. For example, a
            ' year of 1970 with a stage name gives "BC", and a year of 0 with a blank name gives
            ' an empty string.
            If CInt(txtBirtYear.Text) > 0 Then BC = "B"
            If txtCreditedAs.Text.Trim <> String.Empty Then BC &= "C"
            m_Row(cBC) = BC
            DialogResult = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub
End Class
