' Sends an input-card menu command when a menu button is clicked, taking the menu index from the
' button's Tag and targeting either every port or the chosen one.
Imports System.Windows
Imports System.Windows.Controls
Imports DevComponents.WPF.Metro
Imports ClassOdinMatrixs

Public Class frmInputAdjust
    Inherits MetroAppWindow


    Private Sub BtnMenu_Click(sender As Object, e As RoutedEventArgs) Handles BtnMenu.Click
        Dim Btn As Button = sender
        Dim MenuIndex As Integer = Btn.Tag
        If CheAll.IsChecked = True Then
            curExternal.SetInputCardMenuCmd(65535, MenuIndex)
        Else
            ' NumPort's value is reduced by one before sending, so port 1 is sent as 0.
            curExternal.SetInputCardMenuCmd(NumPort.Value - 1, MenuIndex)
        End If


    End Sub
End Class
