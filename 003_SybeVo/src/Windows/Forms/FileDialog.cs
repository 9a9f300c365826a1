/*
 * Picks and supports the device's file dialogs. FileDialogFactory returns the stock OpenFileDialog
 * or SaveFileDialog on Smartphone and the OpenFileDialogPPC or SaveFileDialogPPC form on other
 * platforms. FileDialogBase builds a LoadString for the current platform and edition, takes its
 * device name, and sizes an image list. SetDefaultIcon then fills that list with eight embedded
 * icons, and their order fixes their indexes. The helpers create, delete and rename folders or
 * files, show LoadString prompts and warnings, and report file-system errors through their return
 * value.
 */
using System;
using System.IO;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using SybeVo;
using SybeVo.GetFileInfo;
using SybeVo.WMDevice.Subset;

namespace SybeVo.Windows.Forms
{
	public class FileDialogFactory
	{
		public FileDialogFactory()
		{

		}

		/// <summary>
		/// Create OpenFileDialog to platform.
		/// </summary>
		public static OpenFileDialog MakeOpenFileDialog()
		{
			SybeVo.WMDevice.Subset.PlatformInfo.Platform p = SybeVo.WMDevice.Subset.PlatformInfo.GetPlatform();
			// Only the Smartphone value gets the stock dialog; every other platform value gets the
			// PPC form.
			if( p == SybeVo.WMDevice.Subset.PlatformInfo.Platform.Smartphone )
			{
				return new OpenFileDialog();
			}
			else
			{
				return new SybeVo.Windows.Forms.OpenFileDialogPPC();
			}
		}

		/// <summary>
		/// Create SaveFileDialog to platform.
		/// </summary>
		public static SaveFileDialog MakeSaveFileDialog()
		{
			SybeVo.WMDevice.Subset.PlatformInfo.Platform p = SybeVo.WMDevice.Subset.PlatformInfo.GetPlatform();
			if( p == SybeVo.WMDevice.Subset.PlatformInfo.Platform.Smartphone )
			{
				return new SaveFileDialog();
			}
			else
			{
				return new SybeVo.Windows.Forms.SaveFileDialogPPC();
			}
		}
	}

	public class FileDialogBase : DialogBase
	{
		/// <summary>
		/// InitializeComponent sizes this list from two system metrics, and SetDefaultIcon compares
		/// that size to choose which icon set to load.
		/// </summary>
		protected System.Windows.Forms.ImageList SmallIconImage;
		protected bool ClosingFlag = false;
		public bool IconVisible = true;
		public bool IconNegative = false;
		protected string DefaultDeviceName = string.Empty;

		internal LoadString ls;
		internal FolderSearch fs = new FolderSearch();

		protected virtual void InitializeComponent()
		{
			SmallIconImage = new System.Windows.Forms.ImageList();
			SmallIconImage.ImageSize = new System.Drawing.Size( SHFileIcon.GetSystemMetrics(49), SHFileIcon.GetSystemMetrics(50) );
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Font = new Font( FontFamily.GenericSansSerif, 9F, FontStyle.Regular );
		}

		public FileDialogBase()
		{
			// ls supplies the device name and every prompt and warning text used below.
			this.ls = new LoadString(SybeVo.WMDevice.Subset.PlatformInfo.GetPlatform(), SybeVo.WMDevice.Subset.PlatformInfo.GetPlatformEdition(SybeVo.WMDevice.Subset.PlatformInfo.GetPlatform()) );
			this.DefaultDeviceName = this.ls.DeviceName;
			// InitializeComponent is virtual, so an override runs here, before the subclass
			// constructor body; ls and DefaultDeviceName are set first so that the override can
			// use them.
			InitializeComponent();
		}

		#region Common Function
		/// <summary>
		/// Returns the created directory. On any failure it shows a warning and returns a
		/// DirectoryInfo for the bare separator path instead of null, so callers get an object even
		/// when no folder was made.
		/// </summary>
		protected System.IO.DirectoryInfo MakeNewFolder( string fullPath, string newFolderName )
		{
			System.IO.DirectoryInfo newDir = null;
			try
			{
				newDir = fs.GetNewFolderName( fullPath, newFolderName );
				newDir.Create();
				return newDir;
			}
			catch
			{
				MessageBox.Show( string.Format(this.ls.Message_WarningFolderMakeError, newFolderName) );
				return new DirectoryInfo(System.IO.Path.DirectorySeparatorChar.ToString());
			}
		}

		/// <summary>
		/// Returns true only when the entry was deleted; a declined prompt or any exception returns
		/// false, and an exception also shows a folder or file warning.
		/// </summary>
		protected bool DeleteEntry( ref System.IO.FileSystemInfo fi )
		{
			// Button2, the No button, is the default, so pressing Enter keeps the entry.
			if( MessageBox.Show(this.ls.Message_ConfirmDelete+"\n"+fi.Name, this.ls.Select, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.No )
			{
				return false;
			}

			try
			{
				if( fi.GetType().Equals( typeof(System.IO.DirectoryInfo)) )
				{
					// Clears read-only flags across the whole tree first so that the recursive
					// Delete(true) is not stopped by them.
					RemoveReadonlyAttribute( (System.IO.DirectoryInfo)fi );
					((System.IO.DirectoryInfo)fi).Delete(true);
				}
				else
				{
					fi.Delete();
				}
				return true;
			}
			catch
			{
				if( fi.GetType().Equals( typeof(System.IO.DirectoryInfo)) )
				{
					MessageBox.Show(this.ls.Message_WarningFolderDeleteError);
				}
				else
				{
					MessageBox.Show(this.ls.Message_WarningFileDeleteError);
				}
				return false;
			}
		}

		/// <summary>
		/// Walks the tree depth first: the directory's own flag, then its files, then each
		/// subdirectory. Assigning Normal replaces all other attributes as well, not only ReadOnly.
		/// </summary>
		private void RemoveReadonlyAttribute( System.IO.DirectoryInfo dirInfo )
		{
			if( (dirInfo.Attributes&System.IO.FileAttributes.ReadOnly)>0 )
			{
				dirInfo.Attributes = System.IO.FileAttributes.Normal;
			}
			System.IO.FileInfo[] fileInfos = dirInfo.GetFiles();
			foreach( System.IO.FileInfo fi in fileInfos )
			{
				if( (fi.Attributes&System.IO.FileAttributes.ReadOnly)>0 )
				{
					fi.Attributes = System.IO.FileAttributes.Normal;
					
				}
			}
			System.IO.DirectoryInfo[] subDirInfos = dirInfo.GetDirectories();
			foreach( System.IO.DirectoryInfo subDirinfo in subDirInfos )
			{
				RemoveReadonlyAttribute( subDirinfo );
			}
		}

		/// <summary>
		/// Returns false when the dialog hands back the same name. The new name is joined to the
		/// entry's parent directory, so only the name changes: \Docs\a.txt renamed to b.txt becomes
		/// \Docs\b.txt.
		/// </summary>
		protected bool RenameEntry( ref System.IO.FileSystemInfo fi )
		{
			RenameDialog dlg = new RenameDialog();
			dlg.Name = fi.Name;
			dlg.ShowDialog();
			if( dlg.Name.Equals(fi.Name) )
			{
				// The finally below covers only the try, so this early return disposes the dialog
				// itself.
				dlg.Dispose();
				return false;
			}
			try
			{
				if( fi.GetType().Equals( typeof(System.IO.DirectoryInfo) ) )
				{
					((System.IO.DirectoryInfo)fi).MoveTo( System.IO.Path.Combine(System.IO.Path.GetDirectoryName(fi.FullName), dlg.Name ) );
				}
				else if( fi.GetType().Equals( typeof(System.IO.FileInfo) ) )
				{
					((System.IO.FileInfo)fi).MoveTo( System.IO.Path.Combine(System.IO.Path.GetDirectoryName(fi.FullName), dlg.Name ) );
				}
				// An entry of any other type is not moved but still returns true.
				return true;
			}
			catch
			{
				MessageBox.Show(this.ls.Message_WarningFileRenameError);
				return false;
			}
			finally
			{
				dlg.Dispose();
			}
		}

		/// <summary>
		/// The 32 and 22 px sets load only when the list's size, taken from system metrics, matches
		/// exactly. Each falls back to the 16 px set if loading throws, and any other size gets the
		/// 16 px set directly.
		/// </summary>
		protected virtual void SetDefaultIcon()
		{
			if( SmallIconImage.ImageSize.Equals( new Size(32, 32)) )
			{
				try
				{
					Read32pxIcons( this.SmallIconImage );
				}
				catch
				{
					// Icons added before the failure would shift the 16 px set's indexes.
					this.SmallIconImage.Images.Clear();
					Read16pxIcons( this.SmallIconImage );
				}
			}
			else if( SmallIconImage.ImageSize.Equals( new Size(22, 22)) )
			{
				try
				{
					Read22pxIcons( this.SmallIconImage );
				}
				catch
				{
					// Icons added before the failure would shift the 16 px set's indexes.
					this.SmallIconImage.Images.Clear();
					Read16pxIcons( this.SmallIconImage );
				}
			}
			else
			{
				Read16pxIcons( this.SmallIconImage );
			}
		}

		/// <summary>
		/// Every set adds the same eight icons in the same order, so an index means the same kind
		/// at every size: 0 closed folder, 1 open folder, 2 drive, 3 closed folder again, 4
		/// document, 5 pda, 6 cellphone, 7 netfol.
		/// </summary>
		private void Read16pxIcons( ImageList imageList )
		{
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.XPfolder_closed-16.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.XPfolder_Open-16.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.drive-16.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.XPfolder_closed-16.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.document-16.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.pda-16.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.cellphone-16.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.netfol-16.ico" ) ) );
		}

		/// <summary>
		/// Same order as Read16pxIcons. Any exception, such as one from a missing resource, passes
		/// up to SetDefaultIcon, which falls back to 16 px.
		/// </summary>
		private void Read22pxIcons( ImageList imageList )
		{
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.XPfolder_closed-22.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.XPfolder_Open-22.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.drive-22.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.XPfolder_closed-22.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.document-22.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.pda-22.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.cellphone-22.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.netfol-22.ico" ) ) );
		}

		/// <summary>
		/// Same order and failure handling as Read22pxIcons.
		/// </summary>
		private void Read32pxIcons( ImageList imageList )
		{
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.XPfolder_closed-32.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.XPfolder_Open-32.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.drive-32.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.XPfolder_closed-32.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.document-32.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.pda-32.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.cellphone-32.ico" ) ) );
			imageList.Images.Add( new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream( "FileDialog.netfol-32.ico" ) ) );
		}

		#endregion //Common Function
	}
}
