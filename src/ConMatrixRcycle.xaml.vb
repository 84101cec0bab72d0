' A user control with no code beyond inheriting UserControl.
Imports System.Windows.Controls

Public Class ConMatrixRcycle
    Inherits UserControl
End Class
