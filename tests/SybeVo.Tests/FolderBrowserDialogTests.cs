/*
 * Tests that drive the folder browser dialog through Ui.Run against a fresh temporary folder tree,
 * which each test instance creates and Dispose deletes. Each step runs in its own timer tick once
 * the dialog is shown. Steps reach the private tree, key handler and menu handlers by reflection.
 * Message boxes are answered from Ui.Answers and their texts are kept in Ui.Texts, and any other
 * modal dialog goes to Ui.OnDialog.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using SybeVo.Windows.Forms;
using FolderBrowserDialog = SybeVo.Windows.Forms.FolderBrowserDialog;
using Xunit;

/// <summary>The folder browsers in a folder made for each test: a dir (with inner), b dir.</summary>
[Collection("device")]
public class FolderBrowserDialogTests : IDisposable
{
    /// <summary>
    /// xUnit makes a new instance for each test, so every test gets its own root, named with a
    /// 32-digit hex Guid.
    /// </summary>
    private readonly string root = Path.Combine(Path.GetTempPath(), "folderbrowser-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// A Ui per test keeps queued answers and recorded texts from leaking between tests.
    /// </summary>
    private readonly Ui ui = new Ui();

    public FolderBrowserDialogTests()
    {
        Directory.CreateDirectory(Path.Combine(root, "b dir"));
        Directory.CreateDirectory(Path.Combine(root, "a dir", "inner"));
    }

    public void Dispose()
    {
        // Recursive, so folders the tests add, such as renamed or c dir, go as well.
        if (Directory.Exists(root)) Directory.Delete(root, true);
    }

    private static TreeView Tree(Form dialog) { return (TreeView)Ui.Get(dialog, "FolderList"); }

    private static string[] Names(TreeNode node) { return node.Nodes.Cast<TreeNode>().Select(n => n.Text).ToArray(); }

    /// <summary>
    /// Invokes the KeyDown handler directly with the dialog as sender, rather than sending a real
    /// key message.
    /// </summary>
    private static void Key(Form dialog, Keys key) { Ui.Call(dialog, "FolderList_KeyDown", dialog, new KeyEventArgs(key)); }

    private FolderBrowserDialog Rooted(FolderBrowserDialog dialog)
    {
        dialog.SelectedPath = root;
        dialog.SelectedPathAsRoot = true;
        return dialog;
    }

    [Fact]
    public void TheTreeOpensFoldersOnDemand()
    {
        FolderBrowserDialog dialog = Rooted(new FolderBrowserDialog());
        dialog.AlternativeRootLabel = "Card";
        ui.Run(dialog, () =>
        {
            TreeNode top = Tree(dialog).Nodes[0];
            Assert.Equal("Card", top.Text);
            Assert.Equal(new[] { "a dir", "b dir" }, Names(top));
            // Before anything is opened, a dir carries one child node and b dir none, so only
            // folders with subfolders show as expandable.
            Assert.Equal(new[] { 1, 0 }, top.Nodes.Cast<TreeNode>().Select(n => n.Nodes.Count));
            Tree(dialog).SelectedNode = top.Nodes[0];
            Key(dialog, Keys.Right);
            Assert.Equal(new[] { "inner" }, Names(top.Nodes[0]));
            Assert.Equal(1, top.Nodes[0].ImageIndex);
            // The first Left collapses the open node; a second Left on a collapsed node moves the
            // selection up to its parent.
            Key(dialog, Keys.Left);
            Assert.False(top.Nodes[0].IsExpanded);
            Key(dialog, Keys.Left);
            Assert.Same(top, Tree(dialog).SelectedNode);
        });
        FolderBrowserDialog ppc = new FolderBrowserDialogPPC();
        ui.Run(ppc, () =>
        {
            Assert.Equal("My Device", Tree(ppc).Nodes[0].Text);
            Assert.Equal(5, Tree(ppc).Nodes[0].ImageIndex);
            // Left on the top node, which has no parent, leaves it expanded.
            Key(ppc, Keys.Left);
            Assert.True(Tree(ppc).Nodes[0].IsExpanded);
        });
    }

    [Fact]
    public void StartAtTheSelectedPathAndSelect()
    {
        // The trailing separator must not stop the dialog from finding and selecting inner.
        FolderBrowserDialog dialog = new FolderBrowserDialog { SelectedPath = Path.Combine(root, "a dir", "inner") + "/" };
        Assert.Equal(DialogResult.OK, ui.Run(dialog, () =>
        {
            Assert.Equal("inner", Tree(dialog).SelectedNode.Text);
            Assert.Equal(6, Tree(dialog).Nodes[0].ImageIndex);
            Tree(dialog).SelectedNode = Tree(dialog).SelectedNode.Parent;
            // Enter accepts the parent, so ShowDialog returns OK and SelectedPath is a dir without
            // a trailing separator.
            Key(dialog, Keys.Enter);
        }));
        Assert.Equal(Path.Combine(root, "a dir"), dialog.SelectedPath);

        FolderBrowserDialog cancelled = Rooted(new FolderBrowserDialog());
        ui.Run(cancelled, () => Ui.Click(cancelled, "MenuCancel_Click"));
        // Cancelling leaves SelectedPath as it was set.
        Assert.Equal(root, cancelled.SelectedPath);

        // The start is the root itself, though a folder inside is named like the root path's first part.
        Directory.CreateDirectory(Path.Combine(root, root.Split(Path.DirectorySeparatorChar)[1]));
        // For a root such as /tmp/folderbrowser-x, the folder made is root/tmp, and accepting at
        // once must still return root.
        FolderBrowserDialog rooted = Rooted(new FolderBrowserDialog());
        ui.Run(rooted, () => Ui.Click(rooted, "MenuAction_Click"));
        Assert.Equal(root, rooted.SelectedPath);
    }

    [Theory]
    [InlineData("")]
    [InlineData("\\")]
    [InlineData("/no/such/folder")]
    public void SelectAtTheDeviceRoot(string start)
    {
        // An empty path, a lone backslash and a path that does not exist all fall back to the
        // device root, returned as "/".
        FolderBrowserDialog dialog = new FolderBrowserDialog { SelectedPath = start };
        Assert.Equal(DialogResult.OK, ui.Run(dialog, () => Ui.Click(dialog, "MenuAction_Click")));
        Assert.Equal("/", dialog.SelectedPath);
    }

    [Fact]
    public void AMissingRootEndsTheDialog()
    {
        FolderBrowserDialog dialog = new FolderBrowserDialog { SelectedPath = Path.Combine(root, "none"), SelectedPathAsRoot = true };
        // With no steps, the dialog shows exactly one message, answered Cancel because Answers is
        // empty, and ends itself with Abort.
        Assert.Equal(DialogResult.Abort, ui.Run(dialog));
        Assert.Single(ui.Texts);
    }

    [Fact]
    public void NewFolderDeleteRenameReload()
    {
        FolderBrowserDialog dialog = Rooted(new FolderBrowserDialogPPC());
        dialog.AlternativeRootLabel = "Scratch";
        // These two answers are used by the two delete confirmations below. Delete and rename on
        // the top node show no message, as the final count of two texts shows.
        ui.Answers.Enqueue(DialogResult.Yes);
        ui.Answers.Enqueue(DialogResult.Yes);
        // The rename dialog gets the new name typed into NewFileName and is accepted.
        ui.OnDialog = rename =>
        {
            ((TextBox)Ui.Get(rename, "NewFileName")).Text = "renamed";
            Ui.Click(rename, "MenuAction_Click");
        };
        // The steps are split so each one runs in its own tick after the previous nested dialogs
        // have closed.
        Assert.Equal(DialogResult.OK, ui.Run(dialog, () =>
        {
            TreeNode top = Tree(dialog).Nodes[0];
            Tree(dialog).SelectedNode = top;
            Ui.Click(dialog, "MenuDelete_Click");
            Ui.Click(dialog, "MenuRename_Click");
            Ui.Click(dialog, "MenuNewFolder_Click");
            Assert.Equal("New Folder", Tree(dialog).SelectedNode.Text);
            Assert.True(Directory.Exists(Path.Combine(root, "New Folder")));
            Ui.Click(dialog, "MenuDelete_Click");
        }, () =>
        {
            Assert.False(Directory.Exists(Path.Combine(root, "New Folder")));
            TreeNode top = Tree(dialog).Nodes[0];
            // With New Folder gone, the children are a dir and b dir, so index 1 renames b dir.
            Tree(dialog).SelectedNode = top.Nodes[1];
            Ui.Click(dialog, "MenuRename_Click");
        }, () =>
        {
            Assert.True(Directory.Exists(Path.Combine(root, "renamed")));
            // Expanding a dir loads inner so it can be selected and deleted. After the delete the
            // selection falls back to a dir, which MenuAction then accepts.
            Tree(dialog).Nodes[0].Nodes[0].Expand();
            Tree(dialog).SelectedNode = Tree(dialog).Nodes[0].Nodes[0].Nodes[0];
            Ui.Click(dialog, "MenuDelete_Click");
            Ui.Click(dialog, "MenuAction_Click");
        }));
        Assert.Equal(2, ui.Texts.Count);
        Assert.False(Directory.Exists(Path.Combine(root, "a dir", "inner")));
        Assert.Equal(Path.Combine(root, "a dir"), dialog.SelectedPath);
        FolderBrowserDialog reload = new FolderBrowserDialog { SelectedPath = Path.Combine(root, "a dir") };
        ui.Run(reload, () =>
        {
            Directory.CreateDirectory(Path.Combine(root, "c dir"));
            // A folder made outside the dialog appears only after reload, in sorted order, and the
            // selection stays on a dir.
            Ui.Click(reload, "MenuReload_Click");
            Assert.Equal(new[] { "a dir", "c dir", "renamed" }, Names(Tree(reload).SelectedNode.Parent));
            Assert.Equal("a dir", Tree(reload).SelectedNode.Text);
        });
    }
}
