using System;
using System.Runtime.InteropServices;

namespace SybeVo.GetFileInfo.Subset
{
	public partial class ReadDLLResources
	{
		private const uint MIIM_TYPE = 0x10;
		private const int MenuTextLength = 256;

		/// <summary>
		/// The text of item param.ID in menu resource param.Name, "" when either is missing.
		/// </summary>
		private static string _LoadMenuStrings(IntPtr hDll, LoadMenuStringsParameter param)
		{
			IntPtr hMenu = LoadMenuW(hDll, param.Name);
			if (hMenu == IntPtr.Zero)
				return string.Empty;
			MENUITEMINFO info = new MENUITEMINFO();
			info.cbSize = (uint)Marshal.SizeOf(typeof(MENUITEMINFO));
			info.fMask = MIIM_TYPE;
			info.dwTypeData = new StringPtr(new string('\0', MenuTextLength));
			info.cch = MenuTextLength + 1;
			try
			{
				return GetMenuItemInfoW(hMenu, param.ID, false, ref info) ? info.dwTypeData.ToString() : string.Empty;
			}
			finally
			{
				info.Dispose();
			}
		}

		/// <summary>
		/// The text of item in menu resource menu of the DLL, "" when missing.
		/// </summary>
		public static string LoadMenuString(string dllName, uint menu, uint item)
		{
			string[] strings = LoadMenuStrings(dllName, new LoadMenuStringsParameter(menu, item));
			return strings.Length > 0 ? strings[0] : string.Empty;
		}
	}
}
