/*
 * A folder picker built on FileDialogBase shows the file system as a tree with one top-level node,
 * labelled AlternativeRootLabel or the device name, which stands either for the file system root
 * or, with SelectedPathAsRoot, for SelectedPath. Form_Load creates that node with a placeholder
 * child and expands it. Each expansion raises FolderList_BeforeExpand, which rebuilds that node's
 * children from the disk. PathReplace maps any node back to a path, and every menu action relies
 * on it. Form_Closing uses it to write the chosen folder into SelectedPath.
 */
using System;
using System.IO;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Imaging;
using System.Text.RegularExpressions;

namespace SybeVo.Windows.Forms{
	/// <summary>
	/// 可以対応広いフォルダブラウザ
	/// </summary>
	public class FolderBrowserDialog:FileDialogBase{
		protected System.Windows.Forms.TreeView FolderList;
		private System.Windows.Forms.MainMenu mainMenu1;
		private System.Windows.Forms.MenuItem MenuAction;
		private System.Windows.Forms.MenuItem MenuMenu;
		private System.Windows.Forms.MenuItem MenuNewFolder;
		private System.Windows.Forms.MenuItem MenuSeparator1;
		private System.Windows.Forms.MenuItem MenuReload;
		private System.Windows.Forms.MenuItem MenuSeparator2;
		private System.Windows.Forms.MenuItem MenuDelete;
		private System.Windows.Forms.MenuItem MenuRename;
		private System.Windows.Forms.MenuItem MenuSeparator3;
		private System.Windows.Forms.MenuItem MenuCancel;

		/// <summary>
		/// Creates the tree and a two-entry main menu: Select, and a Menu submenu whose items call
		/// the handlers below. Items with the text "-" are separators. Load, Closing and GotFocus
		/// are hooked here, so Form_Load can rely on FolderList existing.
		/// </summary>
		protected override void InitializeComponent(){
			base.InitializeComponent();
			//
			// FolderList
			//
			this.FolderList = new System.Windows.Forms.TreeView();
			this.FolderList.Parent = this;
			//
			// mainMenu1
			//
			this.mainMenu1 = new System.Windows.Forms.MainMenu();
			this.MenuAction = new System.Windows.Forms.MenuItem();
			this.MenuMenu = new System.Windows.Forms.MenuItem();
			this.MenuNewFolder = new System.Windows.Forms.MenuItem();
			this.MenuSeparator1 = new System.Windows.Forms.MenuItem();
			this.MenuReload = new System.Windows.Forms.MenuItem();
			this.MenuSeparator2 = new System.Windows.Forms.MenuItem();
			this.MenuDelete = new System.Windows.Forms.MenuItem();
			this.MenuRename = new System.Windows.Forms.MenuItem();
			this.MenuSeparator3 = new System.Windows.Forms.MenuItem();
			this.MenuCancel = new System.Windows.Forms.MenuItem();
			this.mainMenu1.MenuItems.Add(this.MenuAction);
			this.mainMenu1.MenuItems.Add(this.MenuMenu);
			this.FolderList.BeforeExpand += new System.Windows.Forms.TreeViewCancelEventHandler(this.FolderList_BeforeExpand);
			this.FolderList.KeyDown += new System.Windows.Forms.KeyEventHandler(this.FolderList_KeyDown);
			this.FolderList.Font = new System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 9F, System.Drawing.FontStyle.Regular);
			this.MenuAction.Text = ls.Select;
			this.MenuAction.Click += new System.EventHandler(this.MenuAction_Click);
			this.MenuMenu.Text = ls.Menu;
			this.MenuMenu.MenuItems.Add(this.MenuNewFolder);
			this.MenuMenu.MenuItems.Add(this.MenuSeparator1);
			this.MenuMenu.MenuItems.Add(this.MenuReload);
			this.MenuMenu.MenuItems.Add(this.MenuSeparator2);
			this.MenuMenu.MenuItems.Add(this.MenuDelete);
			this.MenuMenu.MenuItems.Add(this.MenuRename);
			this.MenuMenu.MenuItems.Add(this.MenuSeparator3);
			this.MenuMenu.MenuItems.Add(this.MenuCancel);
			this.MenuNewFolder.Text = ls.NewFolder;
			this.MenuNewFolder.Click += new System.EventHandler(this.MenuNewFolder_Click);
			this.MenuSeparator1.Text = "-";
			this.MenuReload.Text = ls.Refresh;
			this.MenuReload.Click += new System.EventHandler(this.MenuReload_Click);
			this.MenuSeparator2.Text = "-";
			this.MenuDelete.Text = ls.Delete;
			this.MenuDelete.Click += new System.EventHandler(this.MenuDelete_Click);
			this.MenuRename.Text = ls.Rename;
			this.MenuRename.Click += new System.EventHandler(this.MenuRename_Click);
			this.MenuSeparator3.Text = "-";
			this.MenuCancel.Text = ls.Cancel;
			this.MenuCancel.Click += new System.EventHandler(this.MenuCancel_Click);
			this.Menu = this.mainMenu1;
			//
			// FolderBrowse
			//
			this.Text = ls.Select;
			this.Load += new System.EventHandler(this.Form_Load);
			this.Closing += new System.ComponentModel.CancelEventHandler(this.Form_Closing);
			this.GotFocus += new System.EventHandler(this.Form_GotFocus);
		}
		/// <summary>
		/// The setter removes every directory separator, so "\Storage Card\" is stored as "Storage
		/// Card".
		/// </summary>
		private string alternativeRootLabel=string.Empty;
		private string selectedPath="";
		/// <summary>
		/// When true, the tree is rooted at SelectedPath, which must exist or Form_Load warns and
		/// aborts with DialogResult.Abort.
		/// </summary>
		public bool SelectedPathAsRoot=false;

		/// <summary>
		/// The disk path the root node stands for. Form_Load sets it, and PathReplace and
		/// FocusToInitialFolder read it.
		/// </summary>
		private string internalRootPath=string.Empty;
		private string internalRootLabel=string.Empty;

		/// <summary>
		/// FolderBrowserダイアログの新しいインスタンスを初期化します。
		/// </summary>
		public FolderBrowserDialog(){
			// Sizes the form and tree to the primary screen. Form_Resize repeats this on every
			// resize.
			SetForm();
		}
		
		#region "プロパティ"
		/// <summary>
		/// デフォルトのデバイスノード代わりに表示する文字列を得る、または設定する。
		/// </summary>
		public string AlternativeRootLabel{
			get{
				return this.alternativeRootLabel;
			}
			set{
				if(value == null){
					value = string.Empty;
				}
				this.alternativeRootLabel = value.Replace(Path.DirectorySeparatorChar.ToString(), string.Empty);
			}
		}

		/// <summary>
		/// 選択したフォルダーのパスを得る、または設定する。
		/// </summary>
		public string SelectedPath{
			get{
				return this.selectedPath;
			}
			set{
				if(value == null){
					value = string.Empty;
				}
				// Values set here go through the same helper that PathReplace ends with, so the
				// path written back at closing is normalized the same way.
				value = FolderSearch.RemoveLastDirectorySeparatorChar(value);
				this.selectedPath = value;
			}
		}
		/// <summary>
		/// フォルダー表示に使用する設定値。
		/// </summary>
		protected string InternalRootPath{
			get{
				return this.internalRootPath;
			}
			set{
				if(value == null){
					// Unlike the other properties, null here means the file system root rather
					// than empty.
					value = @"\";
				}
				value = FolderSearch.RemoveLastDirectorySeparatorChar(value);
				this.internalRootPath = value;
			}
		}
		/// <summary>
		///  表示に使用するラベル名
		/// </summary>
		protected string InternalRootLabel{
			get{
				return this.internalRootLabel;
			}
			set{
				if(value == null){
					value = string.Empty;
				}
				this.internalRootLabel = value;
			}
		}
		#endregion "プロパティ"

		private void Form_Load(object sender,System.EventArgs e){
			// フォームサイズの変更に追従するため、リサイズのイベントを設定しておく
			this.Resize+=new EventHandler(Form_Resize);
			// Paints the form before the wait cursor and the folder reads that may take a while.
			Update();
			Cursor.Current = Cursors.WaitCursor;
			// フォントの設定
			this.FolderList.Font = this.Font;
			//アイコンの設定
			if(this.IconVisible){
				SetDefaultIcon();
				this.FolderList.ImageList = this.SmallIconImage;
				this.FolderList.ImageIndex = 0;
				this.FolderList.SelectedImageIndex = 0;
			}
			string initialPath = this.SelectedPath;
			if(SelectedPathAsRoot && !Directory.Exists(initialPath)){
				MessageBox.Show(string.Format(ls.Message_WarningPathNotFound,initialPath));
				this.DialogResult = System.Windows.Forms.DialogResult.Abort;
				return;
			}
			// Without SelectedPathAsRoot, a missing path falls back to the file system root
			// instead of aborting.
			if(!Directory.Exists(initialPath)){
				initialPath = Path.DirectorySeparatorChar.ToString();
			}
			if(this.SelectedPathAsRoot){
				this.InternalRootPath = initialPath;
			}else{
				this.InternalRootPath = Path.DirectorySeparatorChar.ToString();
			}
			if(this.AlternativeRootLabel.Length > 0){
				this.InternalRootLabel = this.AlternativeRootLabel;
			}else{
				this.InternalRootLabel = this.DefaultDeviceName;
			}
			// This is the only top-level node. Every check against FolderList.Nodes[0] treats it
			// as the root.
			this.FolderList.Nodes.Add(this.InternalRootLabel);
			// ルートノードのアイコン(デバイスかネットワーク)
			if(!SelectedPathAsRoot || (SelectedPathAsRoot && FolderSearch.IsRootFolder(initialPath))){
				if(FolderSearch.IsRootFolderType(initialPath).Equals(RootFolderType.UNCRoot)){
					IconNetFolder(this.FolderList.Nodes[0]);
				}else{
					IconDevice(this.FolderList.Nodes[0]);
				}
			}
			// The placeholder gives the root a child to expand. The Expand that follows raises
			// BeforeExpand, which replaces it with the real subfolders.
			FolderList.Nodes[0].Nodes.Add(@"dummy");
			FolderList.Nodes[0].Expand();
			// Walks down to initialPath, expanding and selecting each folder on the way.
			FocusToInitialFolder(initialPath);
			// For the root (the device's, or SelectedPath when it is the root) FocusToInitialFolder
			// selects nothing, so the root node is selected explicitly.
			if(this.SelectedPathAsRoot || new DirectoryInfo(initialPath).FullName.Equals(Path.DirectorySeparatorChar.ToString())){
				FolderList.SelectedNode = FolderList.Nodes[0];
			}
			FolderList.Focus();
		}

		private void Form_Closing(object sender,System.ComponentModel.CancelEventArgs e){
			// Abort, which Form_Load sets for a missing root, and Cancel leave SelectedPath
			// unchanged.
			if(this.DialogResult == System.Windows.Forms.DialogResult.OK || this.DialogResult == System.Windows.Forms.DialogResult.None){
				this.SelectedPath = PathReplace(FolderList.SelectedNode);
			}
		}

		private void Form_GotFocus(object sender,System.EventArgs e){
			FolderList.Focus();
		}

		private void Form_Resize(object sender,System.EventArgs e){
			SetForm();
		}

		/// <summary>
		/// Width comes from the screen bounds and height from the working area. The tree gets that
		/// height minus the base class's ToolBarHeight and DisplayExpand.
		/// </summary>
		private void SetForm(){
			int width = Screen.PrimaryScreen.Bounds.Width;
			int height = Screen.PrimaryScreen.WorkingArea.Height;
			this.ClientSize = new Size(width,height);
			FolderList.Bounds = new Rectangle(0,0,width,height - this.ToolBarHeight - this.DisplayExpand);
		}
		#region"リストビュー及びツリーノードの操作"
		/// <summary>
		/// ツリービューのキーイベント
		/// </summary>
		/// <param name="sender">objectオブジェクト</param>
		/// <param name="e">KeyEventArgaオブジェクト</param>
		protected virtual void FolderList_KeyDown(object sender,System.Windows.Forms.KeyEventArgs e){
			// Enter accepts. Right expands, which loads the subfolders. Left collapses an open
			// node, or else moves to its parent. At the root, Left does nothing.
			switch(e.KeyCode){

				case Keys.Enter:
					this.DialogResult = System.Windows.Forms.DialogResult.OK;
					break;
				case Keys.Right:
					FolderList.SelectedNode.Expand();
					break;
				case Keys.Left:
					if(FolderList.SelectedNode.IsExpanded){
						// No collapse handler exists, so the open icon is reset here before
						// collapsing.
						IconClose(FolderList.SelectedNode);
						FolderList.SelectedNode.Collapse();
					}else if(!FolderList.SelectedNode.Equals(FolderList.Nodes[0])){
						FolderList.SelectedNode = FolderList.SelectedNode.Parent;
					}
				break;
				default:
				break;
			}
		}
		/// <summary>
		/// ノードを展開する前のイベント。ここでノードの下にサブフォルダーがあるか検索します。
		/// </summary>
		/// <param name="sender">objectオブジェクト</param>
		/// <param name="e">TreeViewCancelEventArgsオブジェクト</param>
		private void FolderList_BeforeExpand(object sender,System.Windows.Forms.TreeViewCancelEventArgs e){
			// The icon is switched first, then the children are reloaded. Every expansion
			// therefore rereads the disk and shows folders added or removed since the last one.
			IconOpen(e.Node);
			SetFolderNodeTree(e.Node);
		}

		private void SetFolderNodeTree(TreeNode selectedNode){
			Cursor.Current = Cursors.WaitCursor;
			FolderList.BeginUpdate();
			// Clearing removes the placeholder or any stale children. A failed read below
			// therefore leaves the node empty.
			selectedNode.Nodes.Clear();
			String directoryPath = PathReplace(selectedNode);
			try{
				System.IO.DirectoryInfo info = new System.IO.DirectoryInfo(directoryPath);
				System.Collections.ArrayList list = new System.Collections.ArrayList();
				foreach (System.IO.DirectoryInfo dir in info.GetDirectories()){
					list.Add(dir.FullName);
				}
				// All entries share one parent, so sorting the full paths orders the folders by
				// name.
				list.Sort();
				foreach (string path in list){
					System.IO.DirectoryInfo p = new System.IO.DirectoryInfo(path);
					System.Windows.Forms.TreeNode tn= new System.Windows.Forms.TreeNode(p.Name);
					selectedNode.Nodes.Add(tn);
					if ((p.Attributes & FileAttributes.Temporary) == FileAttributes.Temporary){
						tn.ImageIndex = 2;
						tn.SelectedImageIndex = 2;
					}else{
						tn.ImageIndex = 0;
						tn.SelectedImageIndex = 0;
					}
					try{
						if (p.GetDirectories().Length > 0){
							// A placeholder child is added only when the folder has subfolders, so the
							// expand mark shows without reading deeper levels until the user opens
							// this node. A folder that cannot be read gets none.
							tn.Nodes.Add(@"dummy");
						}
					}catch{
					}
				}
			}catch{
				// The message names the path that could not be read. The node keeps no children.
				System.Windows.Forms.MessageBox.Show(string.Format(ls.Message_WarningPathNotFound,directoryPath));
			}
			Cursor.Current = Cursors.Default;
			FolderList.EndUpdate();
		}
		/// <summary>
		/// 最初に開くフォルダーにカーソルを合わせる
		/// </summary>
		/// <param name="path">最初に開くフォルダーのルート及びパス</param>
		private void FocusToInitialFolder(string path){
			// Splits the path on separators and descends from the root one name at a time. Each
			// match is expanded so its children exist for the next lookup. For example, "\Temp\A"
			// gives "", "Temp", "A": the empty part is skipped, Temp is found and expanded, then
			// A.
			Cursor.Current = Cursors.WaitCursor;
			FolderList.BeginUpdate();
			try{
				if(new DirectoryInfo(path).Exists){
					TreeNode n = FolderList.Nodes[0];
					// Under a SelectedPath root only the part below that root is looked up.
					string[] directories = (this.SelectedPathAsRoot ? path.Substring(this.InternalRootPath.Length) : path).Split(Path.DirectorySeparatorChar);
					// With root "\Storage Card" and path "\Storage Card\Docs", only "\Docs" is
					// split, giving "" and "Docs".
					foreach(string p in directories){
						// A name that is not found yields SearchNode's detached empty-text node.
						// This test then stops every later lookup, leaving the deepest match
						// selected.
						if(!p.Equals(string.Empty) && !n.Text.Equals(string.Empty)){
							n = SearchNode(n.Nodes,p);
							n.Expand();
						}
					}
				}
			}catch{
			}finally{
				// Errors during the walk are ignored. The cursor and tree updating are restored
				// regardless.
				Cursor.Current = Cursors.Default;
				FolderList.EndUpdate();
			}
		}
		/// <summary>
		/// 目的のフォルダーを検索する
		/// </summary>
		/// <param name="nodeCollection">検索するツリーノードコレクション</param>
		/// <param name="folderName">検索するフォルダー名</param>
		private TreeNode SearchNode(TreeNodeCollection nodeCollection,string folderName){
			// Matches the whole name case-insensitively; the escaped regex treats dots and the
			// like literally. A match is also selected, which moves the selection for
			// FocusToInitialFolder and MenuNewFolder_Click. Without a match, the method returns a
			// detached node instead of null, so callers can still call Expand on it.
			foreach(TreeNode tn in nodeCollection){
				if(System.Text.RegularExpressions.Regex.IsMatch(tn.Text,string.Format(@"^{0}$",System.Text.RegularExpressions.Regex.Escape(folderName)),System.Text.RegularExpressions.RegexOptions.IgnoreCase)){
					this.FolderList.SelectedNode = tn;
					return tn;
				}
			}
			return new TreeNode();
		}

		/// <summary>
		/// アイコンを開状態のものにする
		/// </summary>
		/// <param name="n">ツリーノード</param>
		protected void IconOpen(TreeNode n){
			// Only the closed-folder image 0 changes. Temporary, device and network icons are
			// kept.
			if(!IconVisible)return;
			if(n.ImageIndex == 0){
				n.ImageIndex = 1;
				n.SelectedImageIndex = 1;
			}
		}

		/// <summary>
		/// アイコンを閉状態のものにする
		/// </summary>
		/// <param name="n">ツリーノード</param>
		protected void IconClose(TreeNode n){
			if(!IconVisible)return;
			if(n.ImageIndex == 1){
				n.ImageIndex = 0;
				n.SelectedImageIndex = 0;
			}
		}
		/// <summary>
		/// デバイスルートフォルダーを表示するアイコンにする
		/// </summary>
		/// <param name="n">ツリーノード</param>
		protected virtual void IconDevice(TreeNode n){
			if(!IconVisible)return;
			n.ImageIndex = 6;
			n.SelectedImageIndex = 6;
		}
		/// <summary>
		/// ネットワークルートフォルダーを表示するアイコンにする
		/// </summary>
		/// <param name="n">ツリーノード</param>
		protected virtual void IconNetFolder(TreeNode n){
			if(!IconVisible)return;
			n.ImageIndex = 7;
			n.SelectedImageIndex = 7;
		}
		#endregion

		#region"メニューイベント"
		/// <summary>
		/// [選択]ボタンを押したイベント
		/// </summary>
		/// <param name="sender">objectオブジェクト</param>
		/// <param name="e">EventArgsオブジェクト</param>
		protected void MenuAction_Click(object sender,System.EventArgs e){
			// Closing with OK makes Form_Closing store the selected node's path.
			this.DialogResult = System.Windows.Forms.DialogResult.OK;
		}
		/// <summary>
		/// [取消]ボタンを押したイベント
		/// </summary>
		/// <param name="sender">objectオブジェクト</param>
		/// <param name="e">EventArgsオブジェクト</param>
		protected void MenuCancel_Click(object sender,System.EventArgs e){
			this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
		}
		
		/// <summary>
		/// [新規フォルダ]を選択し、新しいフォルダを作ります。
		/// </summary>
		/// <param name="sender">objectオブジェクト</param>
		/// <param name="e">EventArgsオブジェクト</param>
		protected void MenuNewFolder_Click(object sender,System.EventArgs e){
			// A result named like the separator means no folder was made. Otherwise the parent's
			// children are reloaded, the parent is expanded, and the new folder is selected by
			// name.
			DirectoryInfo newDirectory = MakeNewFolder(PathReplace(FolderList.SelectedNode),ls.NewFolder);
			if(!newDirectory.Name.Equals(Path.DirectorySeparatorChar.ToString())){
				SetFolderNodeTree(FolderList.SelectedNode);
				FolderList.SelectedNode.Expand();
				SearchNode(FolderList.SelectedNode.Nodes,newDirectory.Name);
			}
		}

		/// <summary>
		/// [リロード]を選択
		/// </summary>
		/// <param name="sender">objectオブジェクト</param>
		/// <param name="e">EventArgsオブジェクト</param>
		protected void MenuReload_Click(object sender,System.EventArgs e){
			// The path is captured before collapsing, because reloading the root rebuilds its
			// children and drops deeper nodes. The walk then returns to the same folder. If the
			// folder no longer exists, nothing is walked.
			string temp = PathReplace(FolderList.SelectedNode);
			FolderList.Nodes[0].Collapse();
			FolderList.Nodes[0].Expand();
			FocusToInitialFolder(temp);
		}

		/// <summary>
		///[削除]ボタンを押したイベント
		/// </summary>
		/// <param name="sender">objectオブジェクト</param>
		/// <param name="e">EventArgsオブジェクト</param>
		protected void MenuDelete_Click(object sender,System.EventArgs e){
			// The root node itself is never deleted, whatever its label.
			if(FolderList.SelectedNode.Equals(FolderList.Nodes[0])){
				return;				// 選択したフォルダがデバイスの場合何もしない
			}

			FileSystemInfo entry = new System.IO.DirectoryInfo(PathReplace(FolderList.SelectedNode));
			// DeleteEntry takes the entry by reference and reports success.
			if(DeleteEntry(ref entry)){
				// The node is removed only after DeleteEntry reports success, so a failed delete
				// leaves the tree unchanged. As on the device, the next sibling, or else the parent,
				// is selected then.
				TreeNode deleted = FolderList.SelectedNode;
				// The next sibling or parent is read before Remove, because the removed node no
				// longer has them.
				TreeNode next = deleted.NextNode != null ? deleted.NextNode : deleted.Parent;
				deleted.Remove();
				FolderList.SelectedNode = next;
			}
		}

		/// <summary>
		///[名称変更]ボタンを押したイベント
		/// </summary>
		/// <param name="sender">objectオブジェクト</param>
		/// <param name="e">EventArgsオブジェクト</param>
		protected void MenuRename_Click(object sender,System.EventArgs e){
			// The root node is never renamed, as it is never deleted.
			if(FolderList.SelectedNode.Equals(FolderList.Nodes[0])){
				return;
			}
			FileSystemInfo entry = new DirectoryInfo(PathReplace(FolderList.SelectedNode));
			// RenameEntry may replace entry, and the node takes its new Name. Child nodes follow,
			// because their FullPath is built from node texts.
			if(RenameEntry(ref entry)){
				FolderList.SelectedNode.Text = entry.Name;
			}
		}

		#endregion

		#region "プライベート関数"

		/// <summary>
		/// ノードからパスに変換
		/// </summary>
		/// <param name="node">変換するノード</param>
		protected string PathReplace(System.Windows.Forms.TreeNode node){
			// The root label plus an optional backslash is stripped from FullPath. For example,
			// with label "Device", "Device\Temp\A" becomes "Temp\A", which is then joined to the
			// root as "\Temp\A" (the tree's separators become the file system's). The label is
			// escaped, so regex characters in it are matched literally.
			Regex re = new Regex(string.Format(@"^{0}\\?",Regex.Escape(this.InternalRootLabel)));
			string path = re.Replace(node.FullPath,string.Empty).Replace(FolderList.PathSeparator,Path.DirectorySeparatorChar.ToString());
			if(this.SelectedPathAsRoot){
				path = Path.Combine(this.InternalRootPath,path);
			}else{
				// The root node itself maps to "": Combine("\", "") gives "\", so the root stands
				// for the file system root.
				path = Path.Combine(Path.DirectorySeparatorChar.ToString(),path);
			}
			path = FolderSearch.RemoveLastDirectorySeparatorChar(path);
			return path;
		}
		#endregion "プライベート関数"
	}
}
