' Binds the user grid to CurUsers.UserList when the page loads, and calls CurUsers.SaveUsers when
' the page unloads, so the list held at that moment is saved.
Imports System.Windows
Imports DevComponents.WPF.Metro

Class PageUser

    Dim UserBing As New Data.Binding

    Private Sub PageUser_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded


        UserBing.Source = CurUsers
        UserBing.Path = New PropertyPath("UserList")
        AdvUser.DataContext = CurUsers
        AdvUser.SetBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, UserBing)

    End Sub


    Private Sub PageUser_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        CurUsers.SaveUsers()

    End Sub

End Class
