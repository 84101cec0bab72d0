Imports System.Windows
Imports DevComponents.WPF.Metro

''' <summary>
''' Tools > Version keeps one instance in mVersionWin and calls Show on every click, so closing
''' only hides the window; a closed window could not be shown again.
''' </summary>
Public Class WinVersion
    Inherits MetroAppWindow

    Private Sub WinVersion_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        TxtVersion.Text = If(classServer.LanguageChiness, "软件版本：", "Software version: ") & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        If classServer.LanguageChiness Then
            Me.Title = "版本"
            BtnOK.Content = "确定"
        End If
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Me.Hide()
    End Sub

    Private Sub WinVersion_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Hide()
    End Sub
End Class
