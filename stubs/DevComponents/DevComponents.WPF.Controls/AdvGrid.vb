' Stand-in for the DevComponents WPF control library, written for this project.

Imports System.ComponentModel
Imports System.Windows.Data

''' <summary>
''' A grid whose editable columns are made from the public properties of the rows,
''' headed by their DisplayName attribute where they have one.
''' </summary>
Public Class AdvGrid
    Inherits AdvTabularControl

    Public Sub New()
        AutoGenerateColumns = True
    End Sub

    Protected Overrides Sub OnAutoGeneratingColumn(e As DataGridAutoGeneratingColumnEventArgs)
        MyBase.OnAutoGeneratingColumn(e)
        Dim descriptor = TryCast(e.PropertyDescriptor, PropertyDescriptor)
        If descriptor IsNot Nothing AndAlso Not String.IsNullOrEmpty(descriptor.DisplayName) Then
            e.Column.Header = descriptor.DisplayName
        End If
    End Sub

    ''' <summary>Removes a binding set on one of this grid's properties.</summary>
    Public Sub ClearBinding(dp As DependencyProperty)
        BindingOperations.ClearBinding(Me, dp)
    End Sub

    ''' <summary>The selected rows, in the order they appear in the grid.</summary>
    Public Shadows ReadOnly Property SelectedItems As IEnumerable(Of Object)
        Get
            Return MyBase.SelectedItems.Cast(Of Object)().OrderBy(Function(item) Items.IndexOf(item)).ToList()
        End Get
    End Property

    ''' <summary>Position of a row in the grid; -1 when it is Nothing or not there.</summary>
    Public Function IndexFromItem(item As Object) As Integer
        If item Is Nothing Then Return -1
        Return Items.IndexOf(item)
    End Function

    ''' <summary>The current row: the row of the current cell, else the selected row.</summary>
    Public ReadOnly Property ActiveItem As Object
        Get
            Dim current = CurrentItem
            If current Is Nothing OrElse current Is CollectionView.NewItemPlaceholder Then current = SelectedItem
            Return current
        End Get
    End Property
End Class
