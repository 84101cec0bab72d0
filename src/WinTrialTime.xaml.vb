Imports System.Windows
Imports DevComponents.WPF.Metro

''' <summary>
''' Tools > Open Trial Time (factory login only). Sends the trial period to the controller with
''' the 60 0E 01 command; the controller runs its own check, this window grants nothing. One
''' instance is kept in mTrialTime and shown again on every click, so closing only hides it.
''' </summary>
Public Class WinTrialTime
    Inherits MetroAppWindow

    Private Sub WinTrialTime_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If classServer.LanguageChiness Then
            Me.Title = "试用时间"
            LabDays.Text = "天数"
            LabHours.Text = "小时"
            BtnSet.Content = "设置"
            BtnClose.Content = "关闭"
        End If
    End Sub

    ''' <summary>
    ''' On success the trial is recorded in HasSetTrialTime and saved, as menuTrialClose_Click
    ''' does for the close, and the remaining time is asked for so the status bar shows it.
    ''' </summary>
    Private Sub BtnSet_Click(sender As Object, e As RoutedEventArgs) Handles BtnSet.Click
        Dim aSeconds As Integer = CInt(NumDays.Value) * 86400 + CInt(NumHours.Value) * 3600
        If curExternal.SetTrialTime(aSeconds) Then
            curExternal.HasSetTrialTime = True
            curExternal.SaveExternal()
            If mMainWin IsNot Nothing Then mMainWin.GetTrialTimeLeast()
            If classServer.LanguageChiness Then
                ShowMetroDlg("提示", "试用时间已设置", "确定", Nothing)
            Else
                ShowMetroDlg("Notice", "The trial time is set", "OK", Nothing)
            End If
        Else
            If classServer.LanguageChiness Then
                ShowMetroDlg("出错", "试用时间设置失败", "确定", Nothing)
            Else
                ShowMetroDlg("Error", "The trial time could not be set", "OK", Nothing)
            End If
        End If
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs) Handles BtnClose.Click
        Me.Hide()
    End Sub

    Private Sub WinTrialTime_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Hide()
    End Sub
End Class
