' Loading sets the shared locked flag, and unlocking shows the login dialog, clearing that flag
' and closing only when the login succeeds.
Option Strict Off
Imports System.Windows
Imports DevComponents.WPF.Metro
Public Class WinLock
    Inherits MetroAppWindow


    Private Sub btnUnLock_Click(sender As Object, e As RoutedEventArgs) Handles btnUnLock.Click
        Dim Dlg As New WinLogin
        ' Cleared first so that an earlier login's success cannot unlock.
        CurGlobalConfigure.bLoginSuccess = False
        Dlg.ShowDialog()
        If CurGlobalConfigure.bLoginSuccess Then
            CurGlobalConfigure.bLocked = False
            Me.Close()
        End If
    End Sub

    Private Sub WinLock_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        CurGlobalConfigure.bLocked = True
    End Sub
End Class
