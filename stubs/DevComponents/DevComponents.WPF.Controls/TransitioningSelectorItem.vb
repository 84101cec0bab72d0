' Stand-in for the DevComponents WPF control library, written for this project.

''' <summary>One page of a TransitioningSelector: Header is its caption, Content its page.</summary>
Public Class TransitioningSelectorItem
    Inherits TabItem
End Class
