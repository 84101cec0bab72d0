Imports System.Windows
Imports DevComponents.WPF.Metro

''' <summary>
''' The please-wait window of PageMain (waitWindow): shown when a decoder scene starts to load
''' and closed by PageMain when the loading ends.
''' </summary>
Public Class WinWaite
    Inherits MetroAppWindow

    Public Sub New()
        InitializeComponent()
        If classServer.LanguageChiness Then
            Me.Title = "请稍候"
            TxtMessage.Text = "正在加载解码器预案，请稍候..."
        End If
    End Sub
End Class
