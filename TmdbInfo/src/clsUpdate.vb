' Checks whether a newer release of the program is listed in a remote version file. Each
' CheckUpdate overload reduces its input to a name and a major.minor.build string, then calls the
' two-argument version. That version loads the list into the shared dict through BuildDictionary
' and compares numbers in NewExists. It returns the listed version, or an empty string when there
' is no network, list, entry or newer release.
Imports System.Reflection

Public Class clsUpdate

    Private Shared dict As Dictionary(Of String, String)

    Const VersionFile As String = "http://updates.example/Versions.txt"

    Public Shared Function CheckUpdate(ProgName As String, CurrentVersion As String) As String
        Try
            If Not Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable Then Return String.Empty

            If Not BuildDictionary() Then Return String.Empty
            If Not dict.ContainsKey(ProgName) Then Return String.Empty

            ' Identical strings return empty at once; otherwise NewExists compares numbers, so
            ' '1.2.03' against '1.2.3' also returns empty.
            If dict(ProgName) = CurrentVersion Then Return String.Empty

            Dim NewData As String = dict(ProgName)
            If NewExists(ProgName, CurrentVersion) Then
                Return NewData
            Else
                Return String.Empty
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
            Return String.Empty
        End Try
    End Function

    Public Shared Function CheckUpdate(assembly As Assembly) As String
        Dim args() As String = assembly.FullName.Split(","c)
        Dim progName As String = args(0)
        Dim v() As String = args(1).Split("="c)(1).Split("."c)
        Dim currentVersion As String = String.Join(".", {v(0), v(1), v(2)})
        Return CheckUpdate(progName, currentVersion)
    End Function

    Public Shared Function CheckUpdate() As String
        Dim AppVersion As Version = My.Application.Info.Version
        Dim currentVersion As String = String.Format("{0}.{1}.{2}", AppVersion.Major, AppVersion.Minor, AppVersion.Build)
        Return CheckUpdate(My.Application.Info.ProductName, currentVersion)
    End Function


    Private Shared Function BuildDictionary() As Boolean
        Dim ret As Boolean = False
        Try
            ' The dictionary is rebuilt on each call and must be filled before NewExists reads it.
            dict = New Dictionary(Of String, String)
            Dim w As New Net.WebClient
            Dim stream As IO.Stream
            Try
                w.Headers.Add("User-Agent: Other")
                stream = w.OpenRead(VersionFile)
            Catch ex As Exception
                Return False
            End Try

            Dim sr As New IO.StreamReader(stream)

            While sr.Peek() >= 0
                ' Split() breaks on whitespace, so only lines with exactly two fields such as 'App
                ' 1.4.0' are kept; the result becomes True once any pair is stored.
                Dim arr() As String = sr.ReadLine().Split()
                If arr.Count = 2 Then
                    dict.Add(arr(0), arr(1))
                    ret = True
                End If
            End While
        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
        Return ret
    End Function

    Private Shared Function NewExists(ProgName As String, CurrentVersion As String) As Boolean
        Try
            Dim arr() As String = CurrentVersion.Split("."c)

            Dim newVersionParts() As String = dict(ProgName).Split("."c)

            ' Major, minor and build are compared in turn and the first difference decides: 1.2.9
            ' against 1.3.0 returns True at the minor step, and equal versions fall through to
            ' False.
            If CInt(arr(0)) > CInt(newVersionParts(0)) Then Return False
            If CInt(arr(0)) < CInt(newVersionParts(0)) Then Return True

            If CInt(arr(1)) > CInt(newVersionParts(1)) Then Return False
            If CInt(arr(1)) < CInt(newVersionParts(1)) Then Return True

            If CInt(arr(2)) > CInt(newVersionParts(2)) Then Return False
            If CInt(arr(2)) < CInt(newVersionParts(2)) Then Return True

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return False
    End Function


End Class
