/*
 * List view column header whose constructor sets its caption, width and text alignment, and stores
 * a public flag saying whether the column sorts ascending.
 */
using System.Windows.Forms;

namespace SybeVo.Windows.Forms
{
    internal class ColHeader:ColumnHeader
    {
        public bool ascending;
        public ColHeader(string text,int width,
                                System.Windows.Forms.HorizontalAlignment align,bool asc):base()
        {
            this.Text = text;
            this.Width = width;
            this.TextAlign = align;
            ascending = asc;
        }
    }
}
