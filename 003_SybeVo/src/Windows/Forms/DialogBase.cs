/*
 * Base form that, at construction, asks GetDeviceCaps in coredll.dll for two device values,
 * divides each by 96, and turns them into a scale factor and a toolbar height for subclasses.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing;
using SybeVo.WMDevice.Subset;

namespace SybeVo.Windows.Forms
{
	public class DialogBase : System.Windows.Forms.Form
	{
		protected System.Drawing.Size LogicalPixel;

		protected int DisplayExpand;

		protected int ToolBarHeight;

		/// <summary>
		/// The device's menu bar is 26 pixels high at 96 dpi.
		/// </summary>
		public DialogBase()
		{
			LogicalPixel = new System.Drawing.Size(GetLogicalPixelX(), GetLogicalPixelY());
			// Integer division truncates, so 192 gives 2 and 120 gives 1.
			DisplayExpand = LogicalPixel.Width / 96;
			// Multiplying before dividing keeps precision: 120 gives 26 * 120 / 96 = 3120 / 96 =
			// 32.
			ToolBarHeight = 26 * LogicalPixel.Height / 96;
		}

		[DllImport("coredll.dll", EntryPoint="GetDeviceCaps")]
		private static extern int GetDeviceCaps(IntPtr hdc , int nIndex);

		protected static int GetLogicalPixelX()
		{
			return GetDeviceCaps(IntPtr.Zero, 88);
		}

		protected static int GetLogicalPixelY()
		{
			return GetDeviceCaps(IntPtr.Zero, 90);
		}
	}
}
