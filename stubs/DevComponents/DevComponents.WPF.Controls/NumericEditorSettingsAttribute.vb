' Stand-in for the DevComponents WPF control library, written for this project.

''' <summary>Editing hints for a numeric property shown in a grid. It only carries the values.</summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
Public Class NumericEditorSettingsAttribute
    Inherits Attribute

    Public Property Increment As Double = 1
    Public Property EnforceMinMax As Boolean
    Public Property MinValue As Double = Double.MinValue
    Public Property MaxValue As Double = Double.MaxValue
    Public Property StringFormat As String
    Public Property Precision As Integer
    Public Property IsButtonHighlightedOnMouseOver As Boolean
    Public Property IsInCellEditingEnabled As Boolean
End Class
