' Filters titles against a user-entered argument using one of six matching modes chosen from a
' combo box. InitiateSelector fills the combo box with items whose Tag holds the mode, and callers
' pass that mode to Selected, which compares trimmed, lower-cased text. The four-argument overload
' also tests an original title. Any exception goes to clsError.ShowError and counts as not
' accepted.
Imports System.Windows.Controls


Public Class clsSelection
    Public Enum eSelector
        Exact
        Contains
        StartsWith
        EndsWith
        Unfiltered
        Uncontaining
    End Enum

    ''' <summary>
    ''' Each label's index is cast to eSelector for the item's Tag, so this order must match the
    ''' enum order.
    ''' </summary>
    Private Shared ComboValues() As String = New String() {"Exact", "Contains", "Starts with", "Ends with", "Unfiltered", "Uncontaining"}

    Public Shared Sub InitiateSelector(cbo As ComboBox)
        Try
            For i = 0 To ComboValues.Count - 1
                Dim cbi As New ComboBoxItem()
                cbi.Content = ComboValues(i)
                cbi.Tag = CType(i, eSelector)
                cbo.Items.Add(cbi)
            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Shared Function Selected(ByVal Title As String, ByVal Argument As String, selector As eSelector) As Boolean
        Dim Accepted As Boolean = False
        Try
            ' Both sides are trimmed and lower-cased, so title ' The Matrix ' with argument
            ' 'MATRIX' under EndsWith is accepted.
            Dim CmpTitle As String = Title.Trim.ToLower
            Dim CmpArg As String = Argument.Trim.ToLower

            Select Case selector
                Case eSelector.Exact
                    Accepted = CmpTitle = CmpArg
                Case eSelector.Contains
                    Accepted = CmpTitle.Contains(CmpArg)
                Case eSelector.StartsWith
                    Accepted = CmpTitle.StartsWith(CmpArg)
                Case eSelector.EndsWith
                    Accepted = CmpTitle.EndsWith(CmpArg)
                Case eSelector.Unfiltered
                    Accepted = True

                Case eSelector.Uncontaining
                    Accepted = Not CmpTitle.Contains(CmpArg)
                Case Else
                    Accepted = False
            End Select
        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
        Return Accepted
    End Function

    Public Shared Function Selected(ByVal Title As String, ByVal Argument As String, selector As eSelector, OriginalTitle As String) As Boolean
        Try
            ' Uncontaining rejects the row if either title holds the argument; every other mode
            ' accepts it if either title matches.
            If selector = eSelector.Uncontaining Then
                Return Not (Selected(Title, Argument, eSelector.Contains) Or Selected(OriginalTitle, Argument, eSelector.Contains))
            Else
                Return (Selected(Title, Argument, selector) OrElse Selected(OriginalTitle, Argument, selector))
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return False
    End Function
End Class
