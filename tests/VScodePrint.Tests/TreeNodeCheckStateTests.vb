Imports BelveNex.Controls
Imports Xunit

''' <summary>
''' The tick rules of the custom-selection tree, which the ticked items of a run and the
''' check-state file rest on: a tick goes down to the child nodes, the parents follow their
''' children, and a node is named in the file by its full path.
''' </summary>
Public Class TreeNodeCheckStateTests

    Private Shared Function Solution() As TreeNode
        Dim root As New TreeNode("Demo")
        Dim project = root.Add("App")
        project.Add("Form1.vb")
        project.Add("Module1.vb")
        Return root
    End Function

    <Fact>
    Public Sub TickingANodeTicksItsChildrenAndTheParentFollows()
        Dim root = Solution()
        Dim project = root.Nodes(0)
        project.IsChecked = True
        Assert.True(project.Nodes.All(Function(n) n.IsChecked = True))
        Assert.True(root.IsChecked = True)

        project.Nodes(1).IsChecked = False
        Assert.Null(project.IsChecked)
        Assert.Null(root.IsChecked)

        project.Nodes(0).IsChecked = False
        Assert.True(project.IsChecked = False)
        Assert.True(root.IsChecked = False)
    End Sub

    <Fact>
    Public Sub FullPathJoinsTheTextsFromTheRoot()
        Dim root = Solution()
        Assert.Equal("Demo\App\Module1.vb", root.Nodes(0).Nodes(1).FullPath)
        Assert.Equal("Demo", root.FullPath)
    End Sub

End Class
