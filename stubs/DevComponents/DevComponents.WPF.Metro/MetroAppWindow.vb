' Stand-in for the DevComponents WPF control library, written for this project.

''' <summary>The program's main window type: a plain Window with a PageTitle text.</summary>
Public Class MetroAppWindow
    Inherits Window

    Public Shared ReadOnly PageTitleProperty As DependencyProperty =
        DependencyProperty.Register("PageTitle", GetType(String), GetType(MetroAppWindow), New PropertyMetadata(""))

    Public Property PageTitle As String
        Get
            Return CStr(GetValue(PageTitleProperty))
        End Get
        Set(value As String)
            SetValue(PageTitleProperty, value)
        End Set
    End Property
End Class
