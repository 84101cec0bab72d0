' Stand-in for the DevComponents WPF control library, written for this project.

Imports System.Windows.Media.Animation
Imports System.Windows.Threading

''' <summary>
''' Shows one of several TransitioningSelectorItem pages (a TabControl). A newly selected page
''' fades in over the Animator's Duration; TransitionIntoViewCompleted is raised when it is in view.
''' </summary>
Public Class TransitioningSelector
    Inherits TabControl

    Public Shared ReadOnly TransitionIntoViewCompletedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("TransitionIntoViewCompleted", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(TransitioningSelector))

    ''' <summary>Sets how long the change of page takes; Nothing switches at once.</summary>
    Public Property Animator As SwingingDoorFading3DAnimator

    Public Custom Event TransitionIntoViewCompleted As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(TransitionIntoViewCompletedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(TransitionIntoViewCompletedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>Inserts an item at index; -1 (or any index past the end) appends it.</summary>
    Public Sub AddItem(item As TransitioningSelectorItem, index As Integer)
        If index < 0 OrElse index >= Items.Count Then
            Items.Add(item)
        Else
            Items.Insert(index, item)
        End If
    End Sub

    Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
        MyBase.OnSelectionChanged(e)
        If SelectedIndex < 0 Then Return

        Dim page As UIElement = Nothing
        Dim item = TryCast(SelectedItem, ContentControl)
        If item IsNot Nothing Then page = TryCast(item.Content, UIElement)

        If page IsNot Nothing AndAlso Animator IsNot Nothing AndAlso Animator.Duration.HasTimeSpan AndAlso IsLoaded Then
            Dim fade As New DoubleAnimation(0.0, 1.0, Animator.Duration)
            AddHandler fade.Completed,
                Sub(s, args)
                    page.BeginAnimation(OpacityProperty, Nothing)
                    RaiseTransitionCompleted()
                End Sub
            page.BeginAnimation(OpacityProperty, fade)
        Else
            ' Raised once the new page has been laid out.
            Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(AddressOf RaiseTransitionCompleted))
        End If
    End Sub

    Private Sub RaiseTransitionCompleted()
        Me.RaiseEvent(New RoutedEventArgs(TransitionIntoViewCompletedEvent, Me))
    End Sub
End Class
