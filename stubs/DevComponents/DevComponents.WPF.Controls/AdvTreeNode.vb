' Stand-in for the DevComponents WPF control library, written for this project.

''' <summary>
''' A node of an AdvTree (a TreeViewItem), with links to its parent and to its neighbours.
''' </summary>
Public Class AdvTreeNode
    Inherits TreeViewItem

    ''' <summary>The node that holds this one; Nothing at the top level.</summary>
    Public ReadOnly Property ParentNode As AdvTreeNode
        Get
            Return TryCast(Parent, AdvTreeNode)
        End Get
    End Property

    ''' <summary>The nearest node before this one under the same parent, or Nothing.</summary>
    Public ReadOnly Property PreviousNode As AdvTreeNode
        Get
            Return Sibling(-1)
        End Get
    End Property

    ''' <summary>The nearest node after this one under the same parent, or Nothing.</summary>
    Public ReadOnly Property NextNode As AdvTreeNode
        Get
            Return Sibling(1)
        End Get
    End Property

    Private Function Sibling(direction As Integer) As AdvTreeNode
        Dim owner = TryCast(Parent, ItemsControl)
        If owner Is Nothing Then Return Nothing
        Dim index = owner.Items.IndexOf(Me)
        If index < 0 Then Return Nothing
        index += direction
        While index >= 0 AndAlso index < owner.Items.Count
            Dim node = TryCast(owner.Items(index), AdvTreeNode)
            If node IsNot Nothing Then Return node
            index += direction
        End While
        Return Nothing
    End Function
End Class
