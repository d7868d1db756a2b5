' Holds user options in shared fields and persists them in a per-user registry key. The key is
' opened, or created if absent, by a shared field initializer when the class is first used. Load
' and Save then read and write all thirteen options through that key. Booleans are stored as the
' strings True and False and parsed back with CBool. The delay, search mode and search type are
' stored as DWORD values. Until Load runs, each field holds its type's default value.
Imports Microsoft.Win32
Public Class clsSettings

    Public Shared AllowAdultImages As Boolean
    Public Shared AllowAdultTitles As Boolean
    Public Shared AllowUncredited As Boolean
    Public Shared FlagPictures As Boolean
    Public Shared HideLetterboxd As Boolean
    Public Shared LetterboxdDelay As Integer
    Public Shared PreScreen As Boolean
    Public Shared ProfilerFirst As Boolean
    Public Shared SearchType As Integer
    ''' <summary>
    ''' Persisted as the enum's integer value and converted back from the integer read in Load.
    ''' </summary>
    Public Shared SearchMode As clsSelection.eSelector
    Public Shared UseGuestDivider As Boolean
    Public Shared SetOnTop As Boolean
    Public Shared UseDialog As Boolean

    Private Const cAllowAdultTitles As String = "AllowAdultTitles"
    Private Const cAllowAdultImages As String = "AllowAdultImages"
    Private Const cAllowUncredited As String = "AllowUncredited"
    Private Const cPrescreen As String = "Prescreen"
    Private Const cGuestDivider As String = "GuestDivider"
    Private Const cLetterboxdDelay As String = "LetterboxdDelay"
    Private Const cProfilerFirst As String = "ProfilerFirst"
    Private Const cHideLetterboxd As String = "HideLetterboxd"
    Private Const cFlagPictures As String = "FlagPictures"
    Private Const cSetOnTop As String = "SetOnTop"
    Private Const cUseDialog As String = "UseDialog"

    Private Const cSearchType As String = "SearchType"
    Private Const cSearchMode As String = "SearchMode"

    ''' <summary>
    ''' CreateSubKey opens the key if it exists or creates it, so Load works on first run and Save
    ''' has a writable key.
    ''' </summary>
    Private Shared regKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Solnovia Ixvaza\TmdbInfo")

    Public Shared Sub Load()

        Try

            With regKey
                ' A missing value falls back to "False", which CBool turns into False. A stored
                ' string that CBool cannot parse throws, so this field and the fields after it in
                ' the block keep their earlier values.
                AllowAdultImages = CBool(.GetValue(cAllowAdultImages, "False"))
                AllowAdultTitles = CBool(.GetValue(cAllowAdultTitles, "False"))
                AllowUncredited = CBool(.GetValue(cAllowUncredited, "False"))
                FlagPictures = CBool(.GetValue(cFlagPictures, "False"))
                HideLetterboxd = CBool(.GetValue(cHideLetterboxd, "False"))
                ' 3000 is used when no delay has been saved yet.
                LetterboxdDelay = CInt(.GetValue(cLetterboxdDelay, 3000))
                PreScreen = CBool(.GetValue(cPrescreen, "False"))
                ProfilerFirst = CBool(.GetValue(cProfilerFirst, "False"))
                ' Contains is the search mode used until one has been saved.
                SearchMode = CInt(.GetValue(cSearchMode, clsSelection.eSelector.Contains))
                SearchType = CInt(.GetValue(cSearchType, 0))
                UseGuestDivider = CBool(.GetValue(cGuestDivider, "False"))
                SetOnTop = CBool(.GetValue(cSetOnTop, "False"))
                UseDialog = CBool(.GetValue(cUseDialog, "False"))
            End With

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Public Shared Sub Save()
        Try

            With regKey
                .SetValue(cAllowUncredited, AllowUncredited.ToString(), RegistryValueKind.String)
                .SetValue(cFlagPictures, FlagPictures.ToString(), RegistryValueKind.String)
                .SetValue(cGuestDivider, UseGuestDivider.ToString(), RegistryValueKind.String)
                .SetValue(cHideLetterboxd, HideLetterboxd.ToString(), RegistryValueKind.String)
                .SetValue(cAllowAdultImages, AllowAdultImages.ToString(), RegistryValueKind.String)
                ' Numeric settings are written as DWORD so that Load's CInt reads back the same
                ' integer.
                .SetValue(cLetterboxdDelay, LetterboxdDelay, RegistryValueKind.DWord)
                .SetValue(cProfilerFirst, ProfilerFirst.ToString(), RegistryValueKind.String)
                .SetValue(cPrescreen, PreScreen.ToString(), RegistryValueKind.String)
                .SetValue(cSearchMode, SearchMode, RegistryValueKind.DWord)
                .SetValue(cSearchType, SearchType, RegistryValueKind.DWord)
                .SetValue(cAllowAdultTitles, AllowAdultTitles.ToString(), RegistryValueKind.String)
                .SetValue(cSetOnTop, SetOnTop.ToString(), RegistryValueKind.String)
                .SetValue(cUseDialog, UseDialog.ToString(), RegistryValueKind.String)
                ' The version object is stored as its string form. Load never reads this value or
                ' the path below.
                .SetValue("InstallVersion", My.Application.Info.Version, RegistryValueKind.String)
                .SetValue("InstalledPath", My.Application.Info.DirectoryPath, RegistryValueKind.String)
            End With

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
