Imports System.Windows
Imports DevComponents.WPF.Metro

''' <summary>
''' A prompt: the caller sets Title, Message, optionally Text, Left and Top, then ShowDialog,
''' and reads Text. OK gives the typed text; Cancel, Esc or the close box give "", which every
''' caller takes as no change.
''' </summary>
Public Class WinInput
    Inherits MetroAppWindow

    Dim mText As String = ""
    Dim mOK As Boolean = False

    Public Sub New()
        InitializeComponent()
        If classServer.LanguageChiness Then
            Me.Title = "输入"
            BtnOK.Content = "确定"
            BtnCancel.Content = "取消"
        End If
    End Sub

    Public Property Message As String
        Get
            Return TxtMessage.Text
        End Get
        Set(ByVal value As String)
            TxtMessage.Text = value
        End Set
    End Property

    Public Property Text As String
        Get
            Return mText
        End Get
        Set(ByVal value As String)
            mText = value
            TxtInput.Text = value
        End Set
    End Property

    Private Sub WinInput_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        TxtInput.Focus()
        TxtInput.SelectAll()
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        mOK = True
        mText = TxtInput.Text
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancel needs no handler: IsCancel closes the modal window, and this clears the text.
    ''' </summary>
    Private Sub WinInput_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not mOK Then mText = ""
    End Sub
End Class
