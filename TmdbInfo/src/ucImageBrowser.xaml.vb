' Shows one image at a time from a list of relative paths, building each full-size image URL on
' image.tmdb.org. LoadList resets to the first entry and either shows it or shows "No images".
' LoadImage displays the entry at a given index and chooses which arrow of each pair is visible,
' green for active and grey for inactive. The green arrows' mouse handlers step m_Index and call
' LoadImage, so the index stays in range only because an arrow is green when a neighbouring image
' exists. A context-menu command renders the shown image into a bitmap and puts it on the
' clipboard.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class ucImageBrowser
    ''' <summary>
    ''' Holds the list instance passed to LoadList, not a copy, so later changes to that list by the
    ''' caller change what the arrows step through.
    ''' </summary>
    Private m_List As List(Of String)
    ''' <summary>
    ''' Zero-based position of the shown image, meaningful only while the list has entries.
    ''' </summary>
    Private m_Index As Integer

    Public Sub LoadList(ByVal URLlist As List(Of String))
        Try
            'Do we have anything in the list ?

            m_List = URLlist
            m_Index = 0 'Go back to the start
            ' With an empty list LoadImage is never called, so index 0 is never read from it.
            If m_List.Count > 0 Then
                LoadImage(m_Index)
            Else
                txtInfo.Text = "No images"
                imgPicture.Source = Nothing
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub LoadImage(ByVal Index As Integer)
        'Expecting m_Index to be correctly set 
        Try
            Dim sPath As String = m_List(Index)
            Dim s As String
            Dim img As ImageSource = Nothing

            s = $"https://image.tmdb.org/t/p/original/{sPath}"
            ' Both arrows are set grey before the load, so if building the Uri or bitmap throws,
            ' neither arrow stays active.
            LeftGreen.Visibility = Visibility.Collapsed
            LeftGrey.Visibility = Visibility.Visible
            RightGreen.Visibility = Visibility.Collapsed
            RightGrey.Visibility = Visibility.Visible
            img = New BitmapImage(New Uri(s))
            imgPicture.Source = img
            ' Index is zero-based, so index 2 in a list of 5 shows "Image 3 of 5".
            txtInfo.Text = $"Image {Index + 1} of {m_List.Count}"

            ' Checked first because in a one-item list index 0 is also the last index, and both
            ' arrows must stay grey.
            If m_List.Count = 1 Then
                LeftGreen.Visibility = Visibility.Collapsed
                LeftGrey.Visibility = Visibility.Visible
                RightGreen.Visibility = Visibility.Collapsed
                RightGrey.Visibility = Visibility.Visible
            ElseIf Index = 0 Then
                LeftGreen.Visibility = Visibility.Collapsed
                LeftGrey.Visibility = Visibility.Visible
                RightGreen.Visibility = Visibility.Visible
                RightGrey.Visibility = Visibility.Collapsed
            ElseIf Index = m_List.Count - 1 Then
                LeftGreen.Visibility = Visibility.Visible
                LeftGrey.Visibility = Visibility.Collapsed
                RightGreen.Visibility = Visibility.Collapsed
                RightGrey.Visibility = Visibility.Visible
            Else
                LeftGreen.Visibility = Visibility.Visible
                LeftGrey.Visibility = Visibility.Collapsed
                RightGreen.Visibility = Visibility.Visible
                RightGrey.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub LeftGreen_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles LeftGreen.MouseDown
        ' Reached only while the left arrow is green, that is when the index is above 0, so the
        ' decrement stays at 0 or more.
        m_Index -= 1
        LoadImage(m_Index)
    End Sub

    Private Sub RightGreen_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles RightGreen.MouseDown
        m_Index += 1
        LoadImage(m_Index)
    End Sub

    Private Sub cmnuCopy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuCopy.Click
        Try
            ' Uses the control's rendered size, so the copy matches what is on screen rather than
            ' the source image's pixel size.
            Dim width As Double = Me.imgPicture.ActualWidth
            Dim height As Double = Me.imgPicture.ActualHeight
            ' At 96 DPI one device-independent unit maps to one pixel, so width and height double
            ' as the pixel size.
            Dim copy As RenderTargetBitmap = New RenderTargetBitmap(CInt(width), CInt(height), 96, 96, PixelFormats.[Default])
            Dim drawingvisual As DrawingVisual = New DrawingVisual()

            Using drawingcontext As DrawingContext = drawingvisual.RenderOpen()
                ' A VisualBrush paints the control as currently drawn, including any scaling.
                Dim visualbrush As VisualBrush = New VisualBrush(imgPicture)
                drawingcontext.DrawRectangle(visualbrush, Nothing, New System.Windows.Rect(New System.Windows.Point(0, 0), New System.Windows.Size(width, height)))
            End Using

            copy.Render(drawingvisual)
            System.Windows.Clipboard.SetImage(copy)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
