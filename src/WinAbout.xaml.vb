Imports System.Windows
Imports DevComponents.WPF.Metro

''' <summary>
''' Help > About shows New(); MainWindow_Loaded shows New(True) while PageMain loads, and
''' PageMain_Loaded closes that one through mMainWin.mWinAbout.
''' </summary>
Public Class WinAbout
    Inherits MetroAppWindow

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Start-up mode: no frame and no OK button, since PageMain closes the window itself.
    ''' </summary>
    Public Sub New(ByVal StartUp As Boolean)
        InitializeComponent()
        If StartUp Then
            Me.WindowStyle = Windows.WindowStyle.None
            BtnOK.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub WinAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        TxtVersion.Text = If(classServer.LanguageChiness, "版本：", "Version: ") & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        If classServer.LanguageChiness Then
            Me.Title = "关于"
            TxtName.Text = "视频墙控制"
            BtnOK.Content = "确定"
        End If
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Me.Close()
    End Sub
End Class
