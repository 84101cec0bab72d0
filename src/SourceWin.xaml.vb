' A WPF tile that shows an image with a main and a secondary label, and starts a drag-and-drop
' when a mouse press made inside it moves farther than the system drag threshold. MouseEnter
' records whether a button was already held, PreviewMouseDown stores the start point and clears
' that flag, and PreviewMouseMove compares distances and calls DoDragDrop with the button name as
' the data. mIsDraging guards the blocking drag call against restarting.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class SourceWin
    Private mWinActive As Boolean
    Private mIsDraging As Boolean
    Private mIsMouseDownBeforeEnter As Boolean
    Public Property WinIndex As UInt32
    Public Property WinActive As Boolean
        Get
            Return mWinActive
        End Get
        Set(value As Boolean)
            ' Only stores the flag; nothing else reacts to a change here.
            If mWinActive <> value Then
                mWinActive = value
            End If
        End Set
    End Property

    Public Property MainText As String
        Get
            Return LabMain.Content
        End Get
        Set(value As String)
            If value = LabMain.Content Then
            Else
                LabMain.Content = value
            End If
        End Set
    End Property

    Public Property ContentText As String
        Get
            Return LabContent.Content
        End Get
        Set(value As String)
            If value = LabContent.Content Then
            Else
                LabContent.Content = value
            End If
        End Set
    End Property


    Public Property Source As ImageSource
        Get
            Return mImage.Source
        End Get
        Set(value As ImageSource)

            mImage.Source = value
        End Set
    End Property


    Private Sub SourceWin_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        On Error Resume Next

        Return


    End Sub

    Private Sub SourceWin_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter

        ' A button held while entering means the press began outside, so moving over this tile
        ' must not start a drag.
        If (e.LeftButton = Input.MouseButtonState.Pressed) Or (e.RightButton = Input.MouseButtonState.Pressed) Then

            mIsMouseDownBeforeEnter = True

        Else

            mIsMouseDownBeforeEnter = False


        End If

    End Sub
    Private m_DragStartPoint As Point

    Private Sub SourceWin_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDown
        If (e.LeftButton = Input.MouseButtonState.Pressed) Or (e.RightButton = Input.MouseButtonState.Pressed) Then


            ' GetPosition(Nothing) is measured against the same root as in PreviewMouseMove, so
            ' the two points can be compared directly.
            m_DragStartPoint = e.GetPosition(Nothing)
            ' A press inside the tile ends any press carried in from outside.
            mIsMouseDownBeforeEnter = False

        End If
    End Sub

    Private Sub SourceWin_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles Me.PreviewMouseMove


        If ((e.LeftButton = Input.MouseButtonState.Pressed) Or (e.RightButton = Input.MouseButtonState.Pressed)) And (mIsDraging = False) And mIsMouseDownBeforeEnter = False Then

            Dim position As Point = e.GetPosition(Nothing)
            Dim mDA As String
            ' Example: with a start of (10,10), a current point of (15,11) and a horizontal
            ' minimum of 4, the X distance is 5, which is greater than 4, so a drag begins.
            If ((Math.Abs(position.X - m_DragStartPoint.X) > SystemParameters.MinimumHorizontalDragDistance) Or (Math.Abs(position.Y - m_DragStartPoint.Y) > SystemParameters.MinimumVerticalDragDistance)) Then

                ' Set before DoDragDrop, which blocks until the drop ends, so mouse moves during
                ' the drag skip this branch.
                mIsDraging = True

                Dim de As DragDropEffects = DragDropEffects.Move

                ' If both buttons are held, the left one is chosen, and the drop target receives
                ' its name as a string.
                If e.LeftButton = Input.MouseButtonState.Pressed Then
                    mDA = "LeftButton"

                ElseIf e.RightButton = Input.MouseButtonState.Pressed Then
                    mDA = "RightButton"
                    WriteLog("右键拖放")
                End If
                Try

                    DragDrop.DoDragDrop(DirectCast(sender, DependencyObject), mDA, de)

                Catch ex As Exception
                    WriteLog(ex.StackTrace & ex.Message)
                End Try
                ' Cleared whether DoDragDrop returns or throws, so a later move can start a new
                ' drag.
                mIsDraging = False

            End If

        End If


    End Sub
    Public InputIndex As Integer
    Private Sub SourceWin_Drop(sender As Object, e As DragEventArgs) Handles Me.Drop
        WriteLog("拖放提前结束")
    End Sub

    Sub New()

        mIsDraging = False
        mIsMouseDownBeforeEnter = False
        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        Source = Nothing

    End Sub

    Private Sub mPreWindow_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' Passes this tile's InputIndex on a double-click.
        DoubleSource = InputIndex
    End Sub
End Class
