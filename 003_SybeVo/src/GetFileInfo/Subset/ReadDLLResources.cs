/*
 * Reads localized text out of resource DLLs on Windows CE through coredll.dll. Each public method
 * loads the module with LoadLibrary, looks up string resources by numeric ID (or menu strings
 * through _LoadMenuStrings), collects the hits in an ArrayList, and releases the module with
 * FreeLibrary before returning. The native LoadString import shares its name with the public
 * LoadString overloads; calls whose first argument is an IntPtr bind to the import.
 * ManagedStringPointer and StringPtr manage LocalAlloc'd UTF-16 buffers for the MENUITEMINFO
 * structure that GetMenuItemInfoW fills.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;
using System.Text;


namespace SybeVo.GetFileInfo.Subset
{
	public partial class ReadDLLResources
	{
        #region Members
        [DllImport("coredll.dll")]
        static extern IntPtr LoadLibrary(string lpFileName);

        [DllImport("coredll.dll", SetLastError=true)] 
        static extern bool FreeLibrary(IntPtr hModule); 

        [DllImport("coredll.dll", SetLastError=true)]
        static extern IntPtr LoadString(IntPtr HInstance, uint uID, StringBuilder lpBuffer, int nBufferMax);

        [DllImport ("coredll.dll")]
        static extern IntPtr LoadMenuW(IntPtr HInstance, uint lpString);

        /// <summary>
        /// Sequential layout makes the marshaler pass the fields in declaration order, so their
        /// order and widths must match the native menu item structure.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)] 
        private struct MENUITEMINFO : IDisposable
        { 
            /// <summary>
            /// The native call reads cbSize before anything else, so it must hold the marshaled
            /// size of this struct before GetMenuItemInfoW is called.
            /// </summary>
            public uint cbSize; 
            public uint fMask; 
            public uint fType; 
            public uint fState; 
            public int wID; 
            public int hSubMenu; 
            public int hbmpChecked; 
            public int hbmpUnchecked; 
            public int dwItemData; 
            /// <summary>
            /// Holds a pointer to a LocalAlloc'd UTF-16 buffer; Dispose releases that buffer
            /// through StringPtr.Free.
            /// </summary>
            public StringPtr dwTypeData; 
            public uint cch; 
            public int hbmpItem; 

            public void Dispose() 
            {                 
                dwTypeData.Free(); 
            } 
        } 

        /// <summary>
        /// Passed by ref so the native side can write the requested item fields back into the same
        /// struct.
        /// </summary>
        [DllImport ("coredll.dll")] 
        static extern bool GetMenuItemInfoW(IntPtr hMenu, uint uItem, bool fByPosition, ref MENUITEMINFO lpmii);


        /// <summary>
        /// Thin wrappers over the LocalAlloc family; each one turns a null return from the native
        /// call into an exception.
        /// </summary>
        private class ManagedStringPointer 
        {
            const Int32 LMEM_FIXED = 0; 
            const Int32 LMEM_MOVABLE = 0x0002; 
            const Int32 LMEM_ZEROINIT = 0x0040; 
            /// <summary>
            /// LPTR requests fixed, zero-filled memory, so a fresh block already ends in a null
            /// character.
            /// </summary>
            const Int32 LPTR = LMEM_FIXED | LMEM_ZEROINIT; 

            [DllImport ("coredll.dll", SetLastError=true)] 
            static extern IntPtr LocalAlloc(Int32 uFlags, Int32 uBytes); 

            [DllImport("coredll.dll", SetLastError=true)] 
            static extern IntPtr LocalFree(IntPtr hMem);

            [DllImport("coredll.dll", SetLastError=true)] 
            static extern IntPtr LocalReAlloc(IntPtr hMem, Int32 uBytes, Int32 fuFlags); 


            public static IntPtr AllocHLocal(Int32 cb) 
            { 
                return LocalAlloc (LPTR, cb); 
            } 


            public static void FreeHLocal(IntPtr hlocal) 
            { 
                if (!hlocal.Equals(IntPtr.Zero)) 
                { 
                    // LocalFree returns null on success and the original handle on failure, so any
                    // non-zero result raises ArgumentException.
                    if (!IntPtr.Zero.Equals (LocalFree (hlocal))) 
                    { 
                        throw (new ArgumentException()); 
                    } 

                    hlocal = IntPtr.Zero; 
                } 
            } 


            public static IntPtr ReAllocHLocal(IntPtr pv, Int32 cb) 
            { 
                // LMEM_MOVABLE lets the block move, so callers must switch to the returned
                // pointer; a null return raises OutOfMemoryException.
                IntPtr h = LocalReAlloc (pv, cb, LMEM_MOVABLE); 
                if (h.Equals(IntPtr.Zero)) 
                { 
                    throw (new OutOfMemoryException()); 
                } 

                return h; 
            } 


            public static IntPtr StringToHLocalUni(String s) 
            { 
                if (s == null) 
                    return IntPtr.Zero; 

                int cc = s.Length;
                // Two bytes per UTF-16 character plus one more character for the terminator; for
                // "abc", cc is 3 and cb is 8.
                int cb = 2 * (1 + cc);
                IntPtr pvL = AllocHLocal(cb); 
                if (pvL.Equals(IntPtr.Zero)) 
                { 
                    throw (new OutOfMemoryException()); 
                } 

                // Only the characters are copied; the final two bytes stay zero from LPTR and act
                // as the terminator.
                System.Runtime.InteropServices.Marshal.Copy(s.ToCharArray(), 0, pvL, s.Length); 
                return pvL; 
            } 
        } 


        /// <summary>
        /// Wraps one unmanaged UTF-16 string pointer so it can sit inside MENUITEMINFO and be
        /// marshaled as a plain pointer.
        /// </summary>
        private struct StringPtr 
        { 
            private IntPtr szString; 

            
            /// <summary>
            /// Copies s into a new zero-filled local block; a null s leaves the pointer zero.
            /// </summary>
            public StringPtr(String s) 
            { 
                szString = ManagedStringPointer.StringToHLocalUni(s); 
            }


            public override string ToString() 
            {
                // Reads UTF-16 characters from the wrapped pointer up to the first null character.
                return Marshal.PtrToStringUni (szString);
            } 


            public void Free() 
            { 
                ManagedStringPointer.FreeHLocal (szString); 
            } 
        }

        #endregion

        /// <summary>
        /// Carries the two values for one menu string lookup; LoadMenuStrings makes one lookup per
        /// instance.
        /// </summary>
        public class LoadMenuStringsParameter
        {
            public uint Name = 0;
            public uint ID = 0;
            public LoadMenuStringsParameter(uint Name , uint ID)
            {
                this.Name = Name;
                this.ID = ID;
            }
        }



        /// <summary>
        /// Loads dllName once, calls _LoadMenuStrings for each parameter in order, and returns one
        /// entry per parameter as a string array.
        /// </summary>
        public static string[] LoadMenuStrings(string dllName, params LoadMenuStringsParameter[] param)
        {
            if (param.Length < 0)
            {
                throw new ArgumentException();
            }

            IntPtr hInst;
            ArrayList arrList = new ArrayList();

            try
            {
                // An exception from this call returns an empty array, which callers' length checks
                // treat as no data.
                hInst = LoadLibrary(dllName);
            }
            catch
            {
                return new string[] { };
            }

            try
            {
                int i;
                for (i = 0; i < param.Length; i++)
                {
                    // Results are appended in parameter order, so index i of the returned array
                    // belongs to param[i].
                    arrList.Add(_LoadMenuStrings(hInst, param[i]));
                }
            }
            finally
            {
                // Placed in finally so the module is released even when a lookup throws.
                FreeLibrary(hInst);
            }
            return (string[])arrList.ToArray(typeof(string));
        }

        
		/// <summary>
		/// DLL内のstring resourceを取得します。
		/// </summary>
		/// <param name="dllname">Resource string値が格納されているDLL</param>
		/// <param name="buffer">取得する文字列の最大文字列長</param>
		/// <param name="id">resource string 値のID</param>
		/// <returns></returns>
		public static string LoadString( string dllname , int buffer , uint id)
		{
            
            //resource stringを格納するバッファ文字列
            StringBuilder resource_string_b = new StringBuilder( buffer );

            // dll handle
            IntPtr hDll = LoadLibrary(dllname);

			//resource stringを取り出す
			LoadString( hDll , id , resource_string_b , buffer );

            //dllのclose
			FreeLibrary(hDll);

            // Callers such as SetString_SP2003SE treat an empty result as a missing resource.
            return resource_string_b.ToString();
		}

        
		/// <summary>
		/// DLL内のstring resourceを取得します。
		/// </summary>
		/// <param name="dllname">Resource string値が格納されているDLL</param>
		/// <param name="buffer">取得する文字列の最大文字列長</param>
		/// <param name="startid">resource idの取得開始位置</param>
        /// <param name="endid">resource idの取得終了位置</param>
		/// <returns></returns>
		public static string[] LoadString( string dllname , int buffer , uint startid , uint endid )
		{
            // Queries every ID from startid up to but excluding endid; for startid 100 and endid
            // 103 it asks for 100, 101 and 102.
            IntPtr Result;
            //resource stringを格納するバッファ文字列
            StringBuilder resource_string_b = new StringBuilder( buffer );

            ArrayList resultArray = new ArrayList();

            // dll handle
            IntPtr hDll = LoadLibrary(dllname);

			//resource stringを取り出す
            for (uint id = startid; id < endid ; id++)
            {
                // The native LoadString returns the number of characters copied, and 0 when the ID
                // has no string.
                Result = LoadString(hDll, id, resource_string_b, buffer);
                // One builder is reused for every ID, so each hit is captured with ToString before
                // the next call overwrites it.
                if (Result.ToInt32() != 0)
                {
                    resultArray.Add(resource_string_b.ToString());
                }
            }

            //dllのclose
			FreeLibrary(hDll);

            return (string[])resultArray.ToArray(typeof(string));
		}
        

		/// <summary>
		/// DLL内のstring resourceを取得します。
		/// </summary>
		/// <param name="dllname">Resource string値が格納されているDLL</param>
		/// <param name="buffer">取得する文字列の最大文字列長</param>
		/// <param name="id">resource idの取得</param>
		/// <returns></returns>
		public static string[] LoadString( string dllname , int buffer , params uint[] id)
		{
			// Returns the found strings in request order, with each missing ID dropped rather than
			// left as a gap.
			IntPtr Result;
			//resource stringを格納するバッファ文字列
			StringBuilder resource_string_b = new StringBuilder( buffer );

			ArrayList resultArray = new ArrayList();

			// dll handle
			IntPtr hDll = LoadLibrary(dllname);

			//resource stringを取り出す
			for (uint index=0 ; index < id.Length ;index++)
			{
				Result = LoadString(hDll, id[index], resource_string_b, buffer);
				// Because misses are skipped, a result shorter than id.Length no longer lines up
				// index by index with the requested IDs.
				if (Result.ToInt32() != 0)
				{
					resultArray.Add(resource_string_b.ToString());
				}
			}

			//dllのclose
			FreeLibrary(hDll);

			return (string[])resultArray.ToArray(typeof(string));
		}
	}
}
