/*
 * Adapts Entry comparison to IComparer. Both arguments are cast to Entry and compared using the
 * key and the direction held in the two public fields.
 */
using System;

namespace SybeVo.Windows.Forms
{
	/// <summary>
	/// Summary description for EntryComparer.
	/// </summary>
    internal class EntryComparer : System.Collections.IComparer
    {
        public SortKeyType WhichComparison;
        public SortingType WhichSorting;
        public int Compare(object l, object r)
        {
            return ((Entry)l).CompareTo((Entry)r, this.WhichComparison, this.WhichSorting);
        }
    }
}
