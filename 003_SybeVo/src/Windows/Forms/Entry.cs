/*
 * Holds one folder or file of a listing, copied from a FileSystemInfo when it is built. It orders
 * two entries by a chosen key, with the name as tie-breaker. ExtType and SizeString start empty
 * and nothing here sets them, and the Ext key sorts by ExtType, not Extension.
 */
using System;
using System.IO;

namespace SybeVo.Windows.Forms
{
    /// <summary>
    /// The key a folder listing is sorted by.
    /// </summary>
    public enum SortKeyType
    {
        Name,
        Size,
        Ext,
        Date
    }

    public enum SortingType
    {
        Ascending,
        Descending
    }

    /// <summary>
    /// One folder or file of a listing.
    /// </summary>
    internal class Entry
    {
        public string Name;
        public string FullName;
        public string Extension;
        public FileAttributes Attributes;
        /// <summary>Last written.</summary>
        public DateTime Date;
        /// <summary>Bytes; 0 for a folder.</summary>
        public long Size;
        public string ExtType = string.Empty;
        public string SizeString = string.Empty;

        /// <summary>
        /// The cast picks the private constructor, which gives a folder the size 0.
        /// </summary>
        public Entry(DirectoryInfo info)
            : this((FileSystemInfo)info, 0)
        {
        }

        public Entry(FileInfo info)
            : this(info, info.Length)
        {
        }

        private Entry(FileSystemInfo info, long size)
        {
            Name = info.Name;
            FullName = info.FullName;
            Extension = info.Extension;
            Attributes = info.Attributes;
            Date = info.LastWriteTime;
            Size = size;
        }

        /// <summary>
        /// Orders by the key, then by name; Descending reverses the order.
        /// </summary>
        public int CompareTo(Entry other, SortKeyType key, SortingType sorting)
        {
            int result = 0;
            // SortKeyType.Name has no case, so result stays 0 and the name comparison below
            // decides.
            switch (key)
            {
                case SortKeyType.Size: result = Size.CompareTo(other.Size); break;
                case SortKeyType.Ext: result = string.Compare(ExtType, other.ExtType, StringComparison.OrdinalIgnoreCase); break;
                case SortKeyType.Date: result = Date.CompareTo(other.Date); break;
            }
            if (result == 0)
                result = string.Compare(Name, other.Name, StringComparison.OrdinalIgnoreCase);
            // Negating flips the name tie-break as well. For example, sizes 10 and 3000 give -1
            // ascending and 1 descending.
            return sorting == SortingType.Descending ? -result : result;
        }

        public static EntryComparer GetComparer()
        {
            return new EntryComparer();
        }
    }
}
