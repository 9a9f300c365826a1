// Replacement for OpenNETCF.Win32.RegistryKey: the members the code calls, handed on to
// Microsoft.Win32's registry (Mono keeps one in files).
using System;

namespace OpenNETCF.Win32
{
    public sealed class RegistryKey
    {
        private Microsoft.Win32.RegistryKey key;

        private RegistryKey(Microsoft.Win32.RegistryKey key)
        {
            this.key = key;
        }

        /// <summary>A root key by its predefined handle, 0x80000000 to 0x80000003.</summary>
        public RegistryKey(uint handle, string name, bool isRoot, bool isWritable)
        {
            switch (handle)
            {
                case 0x80000000: key = Microsoft.Win32.Registry.ClassesRoot; break;
                case 0x80000001: key = Microsoft.Win32.Registry.CurrentUser; break;
                case 0x80000002: key = Microsoft.Win32.Registry.LocalMachine; break;
                case 0x80000003: key = Microsoft.Win32.Registry.Users; break;
                default: throw new ArgumentException(name);
            }
        }

        /// <summary>The subkey, or null when it is missing.</summary>
        public RegistryKey OpenSubKey(string name)
        {
            Microsoft.Win32.RegistryKey sub = key.OpenSubKey(name);
            return sub == null ? null : new RegistryKey(sub);
        }

        /// <summary>The value, or null when it is missing.</summary>
        public object GetValue(string name)
        {
            return key.GetValue(name);
        }

        public void Close()
        {
            key.Close();
        }
    }
}
