' Displays one availability category as a label beside a coloured box of provider names. The
' category is fixed in the constructor but is only turned into a colour and label when the control
' loads. SetProviders writes the text directly, so it can be called before the control is shown.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ucWatchType
    Public Enum eWatchType
        None
        Ads
        [Sub]
        Buy
        Free
    End Enum

    Private m_Type As eWatchType

    Public Sub New(ByVal Type As eWatchType)
        InitializeComponent()
        m_Type = Type
    End Sub

    Private Sub ucWatchType_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try

            ' None, and any value not listed, falls to Case Else with its own colour and the label
            ' "None".
            Select Case m_Type
                Case eWatchType.Ads
                    txtProviders.Background = New BrushConverter().ConvertFrom("#FAE2E5")
                    txtType.Text = "With ads"
                Case eWatchType.Sub
                    txtProviders.Background = New BrushConverter().ConvertFrom("#FAE8C7")
                    txtType.Text = "With subscription"
                Case eWatchType.Buy
                    txtProviders.Background = New BrushConverter().ConvertFrom("#E2F4FA")
                    txtType.Text = "To buy"
                Case eWatchType.Free
                    txtProviders.Background = New BrushConverter().ConvertFrom("#D4FAD4")
                    txtType.Text = "Free to watch"
                Case Else
                    txtProviders.Background = New BrushConverter().ConvertFrom("#FCBCBC")
                    txtType.Text = "None"
            End Select

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Sub SetProviders(ByVal Providers As String)
        txtProviders.Text = Providers
    End Sub
End Class
