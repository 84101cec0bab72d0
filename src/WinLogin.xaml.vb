Imports DevComponents.WPF.Metro

''' <summary>
''' Name and password for CurUsers.Login. Used at the start, by Switch User and to unlock WinLock:
''' a login sets CurGlobalConfigure.bLoginSuccess and closes; Cancel closes and leaves it as it was.
''' </summary>
Public Class WinLogin
    Inherits MetroAppWindow

    Private Sub WinLogin_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not classServer.LanguageChiness Then
            Title = "Login"
            labUserName.Content = "User"
            labPassword.Content = "Password"
            btnOK.Content = "OK"
            btnCancel.Content = "Cancel"
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        If CurUsers.Login(txtUserName.Text, txtPassword.Password) Then
            CurGlobalConfigure.bLoginSuccess = True
            Me.Close()
        Else
            ' A refusal keeps the window open for another try.
            If classServer.LanguageChiness Then
                ShowMetroDlg("错误", "用户名或密码错误", "确定")
            Else
                ShowMetroDlg("Error", "Wrong user name or password", "OK")
            End If
            txtPassword.Clear()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
