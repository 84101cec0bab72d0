' Stand-in for the DevComponents WPF control library, written for this project.

''' <summary>
''' A tree of AdvTreeNode items (a TreeView). SelectedItem is the selected item itself.
''' </summary>
Public Class AdvTree
    Inherits TreeView

    ''' <summary>Removes a node wherever it is in the tree.</summary>
    Public Sub Remove(node As AdvTreeNode)
        If node IsNot Nothing Then RemoveFrom(Me, node)
    End Sub

    Private Shared Function RemoveFrom(owner As ItemsControl, node As AdvTreeNode) As Boolean
        If owner.Items.Contains(node) Then
            owner.Items.Remove(node)
            Return True
        End If
        For Each child In owner.Items
            Dim childOwner = TryCast(child, ItemsControl)
            If childOwner IsNot Nothing AndAlso RemoveFrom(childOwner, node) Then Return True
        Next
        Return False
    End Function
End Class
