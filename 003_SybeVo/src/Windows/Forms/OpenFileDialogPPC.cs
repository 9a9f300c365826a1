/*
 * Extends the base open dialog with a context menu on the folder list (new folder, refresh,
 * delete, rename) and a file system watcher on the folder being shown. Each UpdateFolderList call
 * points the watcher at the current Location before the base refresh. Creations, deletions and
 * renames in that folder then trigger further refreshes, at most one per 500 milliseconds. Watcher
 * events start when the form loads. They stop, and the watcher is disposed, only when a close is
 * not cancelled. Delete and rename act on the focused row and choose which name is selected
 * afterwards.
 */
#region Using

using System;
using System.IO;
using System.Windows.Forms;
using SybeVo.WMDevice.Subset;

#endregion Using

namespace SybeVo.Windows.Forms
{
	/// <summary>
	/// Display or save a file or folder
	/// </summary>
	public sealed class OpenFileDialogPPC : SybeVo.Windows.Forms.OpenFileDialog
	{
        /// <summary>
        /// Add the context menu
        /// </summary>
        private System.Windows.Forms.ContextMenu contextMenu1;
        private System.Windows.Forms.MenuItem ContextMenuNewFolder;
        private System.Windows.Forms.MenuItem ContextMenuReload;
        private System.Windows.Forms.MenuItem ContextMenuDelete;
        private System.Windows.Forms.MenuItem ContextMenuRename;

        /// <summary>
        /// The Refresh item uses the inherited MenuReload_Click; New Folder, Delete and Rename go
        /// to the overrides below. Items appear in the order they are added.
        /// </summary>
        protected override void InitializeComponent()
        {
            base.InitializeComponent();

            this.contextMenu1 = new System.Windows.Forms.ContextMenu();
            this.ContextMenuNewFolder = new System.Windows.Forms.MenuItem();
            this.ContextMenuReload = new System.Windows.Forms.MenuItem();
            this.ContextMenuDelete = new System.Windows.Forms.MenuItem();
            this.ContextMenuRename = new System.Windows.Forms.MenuItem();

            this.FolderList.ContextMenu = this.contextMenu1;
            this.contextMenu1.MenuItems.Add(this.ContextMenuNewFolder);
            this.contextMenu1.MenuItems.Add(this.ContextMenuReload);
            this.contextMenu1.MenuItems.Add(this.ContextMenuDelete);
            this.contextMenu1.MenuItems.Add(this.ContextMenuRename);

            this.ContextMenuNewFolder.Text = ls.NewFolder;
            this.ContextMenuNewFolder.Click += new System.EventHandler(this.MenuNewFolder_Click);

            this.ContextMenuReload.Text = ls.Refresh;
            this.ContextMenuReload.Click += new System.EventHandler(this.MenuReload_Click);

            this.ContextMenuDelete.Text = ls.Delete;
            this.ContextMenuDelete.Click += new System.EventHandler(this.MenuDelete_Click);

            this.ContextMenuRename.Text = ls.Rename;
            this.ContextMenuRename.Click += new System.EventHandler(this.MenuRename_Click);
        }

        #region FileSystemWatcher

        /// <summary>
        /// One watcher per dialog, not recursive; its Path is reset on every folder-list refresh.
        /// </summary>
        private OpenNETCF.IO.FileSystemWatcher watcher = new OpenNETCF.IO.FileSystemWatcher();
        /// <summary>
        /// Minimum gap, in milliseconds, between refreshes triggered by watcher events.
        /// </summary>
        private int FileSystemWatcher_AutoUpdateInterval = 500;
        /// <summary>
        /// Starts at construction time, so events in the first 500 ms after the dialog is created
        /// cause no refresh.
        /// </summary>
        private int FileSystemWatcher_AutoUpdateTimer = System.Environment.TickCount;       

        public OpenFileDialogPPC()
        {
            // Watch for the creation, deletion and renaming of files or directories.
            this.watcher.NotifyFilter = OpenNETCF.IO.NotifyFilters.FileName | OpenNETCF.IO.NotifyFilters.DirectoryName;

            this.watcher.Filter = string.Empty;

            // Add event handlers.
            watcher.IncludeSubdirectories = false;
            // Create and delete share one handler; rename needs its own because its delegate type
            // differs.
            this.watcher.Created += new OpenNETCF.IO.FileSystemEventHandler(this.OnChanged);
            this.watcher.Deleted += new OpenNETCF.IO.FileSystemEventHandler(this.OnChanged);
            this.watcher.Renamed += new OpenNETCF.IO.RenamedEventHandler(this.OnRenamed);
        }


        /// <summary>
        /// The watcher follows the folder that the list shows.
        /// </summary>
        protected override void UpdateFolderList()
        {
            this.watcher.Path = fs.Location;
            base.UpdateFolderList();
        }

        private void OnChanged(object source, OpenNETCF.IO.FileSystemEventArgs e)
        {
            // With the timer at 10000, an event at 10400 is dropped (10500 is not below 10400),
            // while one at 10600 refreshes and moves the timer to 10600. Dropped events are not
            // replayed later.
            if (FileSystemWatcher_AutoUpdateTimer + FileSystemWatcher_AutoUpdateInterval < Environment.TickCount)
            {
                this.UpdateFolderList();
                FileSystemWatcher_AutoUpdateTimer = Environment.TickCount;
            }
        }

        private void OnRenamed(object source, OpenNETCF.IO.RenamedEventArgs e)
        {
            // Same throttle and shared timer as OnChanged, so a rename and a create close together
            // produce one refresh.
            if (FileSystemWatcher_AutoUpdateTimer + FileSystemWatcher_AutoUpdateInterval < Environment.TickCount)
            {
                this.UpdateFolderList();
                FileSystemWatcher_AutoUpdateTimer = Environment.TickCount;
            }            
        }

        #endregion

        #region C# Methods Overrides

        /// <summary>
        /// Form Load
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected override void Form_Load(object sender, System.EventArgs e)
        {        
            // Events are enabled at load rather than in the constructor, so no watcher refresh
            // runs before the form loads.
            this.watcher.EnableRaisingEvents = true;
            base.Form_Load(sender, e);
        }

        /// <summary>
        /// Form Closing
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected override void Form_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {            
            base.Form_Closing(sender, e);
            // A close that the base cancelled leaves the dialog open, and its list still refreshing.
            if (e.Cancel) return;

            // Events are switched off before Dispose, so no handler starts a refresh on a form
            // that is closing.
            this.watcher.EnableRaisingEvents = false;
            this.watcher.Dispose();           
        }

        /// <summary>
        /// Form Closed
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected override void Form_Closed(object sender, System.EventArgs e)
        {
            base.Form_Closed(sender, e);            
        }

        /// <summary>
        /// Click for menu
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected override void MenuNewFolder_Click(object sender, System.EventArgs e)
        {
            // When the returned folder's name is a lone separator, nothing is selected; otherwise
            // the new folder becomes the name to auto-select.
            DirectoryInfo newFolder = MakeNewFolder(fs.Location, ls.NewFolder);
            if (!newFolder.Name.Equals(Path.DirectorySeparatorChar.ToString()))
                this.AutoSelectFileName = newFolder.Name;
        }

        /// <summary>
        /// Click for menu
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected override void MenuDelete_Click(object sender, System.EventArgs e)
        {
            // Acts only while the list really has focus and the selected row is not the up-folder
            // row.
            if (!this.FolderList_TrueFocus()) return;
            if (this.FolderList_SelectedItem_IsUpFolder()) return;
            int selIdx = this.FolderList_SelectedIndex;

            FileSystemInfo entry;
            // Files and folders need different FileSystemInfo types for DeleteEntry.
            if (this.FolderList_SelectedItem_IsFile())
                entry = new FileInfo(this.GetSelectedItemPath());
            else
                entry = new DirectoryInfo(this.GetSelectedItemPath());
            // After a delete, the row above is chosen: deleting row 3 selects the text of row 2,
            // while deleting row 0 stays at row 0 through Math.Max. A failed delete puts focus
            // back on the same row.
            if (this.DeleteEntry(ref entry))
                this.AutoSelectFileName = this.FolderList.Items[Math.Max(selIdx - 1, 0)].SubItems[0].Text;
			else
                this.FolderList_SetFocus(selIdx);
        }

        /// <summary>
        /// Click for menu
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected override void MenuRename_Click(object sender, System.EventArgs e)
        {
            if (!this.FolderList_TrueFocus()) return;
            if (this.FolderList_SelectedItem_IsUpFolder()) return;
            int selIdx = this.FolderList_SelectedIndex;


            FileSystemInfo entry;
            if (this.FolderList_SelectedItem_IsFile())
                entry = new FileInfo(this.GetSelectedItemPath());
            else
                entry = new DirectoryInfo(this.GetSelectedItemPath());
            // entry is passed by ref, so after a successful RenameEntry it refers to the renamed
            // item, and its Name is the new one that is selected and shown.
            if (this.RenameEntry(ref entry))
            {
                this.AutoSelectFileName = entry.Name;
                this.FolderList_SelectedText = entry.Name;
            }
            else
                this.FolderList_SetFocus(selIdx);
        }
        #endregion
    }
}
