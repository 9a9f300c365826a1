/*
 * A Pocket PC variant of the folder browser adds a context menu on the tree that runs the same New
 * Folder, Refresh, Delete and Rename handlers as the main menu. It also narrows the key handling
 * and uses image 5 for the device root.
 */
using System;
using System.Windows.Forms;

namespace SybeVo.Windows.Forms{
	/// <summary>
	/// 表示をPocketPCに合わせた フォルダブラウザ
	/// </summary>
	public sealed class FolderBrowserDialogPPC:FolderBrowserDialog{
		private System.Windows.Forms.ContextMenu contextMenu1;
		private System.Windows.Forms.MenuItem ContextMenuNewFolder;
		private System.Windows.Forms.MenuItem ContextMenuReload;
		private System.Windows.Forms.MenuItem ContextMenuDelete;
		private System.Windows.Forms.MenuItem ContextMenuRename;

		protected override void InitializeComponent(){
			base.InitializeComponent();
			//
			// FolderList
			//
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
			// 
			// ContextMenuNewFolder
			// 
			this.ContextMenuNewFolder.Text = ls.NewFolder;
			this.ContextMenuNewFolder.Click += new System.EventHandler(this.MenuNewFolder_Click);
			// 
			// ContextMenuReload
			// 
			this.ContextMenuReload.Text = ls.Refresh;
			this.ContextMenuReload.Click += new System.EventHandler(this.MenuReload_Click);
			// 
			// ContextMenuDelete
			// 
			this.ContextMenuDelete.Text = ls.Delete;
			this.ContextMenuDelete.Click += new System.EventHandler(this.MenuDelete_Click);
			// 
			// ContextMenuRename
			// 
			this.ContextMenuRename.Text = ls.Rename;
			this.ContextMenuRename.Click += new System.EventHandler(this.MenuRename_Click);
		}
		/// <summary>
		/// コンストラクタ
		/// </summary>
		public FolderBrowserDialogPPC(){
		}
		#region"FolderBrowserDialogのオーバーライド"
		/// <summary>
		/// ツリービューのキーイベント
		/// </summary>
		/// <param name="sender">objectオブジェクト</param>
		/// <param name="e">KeyEventArgaオブジェクト</param>
		protected override void FolderList_KeyDown(object sender,System.Windows.Forms.KeyEventArgs e){
			// Right is not handled here, and the base handler is not called. Left only resets an
			// open node's icon. It neither collapses the node nor moves to the parent.
			switch(e.KeyCode){

				case Keys.Enter:
					this.DialogResult = System.Windows.Forms.DialogResult.OK;
					break;
				case Keys.Left:
					if(FolderList.SelectedNode.IsExpanded){IconClose(FolderList.SelectedNode);}
					break;
				default:
				break;
			}
		}
		/// <summary>
		///  デバイスに対するアイコンを PocketPC用の物にする。
		/// </summary>
		/// <param name="n">アイコンを変更するテーブルのノード</param>
		protected override void IconDevice(TreeNode n){
			if(!IconVisible)return;
			n.ImageIndex = 5;
			n.SelectedImageIndex = 5;
		}
		#endregion
	}
}
