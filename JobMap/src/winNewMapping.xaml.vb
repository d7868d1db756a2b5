' Lets the user pick a department and job, and a credit type and subtype, and reports OK or Cancel
' through DialogResult. Department and credit type come from fixed lists that are filled on
' Loaded. Any change to either one refills the combo that depends on it and selects that combo's
' first entry. When the window is built with four preset values, Loaded applies them after the
' lists are filled and locks department and job, so only the credit type and subtype can still
' change.
Imports System.Windows
Imports System.Windows.Controls

Public Class winNewMapping
    ''' <summary>
    ''' These hold the preset values from the four-argument constructor. An empty department means
    ''' there is no preset, and the combos keep their default first entries.
    ''' </summary>
    Private m_SelectedDepartment As String = String.Empty
    Private m_SelectedJob As String = String.Empty
    Private m_SelectedType As String = String.Empty
    Private m_SelectedSubType As String = String.Empty

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        m_SelectedDepartment = String.Empty
        m_SelectedJob = String.Empty
        m_SelectedType = String.Empty
        m_SelectedSubType = String.Empty
    End Sub

    ''' <summary>
    ''' The presets are only stored here. They are applied in Loaded, after the combos have items to
    ''' match against.
    ''' </summary>
    Public Sub New(Department As String, Job As String, Type As String, Subtype As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        m_SelectedDepartment = Department
        m_SelectedJob = Job
        m_SelectedType = Type
        m_SelectedSubType = Subtype
    End Sub

    Private Sub winNewMapping_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        InitializeCombos()

        ' Only the department decides whether presets apply. If the department is empty, any job,
        ' type or subtype passed in is ignored.
        If m_SelectedDepartment <> String.Empty Then
            ' When the text matches an item, it changes the selection, which refills the job list.
            ' That is why the job has to be set after the department, and the subtype after the
            ' credit type.
            cboDepartment.Text = m_SelectedDepartment
            cboJob.Text = m_SelectedJob
            cboCreditType.Text = m_SelectedType
            cboCreditSubtype.Text = m_SelectedSubType
            ' Department and job are fixed for an existing mapping. The credit type and subtype
            ' stay enabled so they can still be edited.
            cboJob.IsEditable = False
            cboJob.IsEnabled = False
            cboDepartment.IsEnabled = False
        End If

    End Sub

    Private Sub InitializeCombos()
        With cboDepartment.Items
            .Add("Directing")
            .Add("Writing")
            .Add("Production")
            .Add("Camera")
            .Add("Editing")
            .Add("Sound")
            .Add("Art")
            .Add("Costume & Make-Up")
            .Add("Crew")
            .Add("Visual Effects")
        End With

        With cboCreditType.Items
            .Add("Direction")
            .Add("Writing")
            .Add("Production")
            .Add("Cinematography")
            .Add("Film Editing")
            .Add("Music")
            .Add("Sound")
            .Add("Art")
        End With

        ' Selecting index 0 on department and on credit type fires their SelectionChanged
        ' handlers. Those handlers fill the job and subtype lists, so those lists already hold
        ' items when their own index is set.
        cboDepartment.SelectedIndex = 0
        cboJob.SelectedIndex = 0
        cboCreditType.SelectedIndex = 0
        cboCreditSubtype.SelectedIndex = 0
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Setting DialogResult closes the window and becomes the return value of ShowDialog.
        Me.DialogResult = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.DialogResult = True
    End Sub

    Private Sub cboDepartment_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboDepartment.SelectionChanged
        ' The old jobs are cleared first, so entries from the previous department never carry
        ' over.
        cboJob.Items.Clear()

        With cboJob.Items
            ' The match is on the newly selected department string. For example, "Sound" adds nine
            ' jobs, from "Main Title Theme Composer" to "Supervising Sound Editor".
            Select Case e.AddedItems(0)
                Case "Directing"
                    .Add("Director")
                Case "Writing"
                    .Add("Characters")
                    .Add("Idea")
                    .Add("Lyricist")
                    .Add("Novel")
                    .Add("Original Story")
                    .Add("Screenplay")
                    .Add("Story")
                    .Add("Theatre Play")
                    .Add("Writer")
                Case "Production"
                    .Add("Producer")
                    .Add("Executive Producer")
                    .Add("Production Supervisor")
                Case "Camera"
                    .Add("Director of Photography")
                Case "Editing"
                    .Add("Editor")
                Case "Sound"
                    .Add("Main Title Theme Composer")
                    .Add("Music")
                    .Add("Original Music Composer")
                    .Add("Production Sound Mixer")
                    .Add("Sound")
                    .Add("Sound Designer")
                    .Add("Sound Re-Recording Mixer")
                    .Add("Sound Recordist")
                    .Add("Supervising Sound Editor")
                Case "Art"
                    .Add("Production Design")
                    .Add("Art Direction")
                    .Add("Supervising Art Director")
                Case "Costume & Make-Up"
                    .Add("Costume Design")
                    .Add("Costume Supervisor")
                    .Add("Makeup & Hair")
                    .Add("Makeup Artist")
                    .Add("Makeup Designer")
                    .Add("Makeup Effects Designer")
                    .Add("Makeup Supervisor")
                    .Add("Special Effects Makeup Artist")
                Case "Crew"
                    .Add("Makeup Effects")
                    .Add("Special Effects")
                    .Add("Special Effects Technician")
                Case "Visual Effects"
                    .Add("Matte Painter")
                    .Add("Special Effects Supervisor")
                    .Add("Visual Effects")
                    .Add("Visual Effects Supervisor")
                Case "Writing"
                    .Add("Characters")
                    .Add("Idea")
                    .Add("Lyricist")
                    .Add("Novel")
                    .Add("Original Story")
                    .Add("Screenplay")
                    .Add("Story")
                    .Add("Theatre Play")
            End Select

        End With
        ' This selects the first job in the new list, for example "Director" for Directing. When a
        ' preset is applied, Loaded sets the job text afterwards, which overrides this choice.
        cboJob.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' This follows the same clear-refill-select pattern as the department handler, but the lists
    ''' are grouped differently. For example, credit type "Art" includes costume and make-up
    ''' subtypes, which on the job side belong to their own department.
    ''' </summary>
    Private Sub cboCreditType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCreditType.SelectionChanged
        cboCreditSubtype.Items.Clear()
        With cboCreditSubtype.Items
            ' For example, choosing "Music" fills three subtypes and selects "Composer".
            Select Case e.AddedItems(0)
                Case "Direction"
                    .Add("Director")
                Case "Writing"
                    .Add("Original Material By")
                    .Add("Screenwriter")
                    .Add("Writer")
                    .Add("Original Characters By")
                    .Add("Created By")
                    .Add("Story By")
                    .Add("Developed By")
                Case "Production"
                    .Add("Producer")
                    .Add("Executive Producer")
                Case "Cinematography"
                    .Add("Director of Photography")
                    .Add("Cinematographer")
                Case "Film Editing"
                    .Add("Film Editor")
                Case "Music"
                    .Add("Composer")
                    .Add("Song Writer")
                    .Add("Theme By")
                Case "Sound"
                    .Add("Sound")
                    .Add("Sound Designer")
                    .Add("Supervising Sound Editor")
                    .Add("Sound Editor")
                    .Add("Sound Re-Recording Mixer")
                    .Add("Production Sound Mixer")
                Case "Art"
                    .Add("Production Designer")
                    .Add("Art Director")
                    .Add("Costume Designer")
                    .Add("Make-up Artist")
                    .Add("Visual Effects")
                    .Add("Make-up Effects")
                    .Add("Creature Design")
            End Select

        End With
        cboCreditSubtype.SelectedIndex = 0
    End Sub
End Class
