' Stand-in for the DevComponents WPF control library, written for this project.

''' <summary>Gives the TransitioningSelector the length of its change of page (shown as a fade).</summary>
Public Class SwingingDoorFading3DAnimator
    Public Property Duration As Duration = New Duration(TimeSpan.FromMilliseconds(500))
End Class
