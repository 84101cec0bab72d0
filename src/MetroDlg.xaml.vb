Imports System.Windows
Imports DevComponents.WPF.Metro

Public Class MetroDlg

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' OK sets DialogResult to True, so ShowDialog returns True. Cancel closes without it, so
    ''' ShowDialog returns False.
    ''' </summary>
    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        DialogResult = True
        Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub
End Class
