using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using BelveNex.Controls;
using BelveNex.SolutionEnumerator;
using Microsoft.VisualStudio.Shell.Interop;
using Xunit;

public class EnumerateSolutionTests : IDisposable
{
    private readonly string _folder = Path.Combine(Path.GetTempPath(), "sol" + Guid.NewGuid().ToString("N"));

    public EnumerateSolutionTests()
    {
        // sol: a hidden folder, two projects (one with a sub-folder), a loose file.
        foreach (var dir in new[] { ".vs", "App/Sub", "Lib" })
            Directory.CreateDirectory(Path.Combine(_folder, dir));
        foreach (var file in new[] { ".vs/x", "App/.hidden.txt", "App/Program.cs", "App/Sub/.keep", "App/Sub/a.cs", "Lib/Lib.cs", "readme.txt" })
            File.WriteAllText(Path.Combine(_folder, file), "");
    }

    public void Dispose() => Directory.Delete(_folder, true);

    /// <summary>Walks the solution; the item named noNode gets no node from the handler.</summary>
    private List<TreeNode> Walk(bool loadIcons, bool visibleNodesOnly, SortedList imageList = null, string imageListPath = null, string noNode = null)
    {
        var roots = new List<TreeNode>();
        var walk = new EnumerateSolution(VsHost.FolderSolution.Open(_folder), imageList ?? new SortedList(), imageListPath ?? Path.GetTempPath(), false);
        walk.Changed += (IVsHierarchy hierarchy, TreeNode parent, out TreeNode node, object item, object itemId, string name) =>
        {
            node = name == noNode ? null : new TreeNode(name) { Tag = item };
            if (node == null) return;
            if (parent == null) roots.Add(node); else parent.Add(node);
        };
        walk.LoadSolution(loadIcons, visibleNodesOnly);
        return roots;
    }

    private static IEnumerable<string> Lines(TreeNode node, int level = 0) =>
        new[] { new string(' ', level) + node.Text }.Concat(node.Nodes.SelectMany(child => Lines(child, level + 1)));

    [Fact]
    public void Walk_BuildsTheTreeOfSolutionProjectsFoldersAndFiles()
    {
        var roots = Walk(false, false);

        // The hidden items directly under the solution root and under a project root are passed
        // over; below that the whole child list is walked. Projects stand directly under the
        // solution (no placeholder node), and the lists end at int -1 (solution) and uint nil
        // (projects) without an extra node.
        Assert.Single(roots);
        Assert.Equal(new[] { Path.GetFileName(_folder), " App", "  Program.cs", "  Sub", "   .keep", "   a.cs", " Lib", "  Lib.cs", " readme.txt" },
            Lines(roots[0]));
        Assert.Equal(Path.Combine(_folder, "App", "Program.cs"), roots[0].Nodes[0].Nodes[0].Tag);

        // Without tracing the walk opens no log file.
        var quiet = new EnumerateSolution(VsHost.FolderSolution.Open(_folder), new SortedList(), Path.GetTempPath(), false);
        quiet.LoadSolution(false, false);
        Assert.Equal("BelveNex.SolutionEnumerator", typeof(EnumerateSolution).GetField("_logFilename", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(quiet));
    }

    [Fact]
    public void Walk_ItemWithoutANode_LeavesItsChildrenToItsParent()
    {
        var app = Walk(false, false, noNode: "Sub").Single().Nodes[0];

        Assert.Equal(new[] { "App", " Program.cs", " .keep", " a.cs" }, Lines(app));
    }

    [Fact]
    public void Walk_VisibleNodesOnly_PassesOverHiddenItemsAtEveryLevel()
    {
        var lines = Lines(Walk(false, true).Single()).ToList();

        Assert.DoesNotContain("   .keep", lines);
        Assert.Contains("   a.cs", lines);
    }

    [Fact]
    public void Walk_WithoutHarvest_TakesImagesFromTheCacheByExtension()
    {
        var images = new SortedList { { "cs_Closed", "cs.gif" }, { "_blank__Closed", "blank.gif" } };

        var app = Walk(false, false, images).Single().Nodes[0];

        // The key comes from the canonical name, the full path: a folder has no extension.
        Assert.Equal("cs.gif", app.Nodes[0].ImageFilename);
        Assert.Equal("blank.gif", app.Nodes[1].ImageFilename);
        Assert.Equal("", app.Nodes[1].Nodes[0].ImageFilename);
    }

    [Fact]
    public void Walk_WithHarvest_SavesIconsUnderTheKeysThatWalksLookUp()
    {
        var images = new SortedList();
        var folder = Path.Combine(_folder, ".vs");

        Walk(true, false, images, folder);
        var app = Walk(false, false, images).Single().Nodes[0];

        // Items without an extension (the solution, projects and folders) share the "_blank_" icon.
        Assert.Equal(Path.Combine(folder, "_blank__Closed.gif"), app.Nodes[1].ImageFilename);
        Assert.Equal(Path.Combine(folder, "cs_Closed.gif"), app.Nodes[0].ImageFilename);
    }

    [Theory]
    [InlineData("ab.cs", "cs")]
    [InlineData("a.cs", "_blank_")]
    [InlineData(".gitignore", "_blank_")]
    [InlineData("Makefile", "_blank_")]
    [InlineData(null, "")]
    public void GetExtension_TakesTheTextAfterTheLastDotPastTheSecondCharacter(string name, string extension)
    {
        var walk = new EnumerateSolution(null, new SortedList(), Path.GetTempPath(), false);
        var getExtension = typeof(EnumerateSolution).GetMethod("GetExtension", BindingFlags.NonPublic | BindingFlags.Instance);

        Assert.Equal(extension, getExtension.Invoke(walk, new object[] { name }));
    }
}
