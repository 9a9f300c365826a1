using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Text;
using OpenNETCF.Win32;
namespace SybeVo.GetFileInfo
{
	/// <summary>
	/// This class is used to read string and menu resources from any dll
	/// </summary>
	public partial class ReadDLLResources
	{
		[DllImport("coredll.dll")]
		private static extern IntPtr LoadLibrary(string lpFileName);
		[DllImport("coredll.dll", SetLastError = true)]
		private static extern bool FreeLibrary(IntPtr hModule);
		[DllImport("coredll.dll", SetLastError=true)]
		private static extern IntPtr LoadString(IntPtr HInstance,uint uID,StringBuilder lpBuffer,int nBufferMax);
		[DllImport("coredll.dll")]
		private static extern IntPtr LoadMenuW(IntPtr HInstance, uint lpString);
		[DllImport("coredll.dll")]
		private static extern bool GetMenuItemInfoW(
			IntPtr hMenu,
			uint uItem,
			bool fByPosition,
			ref MENUITEMINFO lpmii);
		
		/// <summary>
		/// This function loads the menu resource into the main menu
		/// </summary>
		/// <param name="dllName">dll name</param>
		/// <param name="param">pass the parameters as new LoadMenuStringsParameter(Name,ID)</param>
		/// <returns>Menu strings</returns>
		public static string[] LoadMenuStrings(string dllName,params LoadMenuStringsParameter[] param)
		{
			// A params array is never shorter than zero, so this check never throws; an empty
			// array yields an empty result.
			if(param.Length < 0)
				throw new ArgumentException();
			IntPtr HDll;
			try
			{
				// LoadLibrary reports failure by returning a zero handle rather than throwing, so
				// a missing library still reaches the loop below.
				HDll = LoadLibrary(dllName);
			}
			catch
			{
				return new string[0];
			}
			ArrayList MenuStrings = new ArrayList();
			try
			{
				for(int i=0;i<param.Length;i++)
				{
					MenuStrings.Add(_LoadMenuStrings(HDll,param[i]));
				}
			}
			finally
			{
				// Runs even when a menu read throws, so the library handle is released on every
				// path once loaded.
				FreeLibrary(HDll);
			}
			// ToArray with typeof(string) requires every element added above to be a string.
			return (string[])MenuStrings.ToArray(typeof(string));
		}

		/// <summary>
		/// This function loads a single string from the dll string resources
		/// </summary>
		/// <param name="dllname">dll name</param>
		/// <param name="buffer">buffer (max length of string)</param>
		/// <param name="id">ID of the item to read</param>
		/// <returns>string</returns>
		public static string LoadString(string dllname,int buffer,uint id)
		{
			// The builder capacity and the count passed to LoadString match, so the native call
			// never writes more than buffer characters.
			StringBuilder sb = new StringBuilder(buffer);
			IntPtr HDll = LoadLibrary(dllname);
			LoadString(HDll,id,sb,buffer);
			// The library is released before the text is returned, which is fine because the text
			// has already been copied into the builder.
			FreeLibrary(HDll);
			return sb.ToString();
		}

		/// <summary>
		/// This function loads multiple strings from the dll string resources
		/// </summary>
		/// <param name="dllname">Dll name</param>
		/// <param name="buffer">buffer (max length of string)</param>
		/// <param name="startid">start loading string from this number</param>
		/// <param name="endid">stop loading string at this number</param>
		/// <returns>string[]</returns>
		public static string[] LoadString(string dllname,int buffer,uint startid,uint endid)
		{
			StringBuilder sb = new StringBuilder(buffer);
			ArrayList list = new ArrayList();
			IntPtr HDll = LoadLibrary(dllname);
			// The end id is exclusive: startid 100 and endid 103 reads ids 100, 101 and 102.
			for(uint i = startid;i < endid;i++)
			{
				IntPtr p = LoadString(HDll,i,sb,buffer);
				// A zero result means no string with that id, so missing ids are skipped and the
				// returned array can be shorter than the range.
				if(p.ToInt32() != 0)
					list.Add(sb.ToString());
			}
			FreeLibrary(HDll);
			return (string[])list.ToArray(typeof(string));
		}

		/// <summary>
		/// This function loads multiple special strings from the dll string resources
		/// </summary>
		/// <param name="dllname">Dll name</param>
		/// <param name="buffer">buffer (max length of string)</param>
		/// <param name="id">ID of the strings to read</param>
		/// <returns>string[]</returns>
		public static string[] LoadString(string dllname,int buffer, params uint[] id)
		{
			StringBuilder sb = new StringBuilder(buffer);
			ArrayList list = new ArrayList();
			IntPtr HDll = LoadLibrary(dllname);
			// One shared builder serves every id; each string is copied out with ToString before
			// the next call overwrites it.
			for(uint i = 0;i < id.Length;i++)
			{
				IntPtr p = LoadString(HDll,id[i],sb,buffer);
				if(p.ToInt32() != 0)
					list.Add(sb.ToString());
			}
			FreeLibrary(HDll);
			return (string[])list.ToArray(typeof(string));
		}

		/// <summary>
		/// Field order and sizes must match the native menu item structure, and cbSize should hold
		/// the size of this struct before it is passed in.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		struct MENUITEMINFO : IDisposable
		{
			public uint cbSize;
			public uint fMask;
			public uint fType;
			public uint fState;
			public int wID;
			public int hSubMenu;
			public int hbmpChecked;
			public int hbmpUnchecked;
			public int dwItemData;
			public StringPtr dwTypeData;
			public uint cch;
			public int hbmpItem;
			#region IDisposable Members

			public void Dispose()
			{
				// Frees the native text buffer held by dwTypeData; call it at most once per
				// allocated string.
				dwTypeData.Free();
			}

			#endregion
		}

		class ManagedStringPointer
		{
			private const int LMEM_FIXED = 0x0000;
			private const int LMEM_MOVABLE = 0x0002;
			private const int LMEM_ZEROINIT = 0x0040;
			private const int LPTR = (LMEM_FIXED | LMEM_ZEROINIT);

			[DllImport("coredll.dll", SetLastError = true)]
			private static extern IntPtr LocalAlloc(
				int uFlags, 
				int uBytes
				);

			[DllImport("coredll.dll", SetLastError = true)]
			private static extern IntPtr LocalFree(
				IntPtr hMem
				);

			[DllImport("coredll.dll", SetLastError = true)]
			private extern static IntPtr LocalReAlloc(
				IntPtr hMem, 
				int uBytes,
				int fuFlags
				);

			public static IntPtr AllocHLocal(int cb)
			{
				return LocalAlloc(LPTR, cb);
			}

			public static void FreeHLocal(IntPtr hlocal)
			{
				if(!hlocal.Equals(IntPtr.Zero))
				{
					if(!IntPtr.Zero.Equals(LocalFree(hlocal)))
						throw new ArgumentException();
					// This only clears the local copy; the caller's handle still holds the freed
					// address.
					hlocal = IntPtr.Zero;
				}
			}

			public static IntPtr ReAllocHLocal(IntPtr pv, int cb)
			{
				IntPtr result = LocalReAlloc(pv, cb, LMEM_MOVABLE);
				if(result.Equals(IntPtr.Zero))
					throw new OutOfMemoryException();
				return result;
			}

			public static IntPtr StringToHLocalUni(String s)
			{
				if(s == null)
					return IntPtr.Zero;

				int cch = s.Length;
				// Add 1 for null terminator
				int cb = (1 + cch) * 2;
				IntPtr hglobal = AllocHLocal(cb);
				if(hglobal.Equals(IntPtr.Zero))
					throw new OutOfMemoryException();
				// Only the characters are copied; the terminator stays zero because LPTR
				// zero-fills the block.
				Marshal.Copy(s.ToCharArray(), 0, hglobal, s.Length);
				return hglobal;
			}
		}

		[StructLayout(LayoutKind.Sequential)]
			struct StringPtr  // CharBuffer*
		{
			/// <summary>
			/// The only field, so this struct has the same size as a native pointer and can sit
			/// inside MENUITEMINFO.
			/// </summary>
			IntPtr szString;
			public StringPtr(String s)
			{
				szString = ManagedStringPointer.StringToHLocalUni(s);
			}
			public override string ToString()
			{
				return Marshal.PtrToStringUni(szString);
			}
			public void Free()
			{
				ManagedStringPointer.FreeHLocal(szString);
			}
		}

		// Helper class for LoadMenuStrings()
		public class LoadMenuStringsParameter
		{
			public uint Name = 0;
			public uint ID = 0;

			public LoadMenuStringsParameter(uint Name, uint ID)
			{
				this.Name = Name;
				this.ID = ID;
			}
		}
	}
}
