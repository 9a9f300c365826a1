/*
 * Declares the device shell's SHGetFileInfo, with the attribute and flag values the code passes
 * and the SHFILEINFO struct it fills. The struct's sequential layout and its fixed 260- and
 * 80-character strings set the size a caller passes as cbFileInfo.
 */
using System;
using System.Runtime.InteropServices;

namespace SybeVo.GetFileInfo
{
	/// <summary>
	/// The device shell's SHGetFileInfo, with its attribute and flag values.
	/// </summary>
	public sealed class SHFileInfo
	{
		public enum FILEATT : uint
		{
			Unknown = 0,
		}

		[Flags]
		public enum SHGFI : uint
		{
			SmallIcon = 0x001,
			OpenIcon = 0x002,
			/// <summary>
			/// With this flag the shell goes by the path's extension and dwFileAttributes, so the
			/// file need not exist.
			/// </summary>
			UseFileAttributes = 0x010,
			Icon = 0x100,
		}

		[StructLayout(LayoutKind.Sequential)]
		internal struct SHFILEINFO
		{
			public IntPtr hIcon;
			public int iIcon;
			public uint dwAttributes;
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
			public string szDisplayName;
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 80)]
			public string szTypeName;
		}

		[DllImport("coredll.dll", SetLastError = true)]
		internal static extern IntPtr SHGetFileInfo(string pszPath, FILEATT dwFileAttributes, ref SHFILEINFO psfi, uint cbFileInfo, SHGFI uFlags);
	}
}
