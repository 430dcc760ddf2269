// Example: BelveNex.SolutionEnumerator's EnumerateSolution walks a solution, with the VsHost
// stand-in doing the Visual Studio host's part over a folder, a Changed handler building
// TreeNodes, and the tree printed as indented lines.   Usage: SolutionWalk <folder> [visible]
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using BelveNex.Controls;
using BelveNex.SolutionEnumerator;
using Microsoft.VisualStudio.Shell.Interop;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 1 || !Directory.Exists(args[0]))
        {
            Console.Error.WriteLine("Usage: SolutionWalk <folder> [visible]");
            return 2;
        }
        foreach (var root in Walk(args[0], args.Length > 1 && args[1] == "visible"))
            Print(root, 0);
        return 0;
    }

    /// <summary>Loads the folder's solution and returns the root nodes that the handler built.</summary>
    public static List<TreeNode> Walk(string folder, bool visibleNodesOnly)
    {
        var roots = new List<TreeNode>();
        var walk = new EnumerateSolution(VsHost.FolderSolution.Open(folder), new SortedList(), Path.GetTempPath(), false);
        walk.Changed += (IVsHierarchy hierarchy, TreeNode parent, out TreeNode node, object item, object itemId, string name) =>
        {
            node = new TreeNode(name) { Tag = item };
            if (parent == null) roots.Add(node); else parent.Add(node);
        };
        // Icons come through Windows DLLs that this machine lacks, so none are harvested.
        walk.LoadSolution(false, visibleNodesOnly);
        return roots;
    }

    static void Print(TreeNode node, int level)
    {
        Console.WriteLine(new string(' ', 2 * level) + node.Text);
        foreach (var child in node.Nodes) Print(child, level + 1);
    }
}
