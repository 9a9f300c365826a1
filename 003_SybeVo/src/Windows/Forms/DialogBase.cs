using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using MicrosoftWindowsCEForms = Microsoft.WindowsCE.Forms;
using System.Drawing;
using SybeVo.WMDevice.Subset;

namespace SybeVo.Windows.Forms
{
	public class DialogBase : System.Windows.Forms.Form
	{
		protected System.Drawing.Size LogicalPixel;

		protected int DisplayExpand;

		protected int ToolBarHeight;

		[DllImport("coredll.dll", EntryPoint="GetDeviceCaps")]
		private static extern int GetDeviceCaps(IntPtr hdc , int nIndex);

		protected static int GetLogicalPixelX()
		{
			// 88 is LOGPIXELSX, the horizontal logical pixels per inch of the screen. A null
			// device context asks for the whole screen.
			return GetDeviceCaps(IntPtr.Zero, 88);
		}

		protected static int GetLogicalPixelY()
		{
			// 90 is LOGPIXELSY, the vertical counterpart of the value above.
			return GetDeviceCaps(IntPtr.Zero, 90);
		}
	}
}
