/*
 * Runs a file-open dialog form on top of FileDialogBase: a name box, a filter combo, a folder
 * label and a ListView that UpdateFolderList fills from fs with a ".." row, then folders, then
 * files matching the chosen pattern. Form_Load sets the start folder and filter, and setting the
 * combo's index starts the first fill. Activating a row enters a folder or picks a file, and the
 * action menu or Enter sets DialogResult OK, which Form_Closing checks before it accepts.
 * AutoSelectFileName names the row to select after the next refill. IconIndexTable maps folder
 * keys and file extensions to SmallIconImage indexes.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Collections;


namespace SybeVo.Windows.Forms
{
    /// <summary>
    /// Subclasses can override the virtual handlers and FileCheck; the protected controls and
    /// FolderList_ helpers let them read and move the list selection.
    /// </summary>
    public class OpenFileDialog : FileDialogBase
    {
        private Label FileNameLabel;
        private Label FileTypeLabel;
        protected TextBox FileNameDisplay;
        private Label FolderNameDisplay;
        protected ListView FolderList;
        protected ComboBox FileTypeSelector;
        /// <summary>
        /// Holds the pattern half of each Filter pair, index-aligned with FileTypeSelector's items,
        /// so the combo's SelectedIndex picks the pattern handed to fs.FileSearchPattern.
        /// </summary>
        protected ArrayList FilterArray = new ArrayList();
        /// <summary>
        /// Keys are the fixed ":folder"-style names from SetDefaultIcon, lower-cased extensions, or
        /// lower-cased full paths for .exe and .lnk files; values are image indexes in
        /// SmallIconImage.
        /// </summary>
        private Hashtable IconIndexTable = new Hashtable();

        private MainMenu mainMenu1;
        private MenuItem MenuUpFolder;
        private MenuItem MenuMenu;
        private MenuItem MenuNewFolder;
        private MenuItem MenuSeparator1;
        private MenuItem MenuReload;
        private MenuItem MenuSeparator2;
        private MenuItem MenuDelete;
        private MenuItem MenuRename;
        private MenuItem MenuSeparator3;
        private MenuItem MenuView;
        private MenuItem MenuDetails;
        private MenuItem MenuSmallIcon;
        private MenuItem MenuSeparator4;
        protected MenuItem MenuAction;
        private MenuItem MenuCancel;

        private string alternativeRootLabel = string.Empty;
        private string fileName = string.Empty;
        private string filter = string.Empty;
        /// <summary>
        /// One-based: Form_Load selects combo item FilterIndex - 1, so the default 1 picks the
        /// first filter pair.
        /// </summary>
        private int filterIndex = 1;
        private string initialDirectory = string.Empty;

        /// <summary>
        /// When true, Form_Load assigns InitialDirectory to fs.RootFolderPath and aborts the dialog
        /// if fs.Location rejects that folder.
        /// </summary>
        public bool InitialDirectoryAsRoot = false;
        /// <summary>
        /// Cleared in Form_Load when the GetFileInfo assembly fails to load; while false, every
        /// file row gets image index 4.
        /// </summary>
        public bool ReadFileIcon = true;
        /// <summary>
        /// When false, UpdateFolderList skips GetFolderList, so neither folder rows nor the ".."
        /// row are added.
        /// </summary>
        public bool ReadFolder = true;

        /// <summary>
        /// Consumed by FolderList_SetAutoFocus, which selects the matching row and then empties it,
        /// but only when the name is longer than one character.
        /// </summary>
        protected string AutoSelectFileName = string.Empty;

        #region

        /// <summary>
        /// SetForm runs once here for the first layout; Form_Load later hooks Resize so the layout
        /// is redone on each resize.
        /// </summary>
        public OpenFileDialog()
        {
            this.MenuAction.Text = ls.Open;

            this.SetForm();
        }

        #endregion

        #region

        public ItemActivation Activation { get { return this.FolderList.Activation; } set { this.FolderList.Activation = value; } }
        public string AlternativeRootLabel
        {
            get { return this.alternativeRootLabel; }
            // Null becomes empty and every directory separator is removed, so "My\Docs" is stored
            // as "MyDocs"; UpdateFolderList shows the label alone at the root and as a prefix to
            // fs.Location elsewhere.
            set
            {
                if (value == null) value = string.Empty;
                value = value.Replace(Path.DirectorySeparatorChar.ToString(), string.Empty);
                this.alternativeRootLabel = value;
            }
        }
        /// <summary>
        /// The new modifier hides the inherited FastSearch, so this value is read from and written
        /// to fs.FastSearch.
        /// </summary>
        public new bool FastSearch { get { return this.fs.FastSearch; } set { this.fs.FastSearch = value; } }
        public string FileName { get { return this.fileName; } set { this.fileName = value; } }
        public string Filter
        {
			
            get { return this.filter; }
            // Value holds "Description|Pattern" pairs: "Text|*.txt|All|*.*" splits into four
            // parts, giving combo items "Text" and "All" and patterns "*.txt" and "*.*".
            set
            {
                string[] filt = value.Split('|');

                // An odd part count throws before anything is cleared, so the previous filter,
                // combo items and patterns stay as they were.
                if (filt.Length % 2 != 0) throw new ArgumentException("Invalid Filter");

                FilterArray.Clear();
                FileTypeSelector.Items.Clear();
                for (int i = 0; i < filt.Length; i += 2)
                {
                    this.FilterArray.Add(filt[i + 1]);
                    this.FileTypeSelector.Items.Add(filt[i]);
                }

                this.filter = value;
            }
        }
        public int FilterIndex
        {
            get { return this.filterIndex; }
            // Values below 1 become 1, and values above the number of loaded pairs throw, so
            // Filter must be set first: with two pairs, 0 is stored as 1 and 3 throws.
            set
            {
                if (value < 1) value = 1;

                if (FilterArray.Count < value)
                    throw new ArgumentException("Invalid FilterIndex");

                this.filterIndex = value;
            }
        }
        public bool FullRowSelect { get { return this.FolderList.FullRowSelect; } set { this.FolderList.FullRowSelect = value; } }
        public string InitialDirectory { get { return this.initialDirectory; } set { this.initialDirectory = value; } }

		#region Form Initialize
        /// <summary>
        /// Builds the controls and menus, parents them to the form and wires every handler. The
        /// list gets five columns: name, size, type and modified, all visible, and a zero-width
        /// "Dummy Size" column. GetFileList fills that fifth column with zero-padded sizes, and
        /// FolderList_ColumnClick sorts on it when the size header is clicked.
        /// </summary>
        protected override void InitializeComponent()
        {
            base.InitializeComponent();
            
            this.FileNameLabel = new Label();
            this.FileTypeLabel = new Label();
            this.FileNameDisplay = new TextBox();
            this.FolderNameDisplay = new Label();
            this.FolderList = new ListView();
            this.FileTypeSelector = new ComboBox();

            this.mainMenu1 = new MainMenu();
            this.MenuUpFolder = new MenuItem();
            this.MenuMenu = new MenuItem();
            this.MenuNewFolder = new MenuItem();
            this.MenuSeparator1 = new MenuItem();
            this.MenuReload = new MenuItem();
            this.MenuSeparator2 = new MenuItem();
            this.MenuDelete = new MenuItem();
            this.MenuRename = new MenuItem();
            this.MenuSeparator3 = new MenuItem();
            this.MenuView = new MenuItem();
            this.MenuDetails = new MenuItem();
            this.MenuSmallIcon = new MenuItem();
            this.MenuSeparator4 = new MenuItem();
            this.MenuAction = new MenuItem();
            this.MenuCancel = new MenuItem();
         
            this.FileTypeSelector.Parent = this;
            this.FolderList.Parent = this;
            this.FolderNameDisplay.Parent = this;
            this.FileNameDisplay.Parent = this;
            this.FileTypeLabel.Parent = this;
            this.FileNameLabel.Parent = this;
            // 
            // FileNameLabel
            //
            this.FileNameLabel.Text = ls.ColHeader_Name;
            this.FileNameLabel.Font = new Font(FontFamily.GenericSansSerif, 9, FontStyle.Regular);
            // 
            // FileNameDisplay
            // 
            this.FileNameDisplay.KeyDown += new KeyEventHandler(this.FileNameDisplay_KeyDown);
            this.FileNameDisplay.Font = new Font(FontFamily.GenericSansSerif, 9, FontStyle.Regular);
            // 
            // FileTypeLabel
            //
            this.FileTypeLabel.Text = ls.ColHeader_Type;
            this.FileTypeLabel.Font = new Font(FontFamily.GenericSansSerif, 9, FontStyle.Regular);
            // 
            // FolderList
            // 
            this.FolderList.Columns.Add(new ColHeader(ls.ColHeader_Name, 120, HorizontalAlignment.Left, true));
            this.FolderList.Columns.Add(new ColHeader(ls.ColHeader_Size, -2, HorizontalAlignment.Right, true)); 
            this.FolderList.Columns.Add(new ColHeader(ls.ColHeader_Type, -2, HorizontalAlignment.Left, true));
            this.FolderList.Columns.Add(new ColHeader(ls.ColHeader_Modified, -2, HorizontalAlignment.Left, true));
            this.FolderList.Columns.Add(new ColHeader("Dummy Size", 0, HorizontalAlignment.Left, true));

            this.FolderList.View = View.Details;
            this.FolderList.Activation = ItemActivation.OneClick;
            this.FolderList.FullRowSelect = true;
            // The device's list holds one selected row; the desktop's would hold several.
            this.FolderList.MultiSelect = false;

            this.FolderList.ItemActivate += new EventHandler(this.FolderList_ItemActivate);
            this.FolderList.MouseDown += new MouseEventHandler(this.FolderList_MouseDown);
            this.FolderList.MouseUp += new MouseEventHandler(this.FolderList_MouseUp);
            this.FolderList.ColumnClick += new ColumnClickEventHandler(this.FolderList_ColumnClick);
            this.FolderList.KeyDown += new KeyEventHandler(this.FolderList_KeyDown);
            this.FolderList.Font = new Font(FontFamily.GenericSansSerif, 9, FontStyle.Regular);
            // 
            // FolderNameDisplay
            // 
            this.FolderNameDisplay.Font = new Font(FontFamily.GenericSansSerif, 9, FontStyle.Regular);
            // 
            // FileTypeSelector
            // 
            this.FileTypeSelector.SelectedIndexChanged += new EventHandler(this.FileTypeSelector_SelectedIndexChanged);
            this.FileTypeSelector.KeyDown += new KeyEventHandler(this.FileTypeSelector_KeyDown);
            this.FileTypeSelector.Font = new Font(FontFamily.GenericSansSerif, 9, FontStyle.Regular);
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.Add(this.MenuUpFolder);
            this.mainMenu1.MenuItems.Add(this.MenuMenu);
            // 
            // MenuUpFolder
            // 
            this.MenuUpFolder.Text = ls.Back;
            this.MenuUpFolder.Click += new EventHandler(this.MenuUpFolder_Click);
            // 
            // MenuMenu
            //
            this.MenuMenu.Text = ls.Menu;
            this.MenuMenu.MenuItems.Add(this.MenuNewFolder);
            this.MenuMenu.MenuItems.Add(this.MenuSeparator1);
            this.MenuMenu.MenuItems.Add(this.MenuReload);
            this.MenuMenu.MenuItems.Add(this.MenuSeparator2);
            this.MenuMenu.MenuItems.Add(this.MenuDelete);
            this.MenuMenu.MenuItems.Add(this.MenuRename);
            this.MenuMenu.MenuItems.Add(this.MenuSeparator3);
            this.MenuMenu.MenuItems.Add(this.MenuView);
            this.MenuMenu.MenuItems.Add(this.MenuSeparator4);
            this.MenuMenu.MenuItems.Add(this.MenuAction);
            this.MenuMenu.MenuItems.Add(this.MenuCancel);
            // 
            // MenuNewFolder
            // 
            this.MenuNewFolder.Text = ls.NewFolder;
            this.MenuNewFolder.Click += new EventHandler(this.MenuNewFolder_Click);
            // 
            // MenuSeparator1
            //
            this.MenuSeparator1.Text = "-";
            // 
            // MenuReload
            // 
            this.MenuReload.Text = ls.Refresh;
            this.MenuReload.Click += new EventHandler(this.MenuReload_Click);
            // 
            // MenuSeparator2
            //
            this.MenuSeparator2.Text = "-";
            // 
            // MenuDelete
            // 
            this.MenuDelete.Text = ls.Delete;
            this.MenuDelete.Click += new EventHandler(this.MenuDelete_Click);
            // 
            // MenuRename
            // 
            this.MenuRename.Text = ls.Rename;
            this.MenuRename.Click += new EventHandler(this.MenuRename_Click);
            // 
            // MenuSeparator3
            //
            this.MenuSeparator3.Text = "-";
            // 
            // MenuView
            //
            this.MenuView.MenuItems.Add(this.MenuDetails);
            this.MenuView.MenuItems.Add(this.MenuSmallIcon);
            this.MenuView.Text = ls.View;
            // 
            // MenuDetails
            //
            this.MenuDetails.Text = ls.Details;
            this.MenuDetails.Click += new EventHandler(this.MenuDetails_Click);
            // 
            // MenuSmallIcon
            //
            this.MenuSmallIcon.Text = ls.SmallIcons;
            this.MenuSmallIcon.Click += new EventHandler(this.MenuSmallIcon_Click);
            // 
            // MenuSeparator4
            //
            this.MenuSeparator4.Text = "-";
            // 
            // MenuAction
            //
            this.MenuAction.Click += new EventHandler(this.MenuAction_Click);
            // 
            // MenuCancel
            //
            this.MenuCancel.Text = ls.Cancel;
            this.MenuCancel.Click += new EventHandler(this.MenuCancel_Click);
            // 
            // OpenFileDialog
            //
            this.Menu = mainMenu1;
            this.Text = ls.Open;
            this.Load += new EventHandler(this.Form_Load);
            this.Closing += new System.ComponentModel.CancelEventHandler(this.Form_Closing);
            this.Closed += new EventHandler(this.Form_Closed);
            this.GotFocus += new EventHandler(this.Form_GotFocus);
        }
        #endregion
        #endregion
        #region Form Event

        /// <summary>
        /// Step order matters: the wait cursor goes up before the slow work, FileName is reduced to
        /// a bare name before it seeds AutoSelectFileName, and the combo index is set only after a
        /// Filter exists.
        /// </summary>
        protected virtual void Form_Load(object sender, EventArgs e)
        {
            this.Resize += new EventHandler(this.Form_Resize);

            // Paints the form before the wait cursor appears and the folder loading starts.
            this.Update();
            Cursor.Current = Cursors.WaitCursor;

            if (this.ReadFileIcon)
            {
                // The assembly is loaded by its simple name "GetFileInfo"; if that fails, icon
                // reading is switched off, so SetFileIcon never calls into SybeVo.GetFileInfo.
                System.Reflection.AssemblyName assembly = new System.Reflection.AssemblyName();
                assembly.Name = "GetFileInfo";

                try { System.Reflection.Assembly.Load(assembly); }
                catch { this.ReadFileIcon = false; }
            }

            this.FileNameLabel.Font = this.Font;
            this.FileNameDisplay.Font = this.Font;
            this.FileTypeLabel.Font = this.Font;
            this.FolderList.Font = this.Font;
            this.FolderNameDisplay.Font = this.Font;
            this.FileTypeSelector.Font = this.Font;

            // "\Docs\a.txt" becomes "a.txt", so the directory part is dropped and the start folder
            // comes only from InitialDirectory.
            this.FileName = Path.GetFileName(this.FileName);
            this.AutoSelectFileName = this.FileName;

            if (this.InitialDirectoryAsRoot)
                this.fs.RootFolderPath = this.InitialDirectory;
            // If assigning Location throws while InitialDirectoryAsRoot is false, the error is
            // swallowed and loading goes on with whatever location fs keeps.
            try { this.fs.Location = this.InitialDirectory; }
            catch
            {
                if (this.InitialDirectoryAsRoot)
                {
                    MessageBox.Show(string.Format(ls.Message_WarningPathNotFound, initialDirectory));
                    this.DialogResult = DialogResult.Abort;
                    this.Close();
                    return;
                }
            }
            // With no Filter set, ls.Ext_AllFiles is applied through the Filter setter, so it must
            // split into an even number of parts too.
            if (FilterArray.Count < 1) this.Filter = ls.Ext_AllFiles;
            if (this.IconVisible)
            {
                this.FolderList.SmallImageList = this.SmallIconImage;
                this.SetDefaultIcon();
            }
            // Changing the combo's index raises SelectedIndexChanged, whose handler sets the
            // search pattern and performs the first list fill.
            this.FileTypeSelector.SelectedIndex = this.FilterIndex - 1;
            this.FileNameDisplay.Text = this.FileName;
        }

        /// <summary>
        /// For OK or None, the name box text joined to fs.Location must pass FileCheck: location
        /// "\Docs" and text "a.txt" are checked as "\Docs\a.txt". A failed check cancels the close
        /// and resets the result to None, so the dialog stays open. Cancel and Abort clear
        /// FileName, and any other result cancels the close.
        /// </summary>
        protected virtual void Form_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (Cursor.Current != Cursors.Default) Cursor.Current = Cursors.Default;
            if (this.DialogResult == DialogResult.OK || this.DialogResult == DialogResult.None)
            {
                string selFile = Path.Combine(fs.Location, this.FileNameDisplay.Text);
                if (!FileCheck(selFile))
                {
                    this.DialogResult = DialogResult.None; e.Cancel = true;
                }
                else this.FileName = selFile;
            }
            else if (this.DialogResult == DialogResult.Cancel)
                this.FileName = "";
            else if (this.DialogResult == DialogResult.Abort)
                this.FileName = "";
            else
                e.Cancel = true;
        }
        /// <summary>
        /// An empty name box or a list with no selected row fails without a message, so a typed
        /// name is accepted only while some row is selected. A missing file shows a warning,
        /// refills the list and selects the name text so it can be retyped.
        /// </summary>
        protected virtual bool FileCheck(string filePath)
        {
            if (this.FileNameDisplay.Text.Equals(string.Empty)) return false;
            else if (!this.FolderList_TrueFocus()) return false;
            else if (!File.Exists(filePath))
            {
                MessageBox.Show(string.Format(ls.Message_WarningPathNotFound, Path.GetFileName(filePath)));
                this.UpdateFolderList();
                this.FileNameDisplay.Focus();
                this.FileNameDisplay.SelectAll();
                return false;
            }
            return true;
        }

        protected virtual void Form_Closed(object sender, EventArgs e) { }
        /// <summary>
        /// Whenever the form gains focus, focus is passed on to the file list.
        /// </summary>
        protected void Form_GotFocus(object sender, EventArgs e)
        {
            this.FolderList.Focus();
        }
        protected void Form_Resize(object sender, EventArgs e)
        {
            this.SetForm();
        }

        #endregion
        #region Form Control Event

        /// <summary>
        /// With DisplayExpand 1 on a screen 240 wide, fileNameW is 240 - 50 - 3 = 187, so the name
        /// box spans x 50 to 237. The folder label's bottom is 52 + 17 = 69, so the list starts at
        /// 73 and takes the working height minus 73 minus ToolBarHeight.
        /// </summary>
        protected void SetForm()
        {
            // Each layout pass also reapplies the row selection, which consumes a pending
            // AutoSelectFileName.
            this.FolderList_SetAutoFocus();

            int sBoundsW = Screen.PrimaryScreen.Bounds.Width;
            int sWorkingAreaH = Screen.PrimaryScreen.WorkingArea.Height;

            int fileNameW = sBoundsW - (DisplayExpand*50) - 3;

            this.ClientSize = new Size(sBoundsW, sWorkingAreaH);

            this.FileNameLabel.Bounds = new Rectangle(DisplayExpand*3, DisplayExpand*5,DisplayExpand*45, DisplayExpand*19);
            this.FileTypeLabel.Bounds = new Rectangle(DisplayExpand*3, DisplayExpand*29, DisplayExpand*45, DisplayExpand*19);
            this.FileNameDisplay.Bounds = new Rectangle(DisplayExpand*50, DisplayExpand*3, fileNameW, DisplayExpand*22);
            this.FileTypeSelector.Bounds = new Rectangle(DisplayExpand*50, DisplayExpand*27, fileNameW, DisplayExpand*22);

            this.FolderNameDisplay.Bounds = new Rectangle(DisplayExpand*3, DisplayExpand * 52, sBoundsW - DisplayExpand*3 - DisplayExpand*3, DisplayExpand*17);
            this.FolderList.Bounds = new Rectangle(0, this.FolderNameDisplay.Bottom + DisplayExpand*4, sBoundsW,
                sWorkingAreaH - this.FolderNameDisplay.Bottom - DisplayExpand*4 - this.ToolBarHeight);
        }

        /// <summary>
        /// The combo index picks the pattern at the same index in FilterArray, and the list is then
        /// refilled with that pattern.
        /// </summary>
        protected virtual void FileTypeSelector_SelectedIndexChanged(object sender, EventArgs e)
        {
            fs.FileSearchPattern = FilterArray[this.FileTypeSelector.SelectedIndex].ToString();
            this.UpdateFolderList();
        }
        protected void MenuUpFolder_Click(object sender, EventArgs e)
        {
            this.UpFolder();
        }
        /// <summary>
        /// Setting DialogResult closes the dialog, which runs Form_Closing's validation of the name
        /// box.
        /// </summary>
        protected virtual void MenuAction_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.OK;
        }
        protected void MenuCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
        }
        /// <summary>
        /// When the returned folder's Name is not a lone separator, that name becomes
        /// AutoSelectFileName, so the refill selects the new folder.
        /// </summary>
        protected virtual void MenuNewFolder_Click(object sender, EventArgs e)
        {
            DirectoryInfo newFold = this.MakeNewFolder(fs.Location, ls.NewFolder);

            if (!newFold.Name.Equals(Path.DirectorySeparatorChar.ToString()))
                this.AutoSelectFileName = newFold.Name;

            this.UpdateFolderList();
        }
        protected void MenuReload_Click(object sender, EventArgs e)
        {
            this.UpdateFolderList();
        }
        /// <summary>
        /// Needs a selected row other than "..", and the size column decides whether a FileInfo or
        /// a DirectoryInfo is built. After a successful delete, the row above the old position is
        /// selected: deleting row 3 selects what is now row 2, and row 0 stays at 0. After a
        /// failure, the original row is selected again.
        /// </summary>
        protected virtual void MenuDelete_Click(object sender, EventArgs e)
        {
            if (!this.FolderList_TrueFocus()) return;
            if (this.FolderList_SelectedItem_IsUpFolder()) return;

            // Taken before the refill, because the refill clears the list and its selection.
            int defaultIndex = this.FolderList_SelectedIndex;

            FileSystemInfo delItem;
            if (this.FolderList_SelectedItem_IsFile()) delItem = new FileInfo(this.GetSelectedItemPath());
            else delItem = new DirectoryInfo(this.GetSelectedItemPath());

            if (this.DeleteEntry(ref delItem))
            {
                this.UpdateFolderList();
                if (this.FolderList.Items.Count > 0)
                    this.AutoSelectFileName = this.FolderList.Items[Math.Max(defaultIndex - 1, 0)].SubItems[0].Text;
                this.FolderList_SetAutoFocus();
            }
            else this.FolderList_SetFocus(defaultIndex);
        }
        /// <summary>
        /// RenameEntry takes the item by ref, so renItem.Name is read after the call and becomes
        /// AutoSelectFileName; the refill selects that row, and the row's first column is then set
        /// to the same name.
        /// </summary>
        protected virtual void MenuRename_Click(object sender, EventArgs e)
        {
            if (!this.FolderList_TrueFocus()) return;
            if (this.FolderList_SelectedItem_IsUpFolder()) return;

            int defaultIndex = this.FolderList_SelectedIndex;

            FileSystemInfo renItem;
            if (this.FolderList_SelectedItem_IsFile()) renItem = new FileInfo(this.GetSelectedItemPath());
            else renItem = new DirectoryInfo(this.GetSelectedItemPath());

            if (this.RenameEntry(ref renItem))
            {
                this.AutoSelectFileName = renItem.Name;
                this.UpdateFolderList();
                this.FolderList_SelectedText = renItem.Name;
            }
            else this.FolderList_SetFocus(defaultIndex);

        }

        private void MenuDetails_Click(object sender, EventArgs e)
        {
            this.FolderList.View = View.Details;
        }
        private void MenuSmallIcon_Click(object sender, EventArgs e)
        {
            this.FolderList.View = View.SmallIcon;
        }
        /// <summary>
        /// Up and Down hand focus to the list, and Enter acts like the action menu, setting
        /// DialogResult OK.
        /// </summary>
        private void FileNameDisplay_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.KeyCode)
            {
                case Keys.Up:
                case Keys.Down:
                    this.FolderList.Focus();
                    break;
                case Keys.Enter:
                    MenuAction_Click(sender, e);
                    break;
            }
        }
        private void FileTypeSelector_KeyDown(object sender, KeyEventArgs e) { }
        /// <summary>
        /// Backspace goes up a folder even with nothing selected; the other keys need a selection.
        /// Up on the first row or Down on the last row moves focus to the name box, and Down also
        /// puts the caret at the end of its text.
        /// </summary>
        private void FolderList_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode.Equals(Keys.Back))
            {
                this.UpFolder();
            }
            else
            {
                if (!this.FolderList_TrueFocus()) return;

                if (e.KeyCode.Equals(Keys.Up) & this.FolderList_FocusTop())
                {
                    this.FileNameDisplay.Focus();
                }
                else if (e.KeyCode.Equals(Keys.Down) & this.FolderList_FocusBottom())
                {
                    this.FileNameDisplay.Focus();
                    this.FileNameDisplay.Select(this.FileNameDisplay.Text.Length, this.FileNameDisplay.Text.Length);
                }
            }
        }
        /// <summary>
        /// On the device tap-and-hold selects a row and opens the context menu without opening the
        /// row; the desktop's list also activates the row for the right button, before its MouseUp.
        /// </summary>
        private bool rightButtonDown = false;
        private void FolderList_MouseDown(object sender, MouseEventArgs e)
        {
            this.rightButtonDown = e.Button == MouseButtons.Right;
        }
        private void FolderList_MouseUp(object sender, MouseEventArgs e)
        {
            this.rightButtonDown = false;
        }
        /// <summary>
        /// A selection is required, and activation during a right-button press is ignored. The ".."
        /// row goes up a folder, a folder row is appended to the current location, and a file row
        /// copies its name to the name box and sets OK, which Form_Closing then validates.
        /// </summary>
        protected virtual void FolderList_ItemActivate(object sender, EventArgs e)
        {
            if (!this.FolderList_TrueFocus() || this.rightButtonDown) return;

            // Click Shortcut [..]
            if (this.FolderList_SelectedItem_IsUpFolder())
            {
                this.UpFolder();
                this.UpdateFolderList();
            }
            // Click Folder
            else if (this.FolderList_SelectedItem_IsFolder())
            {
                if (this.LocationChange(this.FolderList_SelectedText, true))
                    this.UpdateFolderList();
            }
            // Click File
            else
            {
                this.FileNameDisplay.Text = this.FolderList_SelectedText;
                this.DialogResult = DialogResult.OK;
            }
        }
        /// <summary>
        /// Maps columns 0 to 3 to fs.SortKey, flips fs.Sorting and then refills the list from fs
        /// instead of reordering the existing rows.
        /// </summary>
        private void FolderList_ColumnClick2(object sender, ColumnClickEventArgs e)
        {
            switch (e.Column)
            {
                case 0: fs.SortKey = SortKeyType.Name; break;
                case 1: fs.SortKey = SortKeyType.Size; break;
                case 2: fs.SortKey = SortKeyType.Ext; break;
                case 3: fs.SortKey = SortKeyType.Date; break;
            }
            if (this.fs.Sorting == SortingType.Ascending)
                this.fs.Sorting = SortingType.Descending;
            else
                this.fs.Sorting = SortingType.Ascending;

            this.UpdateFolderList();
        }
        /// <summary>
        /// Sets fs.SortKey and flips fs.Sorting, but the visible order comes from SortItems
        /// reordering the current rows. A click on the size column sorts by hidden column 4, whose
        /// zero-padded text sorts like numbers: "0000000999" comes before "0000001000", while plain
        /// "999" would sort after "1000".
        /// </summary>
        private void FolderList_ColumnClick(object sender, ColumnClickEventArgs e)
        {
            this.FolderList.BeginUpdate();
            Cursor.Current = Cursors.WaitCursor;

            switch (e.Column)
            {
                case 0: fs.SortKey = SortKeyType.Name; break;
                case 1: fs.SortKey = SortKeyType.Size; break;
                case 2: fs.SortKey = SortKeyType.Ext; break;
                case 3: fs.SortKey = SortKeyType.Date; break;
            }
            if (this.fs.Sorting == SortingType.Ascending)
                this.fs.Sorting = SortingType.Descending;
            else
                this.fs.Sorting = SortingType.Ascending;

            if (e.Column.Equals(1)) this.SortItems(new ColumnClickEventArgs(4));
            else this.SortItems(e);

            this.FolderList_SetAutoFocus();

            Cursor.Current = Cursors.Default;
            this.FolderList.EndUpdate();
        }
        /// <summary>
        /// Each column header keeps its own ascending flag and flips it on every click. The ".."
        /// row is left out of the sort and added back first, and folders always come before files
        /// in either direction.
        /// </summary>
        private void SortItems(ColumnClickEventArgs e)
        {
            // The cast holds because InitializeComponent adds only ColHeader columns.
            ColHeader lvSortColHeader = (ColHeader)this.FolderList.Columns[e.Column];
            lvSortColHeader.ascending = !lvSortColHeader.ascending;

            ArrayList sortFolder = new ArrayList();
            ArrayList sortFile = new ArrayList();
            for (int i = 0; i < FolderList.Items.Count; i++)
            {
                if (this.FolderList_SelectedItem_IsUpFolder(i)) continue;
                if (this.FolderList_SelectedItem_IsFolder(i)) sortFolder.Add(new SortWrapper(this.FolderList.Items[i], e.Column));
                else sortFile.Add(new SortWrapper(this.FolderList.Items[i], e.Column));
            }
            sortFolder.Sort(0, sortFolder.Count, new SortWrapper.SortComparer(lvSortColHeader.ascending));
            sortFile.Sort(0, sortFile.Count, new SortWrapper.SortComparer(lvSortColHeader.ascending));

            this.FolderList.Items.Clear();
            this.FolderList_AddUpFolder();
            for (int i = 0; i < sortFolder.Count; i++)
                this.FolderList.Items.Add(((SortWrapper)sortFolder[i]).sortItem);
            for (int i = 0; i < sortFile.Count; i++)
                this.FolderList.Items.Add(((SortWrapper)sortFile[i]).sortItem);
        }

        #endregion
        #region Other
		
        /// <summary>
        /// Returns true when the new location was assigned. If the assignment throws, the method
        /// falls back to UpFolder and returns that result.
        /// </summary>
        protected bool LocationChange(string newFolder, bool appendPath)
        {
			
            try
            {
                if (appendPath) 
                    fs.Location = Path.Combine(fs.Location, newFolder);
                else 
                    fs.Location = newFolder;
            }
            catch { return this.UpFolder(); }

            return true;
        }
        /// <summary>
        /// Refills the list and returns true only when fs.UpFolder reports success; an exception
        /// leads to another UpFolder call.
        /// </summary>
        protected bool UpFolder()
        {
            try
            {
                if (fs.UpFolder()) { UpdateFolderList(); return true; }
                return false;
            }
            catch { return UpFolder(); }
        }

        /// <summary>
        /// Rebuilds the rows inside BeginUpdate and EndUpdate: folders when ReadFolder is set, then
        /// files. A failed read at the root shows a warning, sets Abort and returns; a failed read
        /// elsewhere goes up one folder.
        /// </summary>
        protected virtual void UpdateFolderList()
        {
            FolderList.BeginUpdate();
            Cursor.Current = Cursors.WaitCursor;
            FolderList.Items.Clear();

            try
            {
                if (this.ReadFolder) this.GetFolderList();
                this.GetFileList();
            }
            catch
            {
                if (this.fs.IsNowRootFolder())
                {
                    MessageBox.Show(string.Format(ls.Message_WarningPathNotFound, fs.Location));
                    this.DialogResult = DialogResult.Abort;
                    return;
                }
                else UpFolder();
            }

            // With label "Card", the root shows "Card" and location "\Docs" shows "Card\Docs";
            // with no label, the root shows DefaultDeviceName and other folders show the bare
            // location.
            if (fs.IsNowRootFolder())
            {
                if (this.AlternativeRootLabel.Length < 1)
                    FolderNameDisplay.Text = DefaultDeviceName;
                else
                    FolderNameDisplay.Text = this.AlternativeRootLabel;
            }
            else
            {
                if (this.AlternativeRootLabel.Length < 1)
                    FolderNameDisplay.Text = fs.Location;
                else
                    FolderNameDisplay.Text = this.AlternativeRootLabel + fs.Location;
            }

            // Column 0 is scaled by DisplayExpand, and the next three are set back to the
            // ListView's -2 autosize width; the hidden column 4 is left at zero.
            FolderList.Columns[0].Width = DisplayExpand * 120;
            FolderList.Columns[1].Width = -2;
            FolderList.Columns[2].Width = -2;
            FolderList.Columns[3].Width = -2;

            // The up menu is disabled at the root, matching FolderList_AddUpFolder, which adds no
            // ".." row there.
            if (fs.IsNowRootFolder())
                MenuUpFolder.Enabled = false;
            else
                MenuUpFolder.Enabled = true;

            Cursor.Current = Cursors.Default;
            FolderList.EndUpdate();
            this.FolderList_SetAutoFocus();
        }
        /// <summary>
        /// The ".." row has an empty size column, so IsFolder is also true for it; callers
        /// therefore test IsUpFolder before IsFolder. Image 1 is the ":folderopen" entry.
        /// </summary>
        private void FolderList_AddUpFolder()
        {
            if (!this.fs.IsNowRootFolder())
            {
                FolderList.Items.Add(new ListViewItem(new string[] { "..", 
                string.Empty, string.Empty, string.Empty }));
                if (this.IconVisible)
                    FolderList.Items[FolderList.Items.Count - 1].ImageIndex = 1;
            }
        }
        /// <summary>
        /// A GetFolder failure shows a warning and throws a plain Exception, which
        /// UpdateFolderList's catch handles. Each fs entry gets the folder type text and a row
        /// whose empty size column marks it as a folder. fs is cleared once the rows are built.
        /// </summary>
        private void GetFolderList()
        {
            try { fs.GetFolder(); }
            catch
            {
                MessageBox.Show(string.Format(ls.Message_WarningPathNotFound, fs.Location));
                throw new Exception();
            }
            this.FolderList_AddUpFolder();

            for (int i = 0; i < fs.Count; i++)
            {
                ((Entry)fs[i]).ExtType = ls.FileType_Folder;

                FolderList.Items.Add(new ListViewItem(new string[] {(((Entry)fs[i]).Name), 
                    string.Empty, (((Entry)fs[i]).ExtType), 
                    string.Format("{0} {1}",((Entry)fs[i]).Date.ToShortDateString(), 
                    ((Entry)fs[i]).Date.ToShortTimeString()), 
                    string.Empty}));

                if (this.IconVisible)
                    FolderList.Items[FolderList.Items.Count - 1].ImageIndex = SetFolderIcon((Entry)fs[i]);
            }

            fs.Clear();
        }
        /// <summary>
        /// Failures show a warning and rethrow, as in GetFolderList. Only a non-empty SizeString
        /// makes a row count as a file. Column 4 gets the size padded to ten digits, so 1234
        /// becomes "0000001234" for sorting.
        /// </summary>
        private void GetFileList()
        {

			
            try { fs.GetFile(); }
            catch
            {
                MessageBox.Show(string.Format(ls.Message_WarningPathNotFound, fs.Location));
                throw new Exception();
            }
            for (int i = 0; i < fs.Count; i++)
            {
                FolderList.Items.Add(new ListViewItem(new string[] {(((Entry)fs[i]).Name),
                    (((Entry)fs[i]).SizeString),
                    (((Entry)fs[i]).ExtType), 
                    string.Format("{0} {1}",((Entry)fs[i]).Date.ToShortDateString(), ((Entry)fs[i]).Date.ToShortTimeString()),
                    string.Format("{0,10:D10}",((Entry)fs[i]).Size)}));

                // Without icon reading, files get index 4, the ":file" image.
                if (this.IconVisible)
                {
                    if (this.ReadFileIcon)
                        FolderList.Items[FolderList.Items.Count - 1].ImageIndex = SetFileIcon((Entry)fs[i]);
                    else
                        FolderList.Items[FolderList.Items.Count - 1].ImageIndex = 4;
                }
            }

            fs.Clear();
        }

        /// <summary>
        /// True when any row is selected, whether or not the list has keyboard focus.
        /// </summary>
        protected bool FolderList_TrueFocus()
        {
            if (this.FolderList.SelectedIndices.Count > 0) return true;
            return false;
        }
        protected bool FolderList_SelectedItem_IsFolder() { return this.FolderList_SelectedItem_IsFolder(this.FolderList_SelectedIndex); }
        /// <summary>
        /// An empty size column means a folder; this includes the ".." row.
        /// </summary>
        protected bool FolderList_SelectedItem_IsFolder(int index)
        {
            if (this.FolderList.Items[index].SubItems[1].Text == string.Empty) return true;
            return false;
        }
        protected bool FolderList_SelectedItem_IsFile() { return this.FolderList_SelectedItem_IsFile(this.FolderList_SelectedIndex); }
        protected bool FolderList_SelectedItem_IsFile(int index)
        {
            if (this.FolderList.Items[index].SubItems[1].Text != string.Empty) return true;
            return false;
        }
        protected bool FolderList_SelectedItem_IsUpFolder() { return this.FolderList_SelectedItem_IsUpFolder(this.FolderList_SelectedIndex); }
        protected bool FolderList_SelectedItem_IsUpFolder(int index)
        {
            if (this.FolderList.Items[index].SubItems[0].Text == "..") return true;
            return false;
        }
        /// <summary>
        /// True on row 0; used with Up to leave the list for the name box.
        /// </summary>
        protected bool FolderList_FocusTop()
        {
            if (this.FolderList_SelectedIndex < 1) return true;
            return false;
        }
        /// <summary>
        /// With 5 rows, index 4 gives true; used with Down to leave the list.
        /// </summary>
        protected bool FolderList_FocusBottom()
        {
            if (this.FolderList_SelectedIndex >= this.FolderList.Items.Count - 1) return true;
            return false;
        }
        /// <summary>
        /// Reads the first selected index, so a selection must exist; callers check
        /// FolderList_TrueFocus first.
        /// </summary>
        protected int FolderList_SelectedIndex { get { return this.FolderList.SelectedIndices[0]; } }
        /// <summary>
        /// The getter returns an empty string when nothing is selected. The setter changes only the
        /// displayed name of the selected row.
        /// </summary>
        protected string FolderList_SelectedText
        {
            get
            {
                if (!this.FolderList_TrueFocus()) return string.Empty;
                return this.FolderList.Items[this.FolderList_SelectedIndex].SubItems[0].Text;
            }
            set
            {
                this.FolderList.Items[this.FolderList_SelectedIndex].SubItems[0].Text = value;
            }
        }
        /// <summary>
        /// Clamps the index to the list: 7 with five rows becomes 4, and -3 becomes 0. An empty
        /// list returns without selecting anything.
        /// </summary>
        protected void FolderList_SetFocus(int index)
        {
            if (index < 0) index = 0;
            if (index > this.FolderList.Items.Count - 1)
                index = this.FolderList.Items.Count - 1;
            if (this.FolderList.Items.Count < 1) return;

            this.FolderList.Focus();
            this.FolderList.EnsureVisible(index);
            this.FolderList.Items[index].Selected = true;
            this.FolderList.Items[index].Focused = true;
        }
        protected void FolderList_SetAutoFocus() { this.FolderList_SetAutoFocus(this.AutoSelectFileName); }
        /// <summary>
        /// First choice is the pending name, if longer than one character, and it is then cleared;
        /// next is the name box text; otherwise row 0. A name that matches no row also ends on row
        /// 0.
        /// </summary>
        protected void FolderList_SetAutoFocus(string selectFilename)
        {
            if (selectFilename.Length > 1)
            {
                this.FolderList_SetFocus(this.FolderList_GetFocusIndex(selectFilename));
                this.AutoSelectFileName = string.Empty;
            }
            else if (FileNameDisplay.Text != string.Empty)
                this.FolderList_SetFocus(this.FolderList_GetFocusIndex(FileNameDisplay.Text));
            else
                this.FolderList_SetFocus(0);
        }
        /// <summary>
        /// Because the name is escaped, "a.txt" matches only "A.TXT"-style names and not "abtxt".
        /// </summary>
        protected int FolderList_GetFocusIndex(string entryName)
        {
            for (int i = 0; i < this.FolderList.Items.Count; i++)
            {
                // The escaped name must match the whole entry name, ignoring case. When nothing
                // matches, row 0 is returned.
                if (System.Text.RegularExpressions.Regex.IsMatch(
                    this.FolderList.Items[i].SubItems[0].Text, string.Format("^{0}$", System.Text.RegularExpressions.Regex.Escape(entryName)),
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                {
                    return i;
                }
            }
            return 0;
        }
        /// <summary>
        /// Joins fs.Location with the selected row's name; with nothing selected the name is empty,
        /// so the location itself is returned.
        /// </summary>
        protected string GetSelectedItemPath()
        {
            return Path.Combine(this.fs.Location, this.FolderList_SelectedText);
        }
		
        /// <summary>
        /// Fixed keys cover indexes 0 to 4, which SetFolderIcon, FolderList_AddUpFolder and
        /// GetFileList also use as literal numbers.
        /// </summary>
        protected override void SetDefaultIcon()
        {
            base.SetDefaultIcon();

            IconIndexTable[":folder"] = 0;
            IconIndexTable[":folderopen"] = 1;
            IconIndexTable[":tmpfolder"] = 2;
            IconIndexTable[":sysfolder"] = 3;
            IconIndexTable[":file"] = 4;
        }

        /// <summary>
        /// Temporary is tested before System, so a folder with both attributes gets 2.
        /// </summary>
        private int SetFolderIcon(Entry e)
        {
            if ((e.Attributes & System.IO.FileAttributes.Temporary) == System.IO.FileAttributes.Temporary)
                return 2;
            if ((e.Attributes & System.IO.FileAttributes.System) == System.IO.FileAttributes.System)
                return 3;
            return 0;
        }
        /// <summary>
        /// .exe and .lnk files are cached by their full path and all other files by extension, both
        /// lower-cased: "Notes.TXT" shares the ".txt" entry. An unseen key gets a newly added image
        /// whose index is Count - 1, so with five images the new index is 5.
        /// </summary>
        private int SetFileIcon(Entry e)
        {
            if (!this.ReadFileIcon) return 4;

            string ext = string.Empty;
            if (e.Extension.ToLower() == ".exe" || e.Extension.ToLower() == ".lnk")
                ext = e.FullName;
            else
                ext = e.Extension;
            ext = ext.ToLower();

            if (IconIndexTable.ContainsKey(ext))
                return (int)IconIndexTable[ext];
            else
            {
                SmallIconImage.Images.Add(SybeVo.GetFileInfo.SHFileIcon.GetFileIcon(
                    e.FullName, SybeVo.GetFileInfo.SHFileInfo.FILEATT.Unknown,
                    SybeVo.GetFileInfo.SHFileInfo.SHGFI.SmallIcon | SybeVo.GetFileInfo.SHFileInfo.SHGFI.UseFileAttributes, false, IconNegative));
                IconIndexTable[ext] = SmallIconImage.Images.Count - 1;
                return (int)IconIndexTable[ext];
            }
        }
        #endregion
    }
}
