' Lets the user choose and order sort fields, in the form "field ASC,field DESC". Setting
' SortOrder parses such a string and checks the named slats, moving them to the top in the given
' order. OK rebuilds the string from the checked slats in their list order. m_SortOrder is
' assigned only by OK, so SortOrder reads Nothing until then.
Imports System.Windows
''' <summary>
''' Window to present the sorting rules
''' </summary>
Public Class winSortPerson

  Private m_SortOrder As String

  Public Property SortOrder() As String
    Get
      Return m_SortOrder
    End Get
    Set(value As String)
      Call OrderItems(value)
    End Set
  End Property

  Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
    DialogResult = False
  End Sub

  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
    Try
      Dim sortOrderList As New List(Of String)

      For i = 0 To lstSort.Items.Count - 1
        Dim item As ucSortSlat = lstSort.Items(i)
        If item.isChecked Then
          Dim itemString As New System.Text.StringBuilder
          itemString.Append(item.ItemName & " ")
          If item.IsAscending Then
            Call itemString.Append("ASC")
          Else
            Call itemString.Append("DESC")
          End If
          Call sortOrderList.Add(itemString.ToString)
        End If
      Next
      Me.m_SortOrder = String.Join(",", sortOrderList.ToArray)
      ' No checked slat gives an empty string, so the dialog result is False.
      Me.DialogResult = m_SortOrder.Length > 0
    Catch ex As Exception
      Call clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub OrderItems(SortOrder As String)
    Try
      Dim items() As String = SortOrder.Split(",")
      ' Each match goes to index 0, so walking backwards keeps order: for "A ASC,B DESC", B moves
      ' first, then A above it.
      For i = items.Count - 1 To 0 Step -1
        Dim thisItem = items(i).Split(" ")
        ' Brackets are stripped, so "[Title] DESC" matches slat Title.
        Dim fieldname = thisItem(0).Replace("[", "").Replace("]", "")
        Dim orderDir = "ASC"
        ' Without a direction the field sorts ascending; any word other than "ASC" means
        ' descending.
        If thisItem.Count = 2 Then orderDir = thisItem(1)

        For c = 0 To lstSort.Items.Count - 1
          Dim item As ucSortSlat = lstSort.Items(c)
          If item.ItemName = fieldname Then
            Call lstSort.Items.RemoveAt(c)
            item.isChecked = True
            item.IsAscending = orderDir = "ASC"
            Call lstSort.Items.Insert(0, item)
            ' The list was just changed, so the scan stops after the first match.
            Exit For
          End If
        Next
      Next
    Catch ex As Exception
      Call clsError.ShowError(ex)
    End Try
  End Sub

End Class
