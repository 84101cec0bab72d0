Imports System.Windows
Imports DevComponents.WPF.Metro

''' <summary>
''' The set-up in two steps that reuse the pages: the Device page detects the cards, then the
''' Panel Structure page lays out the wall, and saves and downloads it when it unloads. Finish
''' clears ShowWizard, so the start no longer opens the wizard; closing the window another way
''' leaves it set.
''' </summary>
Public Class WindowWizard
    Inherits MetroAppWindow

    Dim mStep As Integer = 0

    Private Sub WindowWizard_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If classServer.LanguageChiness Then
            Me.Title = "向导"
            BtnBack.Content = "上一步"
            BtnNext.Content = "下一步"
            BtnFinish.Content = "完成"
        End If
        ShowStep()
    End Sub

    ''' <summary>
    ''' Step 0 is the Device page and step 1 the Panel Structure page. Leaving a page unloads it,
    ''' which is when the Panel Structure page saves.
    ''' </summary>
    Private Sub ShowStep()
        If mStep = 0 Then
            mFrame.Source = New Uri("Pages/PageDevice.xaml", UriKind.Relative)
            TxtStep.Text = If(classServer.LanguageChiness, "第1步：检测设备的输入卡和输出卡", "Step 1: detect the input and output cards")
        Else
            mFrame.Source = New Uri("Pages/PagePanelStructure.xaml", UriKind.Relative)
            TxtStep.Text = If(classServer.LanguageChiness, "第2步：设置屏组的行数和列数", "Step 2: set the rows and columns of the panel groups")
        End If
        BtnBack.IsEnabled = (mStep > 0)
        BtnNext.IsEnabled = (mStep < 1)
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As RoutedEventArgs) Handles BtnBack.Click
        mStep = 0
        ShowStep()
    End Sub

    Private Sub BtnNext_Click(sender As Object, e As RoutedEventArgs) Handles BtnNext.Click
        mStep = 1
        ShowStep()
    End Sub

    Private Sub BtnFinish_Click(sender As Object, e As RoutedEventArgs) Handles BtnFinish.Click
        CurGlobalConfigure.ShowWizard = False
        CurGlobalConfigure.SaveGlobal()
        Me.Close()
    End Sub
End Class
