' Stand-in for the DevComponents WPF control library, written for this project.

Imports System.Globalization
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

''' <summary>
''' Edits a number: a text box with up and down buttons (template in Themes/Generic.xaml).
''' Minimum and Maximum (alias MinValue and MaxValue) limit what the user types or steps to;
''' values written by code are taken as they are.
''' </summary>
Public Class NumericSpinner
    Inherits Control

    Private mTextBox As TextBox
    Private mUpButton As ButtonBase
    Private mDownButton As ButtonBase

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(NumericSpinner), New FrameworkPropertyMetadata(GetType(NumericSpinner)))
    End Sub

    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register("Value", GetType(Double), GetType(NumericSpinner),
            New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValuePropertyChanged))

    Public Shared ReadOnly MinimumProperty As DependencyProperty =
        DependencyProperty.Register("Minimum", GetType(Double), GetType(NumericSpinner), New PropertyMetadata(Double.MinValue))

    Public Shared ReadOnly MaximumProperty As DependencyProperty =
        DependencyProperty.Register("Maximum", GetType(Double), GetType(NumericSpinner), New PropertyMetadata(Double.MaxValue))

    Public Shared ReadOnly IncrementProperty As DependencyProperty =
        DependencyProperty.Register("Increment", GetType(Double), GetType(NumericSpinner), New PropertyMetadata(1.0))

    Public Shared ReadOnly DisplayFormatProperty As DependencyProperty =
        DependencyProperty.Register("DisplayFormat", GetType(String), GetType(NumericSpinner),
            New PropertyMetadata("", AddressOf OnDisplayFormatChanged))

    Public Shared ReadOnly ValueChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(NumericSpinner))

    Public Property Value As Double
        Get
            Return CDbl(GetValue(ValueProperty))
        End Get
        Set(value As Double)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Property Minimum As Double
        Get
            Return CDbl(GetValue(MinimumProperty))
        End Get
        Set(value As Double)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    Public Property Maximum As Double
        Get
            Return CDbl(GetValue(MaximumProperty))
        End Get
        Set(value As Double)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    ''' <summary>Same as Minimum.</summary>
    Public Property MinValue As Double
        Get
            Return Minimum
        End Get
        Set(value As Double)
            Minimum = value
        End Set
    End Property

    ''' <summary>Same as Maximum.</summary>
    Public Property MaxValue As Double
        Get
            Return Maximum
        End Get
        Set(value As Double)
            Maximum = value
        End Set
    End Property

    Public Property Increment As Double
        Get
            Return CDbl(GetValue(IncrementProperty))
        End Get
        Set(value As Double)
            SetValue(IncrementProperty, value)
        End Set
    End Property

    ''' <summary>A .NET numeric format string such as "F0"; empty shows the plain number.</summary>
    Public Property DisplayFormat As String
        Get
            Return CStr(GetValue(DisplayFormatProperty))
        End Get
        Set(value As String)
            SetValue(DisplayFormatProperty, value)
        End Set
    End Property

    ''' <summary>Raised whenever Value changes.</summary>
    Public Custom Event ValueChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(ValueChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(ValueChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Overrides Sub OnApplyTemplate()
        If mTextBox IsNot Nothing Then
            RemoveHandler mTextBox.LostKeyboardFocus, AddressOf TextBox_LostKeyboardFocus
            RemoveHandler mTextBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
        End If
        If mUpButton IsNot Nothing Then RemoveHandler mUpButton.Click, AddressOf UpButton_Click
        If mDownButton IsNot Nothing Then RemoveHandler mDownButton.Click, AddressOf DownButton_Click

        MyBase.OnApplyTemplate()

        mTextBox = TryCast(GetTemplateChild("PART_TextBox"), TextBox)
        mUpButton = TryCast(GetTemplateChild("PART_Up"), ButtonBase)
        mDownButton = TryCast(GetTemplateChild("PART_Down"), ButtonBase)

        If mTextBox IsNot Nothing Then
            AddHandler mTextBox.LostKeyboardFocus, AddressOf TextBox_LostKeyboardFocus
            AddHandler mTextBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
        End If
        If mUpButton IsNot Nothing Then AddHandler mUpButton.Click, AddressOf UpButton_Click
        If mDownButton IsNot Nothing Then AddHandler mDownButton.Click, AddressOf DownButton_Click
        UpdateText()
    End Sub

    Private Shared Sub OnValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim spinner = DirectCast(d, NumericSpinner)
        spinner.UpdateText()
        spinner.RaiseEvent(New RoutedEventArgs(ValueChangedEvent, spinner))
    End Sub

    Private Shared Sub OnDisplayFormatChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, NumericSpinner).UpdateText()
    End Sub

    Private Function FormatValue() As String
        Dim fmt = DisplayFormat
        If String.IsNullOrEmpty(fmt) Then Return Value.ToString(CultureInfo.CurrentCulture)
        Try
            Return Value.ToString(fmt, CultureInfo.CurrentCulture)
        Catch ex As FormatException
            Return Value.ToString(CultureInfo.CurrentCulture)
        End Try
    End Function

    Private Sub UpdateText()
        If mTextBox IsNot Nothing Then mTextBox.Text = FormatValue()
    End Sub

    ''' <summary>Sets a value chosen by the user, kept within Minimum and Maximum.</summary>
    Private Sub SetUserValue(newValue As Double)
        If newValue > Maximum Then newValue = Maximum
        If newValue < Minimum Then newValue = Minimum
        Value = newValue
        UpdateText()
    End Sub

    ''' <summary>Takes the typed text as the new value; text that is not a number is put back.</summary>
    Private Sub CommitText()
        If mTextBox Is Nothing Then Return
        Dim parsed As Double
        If Double.TryParse(mTextBox.Text, NumberStyles.Any, CultureInfo.CurrentCulture, parsed) Then
            SetUserValue(parsed)
        Else
            UpdateText()
        End If
    End Sub

    Private Sub StepBy(amount As Double)
        CommitText()
        SetUserValue(Value + amount)
    End Sub

    Private Sub TextBox_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        CommitText()
    End Sub

    Private Sub TextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                CommitText()
                e.Handled = True
            Case Key.Up
                StepBy(Increment)
                e.Handled = True
            Case Key.Down
                StepBy(-Increment)
                e.Handled = True
        End Select
    End Sub

    Private Sub UpButton_Click(sender As Object, e As RoutedEventArgs)
        StepBy(Increment)
    End Sub

    Private Sub DownButton_Click(sender As Object, e As RoutedEventArgs)
        StepBy(-Increment)
    End Sub
End Class
