/*
 * Runs the open and save dialogs against a fresh temporary folder tree and checks their private
 * controls and handlers, reached by name. The tests cover listing order and columns, navigation
 * under a confined root, filters, sorting, file operations, icons, layout by DPI, the PPC list's
 * self-refresh and type names. The constructor also writes a .txt type name into the registry's
 * classes root, which the type column reads. The "device" collection keeps these tests from
 * running at the same time as the others that set the COREDLL variables.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using SybeVo.Windows.Forms;
using Xunit;
using OpenFileDialog = SybeVo.Windows.Forms.OpenFileDialog;
using SaveFileDialog = SybeVo.Windows.Forms.SaveFileDialog;

/// <summary>
/// The open and save dialogs in a folder made for each test:
/// a dir, b dir, app.exe, big.txt (3000 bytes), small.txt (10 bytes).
/// </summary>
[Collection("device")]
public class FileDialogTests : IDisposable
{
    /// <summary>
    /// A new GUID for each test instance gives each test its own tree, so runs never share files.
    /// </summary>
    private readonly string root = Path.Combine(Path.GetTempPath(), "filedialog-" + Guid.NewGuid().ToString("N"));
    private readonly Ui ui = new Ui();

    public FileDialogTests()
    {
        Directory.CreateDirectory(Path.Combine(root, "b dir"));
        // Creating "a dir\inner" also creates "a dir", so entering "a dir" shows one subfolder.
        Directory.CreateDirectory(Path.Combine(root, "a dir", "inner"));
        File.WriteAllText(Path.Combine(root, "app.exe"), "");
        // 3000 bytes is listed as 2.93 KB (3000 / 1024 = 2.9297), and the 10-byte file as 0.01 KB.
        File.WriteAllText(Path.Combine(root, "big.txt"), new string('x', 3000));
        File.WriteAllText(Path.Combine(root, "small.txt"), "0123456789");
        // .txt points at txtfile, whose default value "Text Document" is the name the type column
        // shows for .txt files.
        using (Microsoft.Win32.RegistryKey ext = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(".txt"))
            ext.SetValue("", "txtfile");
        using (Microsoft.Win32.RegistryKey type = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("txtfile"))
            type.SetValue("", "Text Document");
    }

    public void Dispose()
    {
        // Resets the variables some tests set, so the next test sees the default platform and DPI.
        Environment.SetEnvironmentVariable("COREDLL_PLATFORM", null);
        Environment.SetEnvironmentVariable("COREDLL_DPI", null);
        if (Directory.Exists(root)) Directory.Delete(root, true);
    }

    private OpenFileDialog Make(OpenFileDialog dialog)
    {
        // Starts the dialog in the test tree and confines browsing to it.
        dialog.InitialDirectory = root;
        dialog.InitialDirectoryAsRoot = true;
        return dialog;
    }

    private static ListView List(Form dialog) { return (ListView)Ui.Get(dialog, "FolderList"); }

    private static string[] Column(Form dialog, int column)
    {
        return List(dialog).Items.Cast<ListViewItem>().Select(i => i.SubItems[column].Text).ToArray();
    }

    private static void Activate(Form dialog, string name)
    {
        // Clears the selection first so that only the named row is chosen, then calls the handler
        // that an activation would call.
        ListViewItem item = List(dialog).Items.Cast<ListViewItem>().First(i => i.Text == name);
        List(dialog).SelectedIndices.Clear();
        item.Selected = true;
        Ui.Call(dialog, "FolderList_ItemActivate", dialog, EventArgs.Empty);
    }

    private static string Label(Form dialog) { return ((Label)Ui.Get(dialog, "FolderNameDisplay")).Text; }

    [Fact]
    public void FactoryChoosesTheFamilyByPlatform()
    {
        // With COREDLL_PLATFORM unset the factory gives the PPC dialogs; set to SmartPhone, it
        // gives the base ones.
        Assert.IsType<OpenFileDialogPPC>(FileDialogFactory.MakeOpenFileDialog());
        Assert.IsType<SaveFileDialogPPC>(FileDialogFactory.MakeSaveFileDialog());
        Environment.SetEnvironmentVariable("COREDLL_PLATFORM", "SmartPhone");
        Assert.IsType<OpenFileDialog>(FileDialogFactory.MakeOpenFileDialog());
        Assert.IsType<SaveFileDialog>(FileDialogFactory.MakeSaveFileDialog());
    }

    [Fact]
    public void BrowseFoldersThenFilesAndGoUp()
    {
        OpenFileDialog dialog = Make(new OpenFileDialogPPC());
        dialog.AlternativeRootLabel = "Card";
        ui.Run(dialog, () =>
        {
            // Folders come first, then files, each group sorted by name. Folders show no size, and
            // app.exe, with 0 bytes, shows 0 KB.
            Assert.Equal(new[] { "a dir", "b dir", "app.exe", "big.txt", "small.txt" }, Column(dialog, 0));
            Assert.Equal(new[] { "", "", "0 KB", "2.93 KB", "0.01 KB" }, Column(dialog, 1));
            Assert.Equal(new[] { "Folder", "Folder", "Application", "Text Document", "Text Document" }, Column(dialog, 2));
            // At the root, the label shows AlternativeRootLabel rather than the path.
            Assert.Equal("Card", Label(dialog));
            Activate(dialog, "a dir");
            // ".." heads the listing below the confined root but not at it.
            Assert.Equal(new[] { "..", "inner" }, Column(dialog, 0));
            Assert.Equal("Card" + Path.Combine(root, "a dir"), Label(dialog));
            // Backspace goes up to the root, and the Up menu at the root then leaves the dialog
            // there.
            Ui.Call(dialog, "FolderList_KeyDown", dialog, new KeyEventArgs(Keys.Back));
            Assert.Equal("Card", Label(dialog));
            Ui.Click(dialog, "MenuUpFolder_Click");
            Assert.Equal("Card", Label(dialog));
        }, () => Ui.Click(dialog, "MenuCancel_Click"));
        // Cancelling leaves FileName empty.
        Assert.Equal("", dialog.FileName);
    }

    [Fact]
    public void TheConfinedRootKeepsOutItsParentAndASiblingThatStartsWithItsName()
    {
        OpenFileDialog dialog = Make(new OpenFileDialogPPC());
        ui.Run(dialog, () =>
        {
            object fs = Ui.Get(dialog, "fs");
            System.Reflection.PropertyInfo location = fs.GetType().GetProperty("Location");
            // The first path climbs above root through ".." segments. The second is a sibling
            // whose name starts with root's whole name, so it matches root as a plain text prefix.
            // Reflection wraps the setter's ArgumentException in TargetInvocationException, and
            // the location must still be root afterwards.
            foreach (string outside in new[] { Path.Combine(root, "a dir", "..", ".."), root + "2" })
                Assert.IsType<ArgumentException>(Assert.Throws<System.Reflection.TargetInvocationException>(() => location.SetValue(fs, outside)).InnerException);
            Assert.Equal(root, location.GetValue(fs));
        });
    }

    [Fact]
    public void AMissingRootEndsTheDialog()
    {
        OpenFileDialog dialog = new OpenFileDialog { InitialDirectory = Path.Combine(root, "none"), InitialDirectoryAsRoot = true };
        // Unlike the next test, the missing folder is also the root here, and the dialog ends with
        // Abort after one not-found message.
        Assert.Equal(DialogResult.Abort, ui.Run(dialog));
        Assert.Equal(new[] { "'" + Path.Combine(root, "none") + "' could not be found.  Make sure that the correct path and file name are given." }, ui.Texts);
    }

    [Fact]
    public void AMissingStartFolderGoesUpToOneThatExists()
    {
        // Neither "none" nor "deeper" exists, so the dialog shows the not-found message and opens
        // in root, the nearest parent that exists. Root is not confined here, so ".." is listed.
        string missing = Path.Combine(root, "none", "deeper");
        OpenFileDialog dialog = new OpenFileDialogPPC { InitialDirectory = missing };
        ui.Run(dialog, () =>
        {
            Assert.Equal(root, Label(dialog));
            Assert.Equal(new[] { "..", "a dir", "b dir", "app.exe", "big.txt", "small.txt" }, Column(dialog, 0));
        });
        Assert.Equal(new[] { "'" + missing + "' could not be found.  Make sure that the correct path and file name are given." }, ui.Texts);
    }

    [Fact]
    public void FilterShowsTheSelectedFileType()
    {
        OpenFileDialog dialog = Make(new OpenFileDialog());
        // The filter is pairs of display text and pattern. FilterIndex counts from 1, so 2 picks
        // *.exe and only app.exe is listed; ReadFolder false leaves out the folders.
        dialog.Filter = "Text|*.txt|Programs|*.exe";
        dialog.FilterIndex = 2;
        dialog.ReadFolder = false;
        ui.Run(dialog, () =>
        {
            Assert.Equal(new object[] { "Text", "Programs" }, ((ComboBox)Ui.Get(dialog, "FileTypeSelector")).Items.Cast<object>().ToArray());
            Assert.Equal(new[] { "app.exe" }, Column(dialog, 0));
        });
        // An odd number of parts leaves a name with no pattern, and index 3 is past the two pairs;
        // both throw.
        Assert.Equal("Invalid Filter", Assert.Throws<ArgumentException>(() => dialog.Filter = "Text|*.txt|Programs").Message);
        Assert.Equal("Invalid FilterIndex", Assert.Throws<ArgumentException>(() => dialog.FilterIndex = 3).Message);
    }

    [Fact]
    public void PickAFileByClickOrByName()
    {
        OpenFileDialog click = Make(new OpenFileDialogPPC());
        // On the PPC dialog, activating a file accepts it at once with OK.
        Assert.Equal(DialogResult.OK, ui.Run(click, () => Activate(click, "big.txt")));
        Assert.Equal(Path.Combine(root, "big.txt"), click.FileName);

        OpenFileDialog typed = Make(new OpenFileDialog());
        TextBox name = null;
        ui.Answers.Enqueue(DialogResult.OK);
        Assert.Equal(DialogResult.OK, ui.Run(typed, () =>
        {
            name = (TextBox)Ui.Get(typed, "FileNameDisplay");
            name.Text = "none.txt";
            Ui.Click(typed, "MenuAction_Click");
        }, () =>
        {
            // After the missing name the dialog is still open; Enter in the name box then accepts
            // small.txt.
            Assert.True(typed.Visible);
            name.Text = "small.txt";
            Ui.Call(typed, "FileNameDisplay_KeyDown", name, new KeyEventArgs(Keys.Enter));
        }));
        // Only the first name raised a message, worded with the name as it was typed.
        Assert.Equal(new[] { "'none.txt' could not be found.  Make sure that the correct path and file name are given." }, ui.Texts);
        Assert.Equal(Path.Combine(root, "small.txt"), typed.FileName);
    }

    [Fact]
    public void SortEachColumnBothWaysFoldersFirst()
    {
        OpenFileDialog dialog = Make(new OpenFileDialog());
        ui.Run(dialog, () =>
        {
            // Row 3 is big.txt in the starting name order.
            List(dialog).Items[3].Selected = true;
            Ui.Call(dialog, "FolderList_ColumnClick", dialog, new ColumnClickEventArgs(1));
            // The first click on the size column orders files largest first (3000, 10, then 0
            // bytes), while folders stay on top. Afterwards the first row is selected, not
            // big.txt.
            Assert.Equal(new[] { "a dir", "b dir", "big.txt", "small.txt", "app.exe" }, Column(dialog, 0));
            Assert.Equal(new[] { 0 }, List(dialog).SelectedIndices.Cast<int>());
            Ui.Call(dialog, "FolderList_ColumnClick", dialog, new ColumnClickEventArgs(1));
            // A second click on the same column reverses the files to 0, 10, then 3000 bytes.
            Assert.Equal(new[] { "a dir", "b dir", "app.exe", "small.txt", "big.txt" }, Column(dialog, 0));
            Ui.Call(dialog, "FolderList_ColumnClick", dialog, new ColumnClickEventArgs(0));
            // Sorting by name descending reverses the folders as well, but keeps them ahead of the
            // files.
            Assert.Equal(new[] { "b dir", "a dir", "small.txt", "big.txt", "app.exe" }, Column(dialog, 0));
            Ui.Call(dialog, "FolderList_ColumnClick", dialog, new ColumnClickEventArgs(2));
            // Type names sort descending here, so Text Document comes before Application.
            Assert.Equal(new[] { "Folder", "Folder", "Text Document", "Text Document", "Application" }, Column(dialog, 2));
            Activate(dialog, "a dir");
            Ui.Call(dialog, "FolderList_ColumnClick", dialog, new ColumnClickEventArgs(0));
            // Inside a subfolder, ".." stays first whatever the sort.
            Assert.Equal("..", Column(dialog, 0)[0]);
        });
    }

    [Fact]
    public void DetailsAndSmallIconsViews()
    {
        OpenFileDialog dialog = Make(new OpenFileDialog());
        ui.Run(dialog, () =>
        {
            Ui.Click(dialog, "MenuSmallIcon_Click");
            Assert.Equal(View.SmallIcon, List(dialog).View);
            Ui.Click(dialog, "MenuDetails_Click");
            Assert.Equal(View.Details, List(dialog).View);
        });
    }

    [Fact]
    public void NewFolderDeleteRenameRefresh()
    {
        OpenFileDialog dialog = Make(new OpenFileDialog());
        // The folder is read-only, yet the second delete below still removes it.
        File.SetAttributes(Path.Combine(root, "a dir"), FileAttributes.ReadOnly);
        ui.Answers.Enqueue(DialogResult.No);
        ui.Answers.Enqueue(DialogResult.Yes);
        ui.OnDialog = rename =>
        {
            ((TextBox)Ui.Get(rename, "NewFileName")).Text = "renamed.exe";
            Ui.Click(rename, "MenuAction_Click");
        };
        ui.Run(dialog, () =>
        {
            Ui.Click(dialog, "MenuNewFolder_Click");
            Ui.Click(dialog, "MenuNewFolder_Click");
            // A second new folder in the same place is numbered " (2)".
            Assert.Equal(new[] { "a dir", "b dir", "New Folder", "New Folder (2)" }, Column(dialog, 0).Take(4));
            Activate(dialog, "a dir");
            Ui.Click(dialog, "MenuUpFolder_Click");
            // The first delete leaves "a dir" in place, and the second, on row 0, removes it.
            Ui.Click(dialog, "MenuDelete_Click");
        }, () =>
        {
            Assert.True(Directory.Exists(Path.Combine(root, "a dir")));
            List(dialog).Items[0].Selected = true;
            Ui.Click(dialog, "MenuDelete_Click");
        }, () =>
        {
            Assert.False(Directory.Exists(Path.Combine(root, "a dir")));
            Activate(dialog, "b dir");
            Ui.Click(dialog, "MenuUpFolder_Click");
            List(dialog).SelectedIndices.Clear();
            List(dialog).Items.Cast<ListViewItem>().First(i => i.Text == "app.exe").Selected = true;
            // Renaming app.exe through the rename dialog gives renamed.exe.
            Ui.Click(dialog, "MenuRename_Click");
        }, () =>
        {
            Assert.True(File.Exists(Path.Combine(root, "renamed.exe")));
            File.WriteAllText(Path.Combine(root, "new.txt"), "");
            // Reload picks up new.txt, which was written outside the dialog.
            Ui.Click(dialog, "MenuReload_Click");
            // The final list shows the remaining folders, then files by name, with app.exe listed
            // under its new name.
            Assert.Equal(new[] { "b dir", "New Folder", "New Folder (2)", "big.txt", "new.txt", "renamed.exe", "small.txt" }, Column(dialog, 0));
        });
        // Two message texts came up, and the first was the delete question.
        Assert.Equal(2, ui.Texts.Count);
        Assert.StartsWith("Are you sure you want to delete it?", ui.Texts[0]);
    }

    [Fact]
    public void DeleteSelectsTheRowAboveByItsWholeName()
    {
        File.WriteAllText(Path.Combine(root, "ig.txt"), "");
        OpenFileDialog dialog = Make(new OpenFileDialog());
        ui.Answers.Enqueue(DialogResult.Yes);
        ui.Run(dialog, () =>
        {
            List(dialog).Items.Cast<ListViewItem>().First(i => i.Text == "small.txt").Selected = true;
            Ui.Click(dialog, "MenuDelete_Click");
            // The row above small.txt is ig.txt, whose name is also the tail of big.txt, so only a
            // match on the whole name selects it.
            Assert.Equal("ig.txt", List(dialog).SelectedItems[0].Text);
        });
    }

    [Fact]
    public void ARightClickSelectsTheRowWithoutOpeningIt()
    {
        OpenFileDialog dialog = Make(new OpenFileDialogPPC());
        Assert.Equal(DialogResult.OK, ui.Run(dialog, () =>
        {
            // A right-button press before the activation keeps it from choosing the file; after a
            // left-button press, the same activation accepts big.txt.
            Ui.Call(List(dialog), "OnMouseDown", new MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0));
            Activate(dialog, "big.txt");
            Ui.Call(List(dialog), "OnMouseUp", new MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0));
            Assert.Equal(DialogResult.None, dialog.DialogResult);
            Ui.Call(List(dialog), "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0));
            Activate(dialog, "big.txt");
        }));
        Assert.Equal(Path.Combine(root, "big.txt"), dialog.FileName);
    }

    [Fact]
    public void IconsByKindAndPerFile()
    {
        OpenFileDialog dialog = Make(new OpenFileDialog());
        dialog.IconNegative = true;
        ui.Run(dialog, () =>
        {
            ImageList icons = List(dialog).SmallImageList;
            int[] indexes = List(dialog).Items.Cast<ListViewItem>().Select(i => i.ImageIndex).ToArray();
            // Folders share image 0, app.exe has image 8 and both .txt files share image 9, out of
            // 10 images.
            Assert.Equal(new[] { 0, 0, 8, 9, 9 }, indexes);
            Assert.Equal(10, icons.Images.Count);
            // With IconNegative set, the middle pixel of the text file icon reads opaque black.
            Assert.Equal(Color.FromArgb(255, 0, 0, 0), ((Bitmap)icons.Images[9]).GetPixel(8, 8));
        });
    }

    [Fact]
    public void SaveAsAsksBeforeOverwriting()
    {
        SaveFileDialog dialog = (SaveFileDialog)Make(new SaveFileDialogPPC());
        ui.Answers.Enqueue(DialogResult.No);
        ui.Answers.Enqueue(DialogResult.Yes);
        TextBox name = null;
        Assert.Equal(DialogResult.OK, ui.Run(dialog, () =>
        {
            // A save dialog sets both its title and its action menu to Save As.
            Assert.Equal("Save As", dialog.Text);
            Assert.Equal("Save As", ((MenuItem)Ui.Get(dialog, "MenuAction")).Text);
            name = (TextBox)Ui.Get(dialog, "FileNameDisplay");
            name.Text = "small.txt";
            // small.txt exists, so the first action asks before replacing it. The dialog stays
            // open after the first reply, and the second action accepts.
            Ui.Click(dialog, "MenuAction_Click");
        }, () =>
        {
            Assert.True(dialog.Visible);
            Ui.Click(dialog, "MenuAction_Click");
        }));
        // The question came up on each of the two tries, so Distinct leaves one text.
        Assert.Equal(new[] { "A file with this name already exists. Do you want to replace it?" }, ui.Texts.Distinct());
        Assert.Equal(Path.Combine(root, "small.txt"), dialog.FileName);
    }

    [Theory]
    [InlineData("96", 50, 16)]
    [InlineData("192", 100, 32)]
    public void LayoutFollowsTheScreensDpi(string dpi, int nameLeft, int icon)
    {
        // Layout scales with dpi / 96. At 96 the name box starts at 50 with 16-pixel icons; at 192
        // it starts at 100 with 32-pixel icons.
        Environment.SetEnvironmentVariable("COREDLL_DPI", dpi);
        OpenFileDialog dialog = Make(new OpenFileDialog());
        ui.Run(dialog, () =>
        {
            Rectangle name = ((TextBox)Ui.Get(dialog, "FileNameDisplay")).Bounds;
            Assert.Equal(nameLeft, name.Left);
            // The name box stretches to 3 pixels short of the screen's right edge.
            Assert.Equal(Screen.PrimaryScreen.Bounds.Width - nameLeft - 3, name.Width);
            Assert.Equal(new Size(icon, icon), List(dialog).SmallImageList.ImageSize);
        });
    }

    [Fact]
    public void ThePPCListRefreshesItself()
    {
        OpenFileDialog dialog = Make(new OpenFileDialogPPC());
        ui.Answers.Enqueue(DialogResult.Yes);
        ui.Run(dialog, () =>
        {
            // A new folder, a file written into "b dir" from outside and a deletion each show up
            // in the PPC list without a reload call.
            Ui.Wait(() => false, 600);
            Ui.Click(dialog, "MenuNewFolder_Click");
            Assert.True(Ui.Wait(() => Column(dialog, 0).Contains("New Folder"), 5000));
            Activate(dialog, "b dir");
            Ui.Wait(() => false, 600);
            File.WriteAllText(Path.Combine(root, "b dir", "other.txt"), "");
            Assert.True(Ui.Wait(() => Column(dialog, 0).Contains("other.txt"), 5000));
            Ui.Click(dialog, "MenuUpFolder_Click");
            Ui.Wait(() => false, 600);
            List(dialog).SelectedIndices.Clear();
            List(dialog).Items.Cast<ListViewItem>().First(i => i.Text == "New Folder").Selected = true;
            Ui.Click(dialog, "MenuDelete_Click");
        }, () => Assert.True(Ui.Wait(() => !Column(dialog, 0).Contains("New Folder"), 5000)));
    }

    [Fact]
    public void TypeNamesFromTheRegistry()
    {
        File.WriteAllText(Path.Combine(root, "x.unknownext"), "");
        OpenFileDialog dialog = Make(new OpenFileDialog());
        // Skip(2) drops the two folders. .exe reads Application, .txt takes its name from the
        // registry entries written in the constructor, and an extension with no entry reads
        // Unknown Type.
        ui.Run(dialog, () => Assert.Equal(new[] { "Application", "Text Document", "Text Document", "Unknown Type" }, Column(dialog, 2).Skip(2)));
        OpenFileDialog fast = Make(new OpenFileDialog());
        fast.FastSearch = true;
        // With FastSearch set, every file's type reads just File.
        ui.Run(fast, () => Assert.Equal(new[] { "File", "File", "File", "File" }, Column(fast, 2).Skip(2)));
    }
}
