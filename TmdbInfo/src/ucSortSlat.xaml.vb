''' <summary>
''' Provides one sort option row: a check box whose caption is the item name, plus ascending and
''' descending radio buttons. Checking the box enables both radio buttons and selects ascending.
''' Unchecking it disables both radio buttons and clears their selection. ItemName, IsChecked and
''' IsAscending read and write these controls directly. Setting IsAscending to False checks the
''' descending button rather than unchecking the ascending one. Exceptions raised in the check-box
''' handlers are reported through clsError.ShowError.
''' </summary>
Public Class ucSortSlat

    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Property ItemName() As String
        Get
            Return CStr(chkItem.Content)
        End Get

        Set(value As String)
            chkItem.Content = value
        End Set
    End Property

    Public Property IsAscending() As Boolean
        Get
            Return rbAsc.IsChecked.Value
        End Get

        Set(value As Boolean)
            If value Then
                rbAsc.IsChecked = True
            Else
                rbDesc.IsChecked = True
            End If
        End Set
    End Property

    Public Property isChecked As Boolean
        Get
            Return chkItem.IsChecked.Value
        End Get

        Set(value As Boolean)
            chkItem.IsChecked = value
        End Set
    End Property

    Private Sub chkItem_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkItem.Checked

        Try

            rbAsc.IsEnabled = True
            rbDesc.IsEnabled = True

            rbAsc.IsChecked = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub chkItem_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkItem.Unchecked

        Try

            rbAsc.IsEnabled = False
            rbAsc.IsChecked = False

            rbDesc.IsEnabled = False
            rbDesc.IsChecked = False

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

End Class
