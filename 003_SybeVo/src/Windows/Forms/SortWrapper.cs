/*
 * Pairs a ListViewItem with a column index so items can be ordered by that column's text. The
 * nested SortComparer compares the texts of two wrappers and reverses the result when sorting
 * descending.
 */
using System;
using System.Windows.Forms;
using System.Collections;

namespace SybeVo.Windows.Forms
{
    internal class SortWrapper
    {
        internal ListViewItem sortItem;
        internal int sortColumn;
        public SortWrapper(ListViewItem Item, int iColumn)
        {
            sortItem = Item;
            sortColumn = iColumn;
            return;
        }

        public string Text
        {
            get
            {
                return sortItem.SubItems[this.sortColumn].Text;
            }
        }
        public class SortComparer:IComparer
        {
            private bool ascending;
            public SortComparer(bool asc)
            {
                ascending = asc;
            }
            public int Compare(object x, object y)
            {
                SortWrapper wrapX = (SortWrapper)x;
                SortWrapper wrapY = (SortWrapper)y;
                string strX = wrapX.sortItem.SubItems[wrapX.sortColumn].Text;
                string strY = wrapY.sortItem.SubItems[wrapY.sortColumn].Text;
                // string.CompareTo uses the current culture; multiplying by -1 reverses the order
                // for descending.
                return (strX.CompareTo(strY) * (ascending ? 1: -1));
            }
        }
    }

}
