/*
 * Asks for a new name for one file or folder. The caller sets Name first. On load, a disabled box
 * shows the old name and an editable box holds the same text with the caret at the end. The rename
 * menu returns OK and stores the typed text in Name only when it differs; otherwise, or on Cancel,
 * the result is No.
 */
#region Using

using System;
using System.Drawing;
using System.Windows.Forms;
using SybeVo.WMDevice.Subset;

#endregion

namespace SybeVo.Windows.Forms
{
	/// <summary>
	/// Rename a file or folder
	/// </summary>
	internal class RenameDialog : DialogBase
	{
		/// <summary>
		/// Add the RenameDialog
		/// </summary>
		private System.Windows.Forms.Label RenameDialogLabel;
		private System.Windows.Forms.TextBox OriginalFileName;
		private System.Windows.Forms.TextBox NewFileName;
        private System.Windows.Forms.MainMenu mainMenu1;
        private System.Windows.Forms.MenuItem MenuAction;
        private System.Windows.Forms.MenuItem MenuCancel;

		private	void InitializeComponent() 
		{
            this.RenameDialogLabel = new System.Windows.Forms.Label();
            this.OriginalFileName = new System.Windows.Forms.TextBox();
            this.NewFileName = new System.Windows.Forms.TextBox();
            this.mainMenu1 = new System.Windows.Forms.MainMenu();
            this.MenuAction = new System.Windows.Forms.MenuItem();
            this.MenuCancel = new System.Windows.Forms.MenuItem();
            // 
            // RenameDialogLabel
            // 
            this.RenameDialogLabel.Parent = this;
            this.RenameDialogLabel.Text = ls.Rename;
            // 
            // OriginalFileName
            // 
            this.OriginalFileName.Parent = this;
            this.OriginalFileName.Enabled = false;
            // 
            // NewFileName
            // 
            this.NewFileName.Parent = this;
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.Add(this.MenuAction);
            this.mainMenu1.MenuItems.Add(this.MenuCancel);
            // 
            // MenuAction
            // 
            this.MenuAction.Text = ls.Rename;
            this.MenuAction.Click += new System.EventHandler(this.MenuAction_Click);
            // 
            // MenuCancel
            // 
            this.MenuCancel.Text = ls.Cancel;
            this.MenuCancel.Click += new System.EventHandler(this.MenuCancel_Click);
            // 
            // RenameDialog
            // 
            this.Text = ls.Rename;
            this.Menu = this.mainMenu1;
            this.ControlBox = false;
            this.Load += new System.EventHandler(this.Form_Load);
            this.Closing += new System.ComponentModel.CancelEventHandler(this.Form_Closing);
		}

        internal LoadString ls;
        /// <summary>
        /// Carries the name in and out: it is read on load and replaced with the typed text when
        /// the result is OK.
        /// </summary>
        public string Name = string.Empty;

		/// <summary>
		/// Constructor
		/// </summary>
        public RenameDialog()
		{
			// Strings are loaded before InitializeComponent because it reads ls for every caption.
			ls = new LoadString( PlatformInfo.GetPlatform(),
				PlatformInfo.GetPlatformEdition(PlatformInfo.GetPlatform()) );
            
            this.InitializeComponent();

            this.SetForm();
		}

        private void SetForm()
        {
            int DisplayWidth = Screen.PrimaryScreen.Bounds.Width;
            int DisplayHeight = Screen.PrimaryScreen.Bounds.Height;

            // Positions are scaled by DisplayExpand, and widths stretch to the screen width less a
            // 3-pixel right margin. With DisplayExpand 2 on a 480-pixel screen, the label starts
            // at x 6 and is 471 wide, and the text boxes start at 46 and are 431 wide.
            this.RenameDialogLabel.Bounds = new Rectangle(3 * DisplayExpand, 13 * DisplayExpand, DisplayWidth - 3 * DisplayExpand - 3 , 19 * DisplayExpand);
            this.OriginalFileName.Bounds = new Rectangle(23 * DisplayExpand, 35 * DisplayExpand, DisplayWidth - 23 * DisplayExpand - 3, 21 * DisplayExpand);
            this.NewFileName.Bounds = new Rectangle(23 * DisplayExpand, 62 * DisplayExpand, DisplayWidth - 23 * DisplayExpand - 3, 21 * DisplayExpand);

			this.ClientSize = new System.Drawing.Size(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height);
        }

        private void Form_Resize(object sender, System.EventArgs e)
        {
            this.SetForm();
        }

        /// <summary>
        /// Form Load
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Form_Load(object sender, System.EventArgs e)
        {
            // The resize handler is attached here, so layout is recomputed on resize only after
            // the form has loaded.
            this.Resize += new EventHandler(this.Form_Resize);

            this.OriginalFileName.Text = this.Name;
            this.NewFileName.Text = this.Name;
            this.NewFileName.SelectionStart = this.NewFileName.Text.Length;
            this.NewFileName.Focus();	
        }

        /// <summary>
        /// Form Closing
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Form_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            
        }

		/// <summary>
		/// Click for menu
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
        private void MenuAction_Click(object sender, System.EventArgs e)
        {
            // The comparison is ordinal and case-sensitive, so changing "a.txt" to "A.txt" counts
            // as a rename. An unchanged name returns No, the same result as Cancel.
            if (this.Name == this.NewFileName.Text)
            {
                this.DialogResult = DialogResult.No;
                return;
            }
            this.Name = this.NewFileName.Text;
            this.DialogResult = DialogResult.OK;
        }

		/// <summary>
		/// Click for menu
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
        private void MenuCancel_Click(object sender, System.EventArgs e)
        {
            this.DialogResult = DialogResult.No;
        }
	}
}
