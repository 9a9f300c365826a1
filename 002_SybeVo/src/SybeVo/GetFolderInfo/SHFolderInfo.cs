/*
 * Resolves Windows CE special folder locations to path strings through the shell's
 * SHGetSpecialFolderPath. Callers pass either a raw CSIDL number or a named enum value; both
 * overloads do the same work and throw ArgumentException when the shell call returns false.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace SybeVo.GetFolderInfo
{
    public sealed class SHFolderInfo
    {
        [DllImport("coredll.dll", SetLastError = true)]
        internal static extern bool SHGetSpecialFolderPath(IntPtr hwndOwner, System.Text.StringBuilder lpszPath, int nFolder, bool fCreate);

        public static string GetSpecialFolderPath(int nFolder)
        {
            // Capacity 260 matches the MAX_PATH buffer size the shell writes into.
            System.Text.StringBuilder builder = new System.Text.StringBuilder(260);
            // Passing false for fCreate asks the shell not to create the folder.
            if (!SHGetSpecialFolderPath(IntPtr.Zero, builder, nFolder, false))
            {
                throw new ArgumentException();
            }
            return builder.ToString();
        }

        public static string GetSpecialFolderPath(SpecialFolderType nFolder)
        {
            System.Text.StringBuilder builder = new System.Text.StringBuilder(260);
            if (!SHGetSpecialFolderPath(IntPtr.Zero, builder, (int)nFolder, false))
            {
                throw new ArgumentException();
            }
            return builder.ToString();
        }

        /// <summary>
        /// Members are CSIDL numbers, cast to int before the native call.
        /// </summary>
        public enum SpecialFolderType
        {
            Programs = 0x02,
            Personal = 0x05,
            Favorites = 0x06,
            Startup = 0x07,
            Recent = 0x08,
            StartMenu = 0x0B,
            Fonts = 0x14,
            ApplicationData = 0x1A,
            Windows = 0x024,
            ProgramFiles = 0x026
        }
    }
}
