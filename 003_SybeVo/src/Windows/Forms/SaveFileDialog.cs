/*
 * Turns the open dialog into a save-as dialog. The constructor relabels the form and its action
 * menu, and the closing handler decides the result. A close with OK or None joins the current
 * folder and the typed name, asks before overwriting an existing file, and then either stores the
 * path in FileName or keeps the form open. Cancel or Abort clears FileName; any other result keeps
 * the form open.
 */
#region Using

using System.IO;
using System.Windows.Forms;
using SybeVo.WMDevice.Subset;

#endregion Using

namespace SybeVo.Windows.Forms
{
    /// <summary>
    /// Display or save a file or folder
    /// </summary>
    public class SaveFileDialog : SybeVo.Windows.Forms.OpenFileDialog
    {
        #region C# Construction Methods and Destructor

        /// <summary>
        /// Constructor
        /// </summary>
        public SaveFileDialog()
        {
            this.Text = ls.SaveAs;
            this.MenuAction.Text = ls.SaveAs;
            this.ControlBox = true;
            this.MinimizeBox = false;
        }

        #endregion

        #region C# Methods Overrides

        /// <summary>
        /// Form Closing
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected override void Form_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // The cursor is set back to default first, since this handler may show a confirmation
            // box.
            if (System.Windows.Forms.Cursor.Current != Cursors.Default)
                System.Windows.Forms.Cursor.Current = Cursors.Default;

            // Both OK and None are treated as a save request.
            if (base.DialogResult == DialogResult.OK || base.DialogResult == DialogResult.None)
            {
                string newFilePath = System.IO.Path.Combine(fs.Location, this.FileNameDisplay.Text);
                if (!this.ConfirmOverwrite(newFilePath, this.FileNameDisplay.Text))
                {
                    // Resetting the result to None and cancelling the close leaves the dialog open
                    // for another name.
                    base.DialogResult = DialogResult.None;
                    e.Cancel = true;
                }
                else
                {
                    FileName = newFilePath;
                }
            }
            else
            {
                switch (base.DialogResult)
                {
                    case DialogResult.Cancel:
                    case DialogResult.Abort:
                        FileName = "";
                        break;
                    default:
                        // Any other result, such as Yes or No, cancels the close.
                        e.Cancel = true;
                        break;
                }
            }
        }

        #endregion

        #region C# Private Methods

        /// <summary>
        /// Confirm overwrite
        /// </summary>
        protected bool ConfirmOverwrite(string fullPath, string fileName)
        {

            if (File.Exists(fullPath))
            {
                // Only an existing file triggers the question, and the default button is No. The
                // method returns true when no such file exists or the user chose Yes.
                if (DialogResult.No == MessageBox.Show(ls.Message_ConfirmOverwrite, ls.Select,
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2))      
                return false;
            }

            return true;
        }

        #endregion
    }
}
