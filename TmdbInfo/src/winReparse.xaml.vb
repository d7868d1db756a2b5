' Shows a dialog listing the ways one row's full name can be split into first, middle and last
' parts, and records the chosen split with clsParser. The constructor only keeps the table and row
' ID. Parsing waits for the Loaded event, where Reparse looks up the row, builds the splits with
' CreateAlternatives and fills the bound ColoredItems list. Picking an entry stores it and enables
' OK. OK then passes the original full name and the chosen parts to clsParser.SetIrregular and
' closes the dialog with DialogResult True.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

Public Class winReparse

    ''' <summary>
    ''' Cleared and refilled in place by Reparse rather than replaced, because the property raises
    ''' no change notification of its own.
    ''' </summary>
    Public Property ColoredItems As New ObservableCollection(Of ColoredName)
    Private m_Table As DataTable
    Private m_RowID As Integer
    ''' <summary>
    ''' Set only from a list selection, and OK is enabled only then, so btnOK_Click reads it without
    ''' a null check.
    ''' </summary>
    Private m_SelectedItem As ColoredName
    ''' <summary>
    ''' Kept so that OK registers the chosen split against the row's unmodified name text.
    ''' </summary>
    Private m_FullName As String
    ''' <summary>
    ''' Parsing alternatives
    ''' </summary>
    Public ReadOnly Property SelectedItem As ColoredName
        Get
            Return Me.m_SelectedItem
        End Get
    End Property
    ''' <summary>
    ''' Create Window
    ''' </summary>
    ''' <param name="Table"></param>
    ''' <param name="RowID"></param>
    Public Sub New(ByVal Table As DataTable, ByVal RowID As Integer)
        InitializeComponent()

        Me.m_Table = Table
        Me.m_RowID = RowID
    End Sub
    ''' <summary>
    ''' Do reparsing
    ''' </summary>
    Private Sub Reparse()
        Try
            ' Filter expression on the RowID column; only the first match is used, and no match
            ' leaves the list empty.
            Dim Rows As DataRow() = Me.m_Table.Select("RowID=" & Me.m_RowID)

            If Rows.Length = 0 Then Exit Sub
            Dim R As DataRow = Rows(0)
            Me.m_FullName = R("Name").ToString()

            Dim l As List(Of clsParser.sParsedName) = CreateAlternatives(Me.m_FullName)

            Me.ColoredItems.Clear()
            For Each Item In l
                Dim x As ColoredName = New ColoredName
                x.FirstName = Item.FirstName
                x.MiddleName = Item.MiddleName
                x.LastName = Item.LastName
                Me.ColoredItems.Add(x)
            Next
            ' Set after the list is filled, and only when a row was found.
            Me.DataContext = Me
        Catch exp As Exception
            clsError.ShowError(exp)
        End Try
    End Sub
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
        With (Me.SelectedItem)
            clsParser.SetIrregular(Me.m_FullName, .FirstName, .MiddleName, .LastName)
        End With
        Me.DialogResult = True
    End Sub
    ''' <summary>
    ''' Do reparse
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub winReparse_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Reparse()
    End Sub
    ''' <summary>
    ''' Create parsing alternatives for full name (from left)
    ''' </summary>
    ''' <param name="FullName"></param>
    ''' <returns></returns>
    Private Function CreateAlternatives(ByVal FullName As String) As List(Of clsParser.sParsedName)
        Try
            Dim l As New List(Of clsParser.sParsedName)

            Dim arr() As String = FullName.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim cnt As Integer = arr.Length
            ' The first entry keeps the whole unsplit name as the first name, with empty middle
            ' and last parts.
            l.Add(New clsParser.sParsedName With {.FirstName = FullName, .MiddleName = "", .LastName = ""})
            ' Each pair i<j gives words 0..i as the first name, i+1..j-1 as the middle and j
            ' onward as the last name, so the last part always has at least one word; "A B C"
            ' yields (A, " ", "B C"), (A, " B ", C) and ("A B", " ", C).
            For i As Integer = 0 To (cnt - 2)
                For j As Integer = i + 1 To (cnt - 1)
                    Dim FirstName As String = String.Join(" ", arr.Take(i + 1))
                    Dim MiddleName As String = String.Join(" ", arr.Skip(i + 1).Take(j - i - 1))
                    Dim LastName As String = String.Join(" ", arr.Skip(j))
                    ' The middle part carries the separating spaces, so joining the three parts
                    ' directly gives the words separated by single spaces.
                    If MiddleName <> String.Empty Then
                        MiddleName = String.Format(" {0} ", MiddleName)
                    Else
                        MiddleName = " "
                    End If
                    If Not String.IsNullOrWhiteSpace(LastName) Then
                        l.Add(New clsParser.sParsedName With {.FirstName = FirstName.Trim() _
                                                                , .MiddleName = MiddleName _
                                                                , .LastName = LastName.Trim()})
                    End If
                Next
            Next

            ' Drops repeated first|middle|last triples and keeps the first of each in the order
            ' they were generated.
            Return l.GroupBy(Function(x) String.Format("{0}|{1}|{2}", x.FirstName, x.MiddleName, x.LastName)).Select(Function(g) g.First()).ToList()
        Catch exp As Exception
            clsError.ShowError(exp)
        End Try
        ' Reached only after an error has been shown.
        Return Nothing
    End Function

    Private Sub lstParsing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstParsing.SelectionChanged
        Try
            If Me.lstParsing.SelectedIndex >= 0 Then
                Me.m_SelectedItem = CType(Me.lstParsing.SelectedItem, ColoredName)
                Me.btnOK.IsEnabled = True
            Else
                Me.btnOK.IsEnabled = False
            End If
        Catch exp As Exception
            clsError.ShowError(exp)
        End Try
    End Sub
End Class

Public Class ColoredName
    Public Property FirstName As String
    Public Property MiddleName As String
    Public Property LastName As String
End Class
