' Holds program-wide state shared by windows and search classes: the TMDb client, common names,
' the abort flag, the job map path and table, and birth-year data. ReadMapData reads the mapping
' file that JobMap writes, and CastCrewCheckRunning checks the registry and the process list.
Imports TMDbLib.Client
Imports BirthYear

Imports TMDbLib.Objects.Movies
Imports TMDbLib.Objects.Search

Module modCommon
    Public g_Client As TMDbClient
    Public g_CommonNames As New CommonNames2.ucCommonNames
    ''' <summary>
    ''' Set by Escape in the main window and cleared when a search starts; long loops poll it to
    ''' stop early.
    ''' </summary>
    Public g_Abort As Boolean
    Public g_MapDataFile As String = String.Empty
    Public g_MapDataTable As DataTable

    ''' <summary>
    ''' Reads the job map. JobMap saves an empty map as [], which reads back without columns, so
    ''' they are created again.
    ''' </summary>
    Public Function ReadMapData() As DataTable
        ' g_MapDataFile must already be set, as InitialData does on load; a missing or unreadable
        ' file throws to the caller.
        Dim Table As DataTable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(IO.File.ReadAllText(g_MapDataFile))
        If Table.Columns.Count = 0 Then Table.Columns.AddRange({New DataColumn("Department"), New DataColumn("Job"), New DataColumn("CreditType"), New DataColumn("CreditSubType")})
        Return Table
    End Function

    Public Sub Bugger(ByVal Data As String)

    End Sub
    Public g_ByData As ByData

    Public g_SelectedCountries As SortedList(Of String, String)

    Public Function CastCrewCheckRunning() As Boolean
        Dim Ret As Boolean = False
        Try
            Using rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Example Developer\CastCrewCheck")
                If Not rk Is Nothing Then
                    Dim s As String = rk.GetValue("InstallVersion", "0.0.0.0")
                    Dim v As Version = New Version(s)


                    If v >= New Version("3.1.1") Then
                        Dim ps = Process.GetProcessesByName("CastCrewCheck")

                        If ps.Count > 0 Then
                            Ret = True
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
        Return Ret
    End Function
End Module
