' Stand-in for the DevComponents WPF control library, written for this project.

''' <summary>
''' A small modal message window with an OK and an optional Cancel button.
''' Content is the message; it is shown above the buttons rather than replacing them.
''' </summary>
Public Class MetroDialogWindow
    Inherits Window

    Private ReadOnly mMessage As New ContentControl
    Private ReadOnly mOkButton As New Button
    Private ReadOnly mCancelButton As New Button
    Private mContent As Object
    Private mOk As Boolean

    Public Sub New()
        SizeToContent = SizeToContent.WidthAndHeight
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        MinWidth = 300
        MinHeight = 140

        mOkButton.Content = "OK"
        mOkButton.IsDefault = True
        mOkButton.MinWidth = 80
        mOkButton.Margin = New Thickness(4)
        AddHandler mOkButton.Click, AddressOf OkButton_Click

        mCancelButton.Content = "Cancel"
        mCancelButton.IsCancel = True
        mCancelButton.MinWidth = 80
        mCancelButton.Margin = New Thickness(4)
        AddHandler mCancelButton.Click, AddressOf CancelButton_Click

        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(8)}
        buttons.Children.Add(mOkButton)
        buttons.Children.Add(mCancelButton)

        mMessage.Margin = New Thickness(16)
        mMessage.VerticalAlignment = VerticalAlignment.Center

        Dim layout As New DockPanel
        DockPanel.SetDock(buttons, Dock.Bottom)
        layout.Children.Add(buttons)
        layout.Children.Add(mMessage)
        MyBase.Content = layout
    End Sub

    ''' <summary>The message. A String is shown as wrapped text.</summary>
    Public Shadows Property Content As Object
        Get
            Return mContent
        End Get
        Set(value As Object)
            mContent = value
            If TypeOf value Is String Then
                mMessage.Content = New TextBlock With {.Text = CStr(value), .TextWrapping = TextWrapping.Wrap, .MaxWidth = 480}
            Else
                mMessage.Content = value
            End If
        End Set
    End Property

    Public Property OkButtonContent As Object
        Get
            Return mOkButton.Content
        End Get
        Set(value As Object)
            mOkButton.Content = value
        End Set
    End Property

    Public Property CancelButtonContent As Object
        Get
            Return mCancelButton.Content
        End Get
        Set(value As Object)
            mCancelButton.Content = value
        End Set
    End Property

    Public Property HasCancelButton As Boolean
        Get
            Return mCancelButton.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            mCancelButton.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        End Set
    End Property

    ''' <summary>True once the OK button has closed the window.</summary>
    Public ReadOnly Property Ok As Boolean
        Get
            Return mOk
        End Get
    End Property

    ''' <summary>Shows the window modally; True when OK was pressed. Centred when Left/Top were not set.</summary>
    Public Shadows Function ShowDialog() As Nullable(Of Boolean)
        mOk = False
        If Double.IsNaN(Left) OrElse Double.IsNaN(Top) Then
            WindowStartupLocation = WindowStartupLocation.CenterScreen
        End If
        Return MyBase.ShowDialog()
    End Function

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        mOk = True
        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub
End Class
