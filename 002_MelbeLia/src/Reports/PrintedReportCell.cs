/*
 * Turns a grid cell's style into a StringFormat for drawing its text on paper: the wrap mode
 * chooses between wrapping and truncating, and the nine-way content alignment is split into its
 * vertical and horizontal halves. Each call returns a new StringFormat, which the caller owns and
 * may change.
 */
using System.Windows.Forms;
using System.Drawing;

namespace MelbeLia.Reports
{
    public class PrintedReportCell:DataGridViewCell
    {
        #region Static methods
        public static StringFormat GetStringFormat(DataGridViewCell cell)
        {
            // Uses the inherited style, so settings cascaded from the row, column or grid take
            // effect.
            return GetStringFormat(cell.InheritedStyle);
        }

        public static StringFormat GetStringFormat(DataGridViewCellStyle cellStyle)
        {
            //copy the cell's style 
            DataGridViewCellStyle style = new DataGridViewCellStyle(cellStyle);
            StringFormat format =new StringFormat();
            // Wrap on only adds FitBlackBox and leaves wrapping allowed, while off and unset both
            // forbid wrapping.
            switch (style.WrapMode)
            {
                //if it wraps the strings
                case DataGridViewTriState.True:
                    format.FormatFlags |= StringFormatFlags.FitBlackBox;
                    break;
                //if it truncates the string
                case DataGridViewTriState.False:
                    format.FormatFlags |= StringFormatFlags.NoWrap;
                    break;
                //if wrap mode has not been set. 
                //due to cascade factors this means it 
                //will truncate
                case DataGridViewTriState.NotSet:
                    format.FormatFlags |= StringFormatFlags.NoWrap;
                    break;
            }


            //set the vertical alignment
            switch (style.Alignment)
            {
                case DataGridViewContentAlignment.TopLeft:
                case DataGridViewContentAlignment.TopCenter:
                case DataGridViewContentAlignment.TopRight:
                    format.LineAlignment = StringAlignment.Near;
                    break;

                case DataGridViewContentAlignment.MiddleLeft:
                case DataGridViewContentAlignment.MiddleCenter:
                case DataGridViewContentAlignment.MiddleRight:
                    format.LineAlignment = StringAlignment.Center;
                    break;

                case DataGridViewContentAlignment.BottomLeft:
                case DataGridViewContentAlignment.BottomCenter:
                case DataGridViewContentAlignment.BottomRight:
                    format.LineAlignment = StringAlignment.Far;
                    break;
            }


            //set the horizontal alignment
            switch (style.Alignment)
            {
                case DataGridViewContentAlignment.TopLeft:
                case DataGridViewContentAlignment.MiddleLeft:
                case DataGridViewContentAlignment.BottomLeft:
                    format.Alignment = StringAlignment.Near;
                    break;

                case DataGridViewContentAlignment.TopCenter:
                case DataGridViewContentAlignment.MiddleCenter:
                case DataGridViewContentAlignment.BottomCenter:
                    format.Alignment = StringAlignment.Center;
                    break;

                case DataGridViewContentAlignment.TopRight:
                case DataGridViewContentAlignment.MiddleRight:
                case DataGridViewContentAlignment.BottomRight:
                    format.Alignment = StringAlignment.Far;
                    break;
            }


            return format;
        }
        #endregion
    }
}
