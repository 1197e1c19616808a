Namespace Toolbox

''' <summary>
''' Keeps the check boxes of a tree consistent: a node's new state goes to all nodes below it,
''' and a parent is checked exactly when all its children are. Each node so changed raises
''' AfterCheck for the tree's other handlers.
''' </summary>
Public Class Treeview_Check
    Private WithEvents mTree As TreeView
    Private mBusy As Boolean

    Public Sub New(tree As TreeView)
        mTree = tree
    End Sub

    Private Sub mTree_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles mTree.AfterCheck
        If mBusy Then Exit Sub
        mBusy = True
        Try
            SetBelow(e.Node.Nodes, e.Node.Checked)
            Dim parent As TreeNode = e.Node.Parent
            Do While parent IsNot Nothing
                Dim all As Boolean = parent.Nodes.Cast(Of TreeNode)().All(Function(n) n.Checked)
                If parent.Checked = all Then Exit Do
                parent.Checked = all
                parent = parent.Parent
            Loop
        Finally
            mBusy = False
        End Try
    End Sub

    Private Shared Sub SetBelow(nodes As TreeNodeCollection, value As Boolean)
        For Each n As TreeNode In nodes
            If n.Checked <> value Then n.Checked = value
            SetBelow(n.Nodes, value)
        Next
    End Sub

    ''' <summary>All checked nodes of the tree, parents before their children.</summary>
    Public Shared Function AllSelectedNodes(tree As TreeView) As List(Of TreeNode)
        Dim res As New List(Of TreeNode)
        AddChecked(tree.Nodes, res)
        Return res
    End Function

    Private Shared Sub AddChecked(nodes As TreeNodeCollection, res As List(Of TreeNode))
        For Each n As TreeNode In nodes
            If n.Checked Then res.Add(n)
            AddChecked(n.Nodes, res)
        Next
    End Sub
End Class

End Namespace
