' Stand-in for the DevComponents WPF control library, written for this project.

Imports System.Windows.Input

''' <summary>
''' Edits a colour: a swatch and a text box taking #RRGGBB, #AARRGGBB or a colour name
''' (template in Themes/Generic.xaml). An empty text means no colour (Value is Nothing).
''' </summary>
Public Class ColorInput
    Inherits Control

    Private mTextBox As TextBox
    Private mSwatch As Border

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ColorInput), New FrameworkPropertyMetadata(GetType(ColorInput)))
    End Sub

    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register("Value", GetType(Nullable(Of Color)), GetType(ColorInput),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValuePropertyChanged))

    Public Property Value As Nullable(Of Color)
        Get
            Return DirectCast(GetValue(ValueProperty), Nullable(Of Color))
        End Get
        Set(value As Nullable(Of Color))
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Overrides Sub OnApplyTemplate()
        If mTextBox IsNot Nothing Then
            RemoveHandler mTextBox.LostKeyboardFocus, AddressOf TextBox_LostKeyboardFocus
            RemoveHandler mTextBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
        End If
        MyBase.OnApplyTemplate()
        mTextBox = TryCast(GetTemplateChild("PART_TextBox"), TextBox)
        mSwatch = TryCast(GetTemplateChild("PART_Swatch"), Border)
        If mTextBox IsNot Nothing Then
            AddHandler mTextBox.LostKeyboardFocus, AddressOf TextBox_LostKeyboardFocus
            AddHandler mTextBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
        End If
        ShowValue()
    End Sub

    Private Shared Sub OnValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, ColorInput).ShowValue()
    End Sub

    Private Sub ShowValue()
        Dim current = Value
        If mTextBox IsNot Nothing Then
            If current.HasValue Then
                Dim c = current.Value
                If c.A = 255 Then
                    mTextBox.Text = String.Format("#{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B)
                Else
                    mTextBox.Text = String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", c.A, c.R, c.G, c.B)
                End If
            Else
                mTextBox.Text = ""
            End If
        End If
        If mSwatch IsNot Nothing Then
            mSwatch.Background = If(current.HasValue, New SolidColorBrush(current.Value), Nothing)
        End If
    End Sub

    ''' <summary>Takes the typed text as the new colour; text that is not a colour is put back.</summary>
    Private Sub CommitText()
        If mTextBox Is Nothing Then Return
        Dim text = mTextBox.Text.Trim()
        If text = "" Then
            Value = Nothing
        Else
            Try
                Value = DirectCast(ColorConverter.ConvertFromString(text), Color)
            Catch ex As Exception
            End Try
        End If
        ShowValue()
    End Sub

    Private Sub TextBox_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        CommitText()
    End Sub

    Private Sub TextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            CommitText()
            e.Handled = True
        End If
    End Sub
End Class
