// Replacement for OpenNETCF.Win32.Core.FormatMessage and OpenNETCF.Runtime.InteropServices.MarshalEx:
// the members WinAPIException calls, handed on to the framework.
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace OpenNETCF.Win32
{
    public sealed class Core
    {
        [Flags]
        public enum FormatMessageFlags
        {
            AllocateBuffer = 0x00000100,
            FromSystem = 0x00001000,
        }

        /// <summary>
        /// The system's text for messageId in a buffer it allocates (free it with
        /// MarshalEx.FreeHGlobal); returns its length, 0 when the code has no text.
        /// </summary>
        public static int FormatMessage(FormatMessageFlags flags, int source, int messageId, int languageId, out IntPtr buffer, int size, int[] arguments)
        {
            buffer = IntPtr.Zero;
            string text = new Win32Exception(messageId).Message;
            // The framework words a code with no text the same way for every code.
            if ((flags & FormatMessageFlags.FromSystem) == 0 || text == new Win32Exception(-1).Message.Replace("-1", messageId.ToString()))
                return 0;
            buffer = Marshal.StringToHGlobalUni(text);
            return text.Length;
        }
    }
}

namespace OpenNETCF.Runtime.InteropServices
{
    public sealed class MarshalEx
    {
        public static int GetLastWin32Error()
        {
            return Marshal.GetLastWin32Error();
        }

        public static string PtrToStringUni(IntPtr ptr, int offset, int length)
        {
            return Marshal.PtrToStringUni(new IntPtr(ptr.ToInt64() + 2 * offset), length);
        }

        public static void FreeHGlobal(IntPtr hglobal)
        {
            Marshal.FreeHGlobal(hglobal);
        }
    }
}
