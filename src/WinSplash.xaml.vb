Imports System.Windows
Imports DevComponents.WPF.Metro

''' <summary>
''' Shown by Application_Startup while InitGlobalClass loads the settings, and closed before
''' the login.
''' </summary>
Public Class WinSplash
    Inherits MetroAppWindow

    Public Sub New()
        InitializeComponent()
        If classServer.LanguageChiness Then
            TxtName.Text = "视频墙控制"
            TxtLoading.Text = "正在加载..."
        End If
    End Sub
End Class
