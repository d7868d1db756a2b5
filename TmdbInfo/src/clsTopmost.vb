' Keeps a list of registered windows so that only the most recently registered one is made
' topmost, and restores a parent when its child closes. Each window's Tag is read as its parent
' window. Closing a window puts that parent back on top and closes every registered window whose
' Tag is the closing one.
Imports System.Windows
Imports System.ComponentModel

Public Class clsTopmost

    Private Shared lstWin As New List(Of Window)

    Public Shared Sub SetMeOntop(win As Window)
        Try

            ' The previous last window gives up topmost so the new one is not competing with it.
            If lstWin.Count > 0 Then
                lstWin(lstWin.Count - 1).Topmost = False
            End If

            If Not lstWin.Contains(win) Then
                lstWin.Add(win)
            End If

            ' When SetOnTop is off, registering only tracks the window and does not raise it.
            win.Topmost = clsSettings.SetOnTop

            AddHandler win.Closing, AddressOf winClosing

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Shared Sub winClosing(sender As Object, e As CancelEventArgs)
        Try
            Dim win As Window = CType(sender, Window)

            If lstWin.Contains(win) Then

                RemoveHandler win.Closing, AddressOf winClosing
                lstWin.Remove(win)

                If lstWin.Count > 0 Then

                    Dim ParentWindow As Window = CType(win.Tag, Window)

                    If Not ParentWindow Is Nothing Then
                        ParentWindow.Topmost = clsSettings.SetOnTop
                        AddHandler ParentWindow.Closing, AddressOf winClosing
                    End If

                End If

                CheckChildWindows(win)

            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Shared Sub CheckChildWindows(win As Window)
        Try

            ' Walks backwards because each Close fires winClosing, which removes that child from
            ' lstWin during the loop.
            For idx As Integer = lstWin.Count - 1 To 0 Step -1

                Dim w As Window = lstWin(idx)

                If w.Tag Is win Then
                    w.Close()
                End If

            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
