using System;
using System.Drawing;
using System.Runtime.InteropServices;
using OpenNETCF.Win32;

namespace SybeVo.GetFileInfo
{
	/// <summary>
	/// The shell's icons for files, and the system's icon sizes.
	/// </summary>
	public sealed class SHFileIcon
	{
		/// <summary>
		/// A system metric, such as SM_CXSMICON (49) and SM_CYSMICON (50), the small icon size.
		/// </summary>
		[DllImport("coredll.dll")]
		public static extern int GetSystemMetrics(int nIndex);

		/// <summary>
		/// The shell's icon for a file; openIcon asks for its open state, and negative inverts its
		/// colours. A failure raises WinAPIException.
		/// </summary>
		public static Icon GetFileIcon(string path, SHFileInfo.FILEATT attributes, SHFileInfo.SHGFI flags, bool openIcon, bool negative)
		{
			SHFileInfo.SHFILEINFO info = new SHFileInfo.SHFILEINFO();
			flags |= SHFileInfo.SHGFI.Icon;
			if (openIcon)
				flags |= SHFileInfo.SHGFI.OpenIcon;
			if (SHFileInfo.SHGetFileInfo(path, attributes, ref info, (uint)Marshal.SizeOf(info), flags) == IntPtr.Zero)
				throw new WinAPIException("SHGetFileInfo " + path);
			Icon icon = Icon.FromHandle(info.hIcon);
			if (!negative)
				return icon;
			Bitmap bitmap = icon.ToBitmap();
			for (int y = 0; y < bitmap.Height; y++)
			{
				for (int x = 0; x < bitmap.Width; x++)
				{
					Color c = bitmap.GetPixel(x, y);
					bitmap.SetPixel(x, y, Color.FromArgb(c.A, 255 - c.R, 255 - c.G, 255 - c.B));
				}
			}
			return Icon.FromHandle(bitmap.GetHicon());
		}
	}
}
