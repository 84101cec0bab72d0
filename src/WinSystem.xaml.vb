Imports System.IO
Imports System.Windows
Imports DevComponents.WPF.Metro

''' <summary>
''' System > System Settings: the ConfigureGlobal values the pages read when they load, saved
''' with SaveGlobal, and the language, which is saved to AsServer.ini and used after a restart.
''' </summary>
Public Class WinSystem
    Inherits MetroAppWindow

    Private Sub WinSystem_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If classServer.LanguageChiness Then
            Me.Title = "系统设置"
            LabEnlarge.Text = "放大倍数（-1为自动）"
            LabOpacity.Text = "窗口透明度（%）"
            CheSnap.Content = "窗口吸附网格"
            CheWizard.Content = "启动时显示向导"
            LabLanguage.Text = "语言（重启后生效）"
            BtnOK.Content = "确定"
            BtnCancel.Content = "取消"
        End If
        NumEnlarge.Value = CurGlobalConfigure.EnlargeTimes
        NumOpacity.Value = CurGlobalConfigure.WinOpacity
        CheSnap.IsChecked = CurGlobalConfigure.SnopToGrid
        CheWizard.IsChecked = CurGlobalConfigure.ShowWizard
        RadioChinese.IsChecked = classServer.LanguageChiness
        RadioEnglish.IsChecked = Not classServer.LanguageChiness
    End Sub

    ''' <summary>
    ''' classServer is changed in memory too, because MainWindow_Closed writes it to AsServer.ini
    ''' again when the program ends.
    ''' </summary>
    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        CurGlobalConfigure.EnlargeTimes = CInt(NumEnlarge.Value)
        CurGlobalConfigure.WinOpacity = CInt(NumOpacity.Value)
        CurGlobalConfigure.SnopToGrid = (CheSnap.IsChecked = True)
        CurGlobalConfigure.ShowWizard = (CheWizard.IsChecked = True)
        CurGlobalConfigure.SaveGlobal()
        If classServer.LanguageChiness <> (RadioChinese.IsChecked = True) Then
            classServer.LanguageChiness = (RadioChinese.IsChecked = True)
            Dim aBinary As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            Dim aStream As FileStream
            Try
                aStream = New FileStream(AsServerFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                aBinary.Serialize(aStream, classServer)
                aStream.Close()
            Catch ex As Exception
                If (aStream IsNot Nothing) Then aStream.Close()
            End Try
            ShowMetroDlg(Me.FindResource("Remind").ToString, Me.FindResource("WinMain_PleaseRestart").ToString, Me.FindResource("OK").ToString, Nothing)
        End If
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub
End Class
