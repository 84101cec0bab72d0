' Stand-in for the DevComponents WPF control library, written for this project.

''' <summary>A Button that takes the "MetroButton" style when the theme dictionary is merged.</summary>
Public Class MetroButton
    Inherits Button

    Public Sub New()
        SetResourceReference(StyleProperty, "MetroButton")
    End Sub
End Class
