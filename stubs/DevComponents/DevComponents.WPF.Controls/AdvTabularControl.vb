' Stand-in for the DevComponents WPF control library, written for this project.

''' <summary>
''' Base of the grids. It is a DataGrid, so AdvTabularControl.ItemsSourceProperty is the
''' ItemsSource property that callers bind.
''' </summary>
Public Class AdvTabularControl
    Inherits DataGrid
End Class
