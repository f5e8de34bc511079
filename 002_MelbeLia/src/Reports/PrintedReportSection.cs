using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Windows.Forms;

namespace MelbeLia.Reports
{
    /// <summary>
    /// One section of a printed report: the visible columns and rows of a grid, laid out left to
    /// right and top down. Print fills what fits of the given area and carries the remaining rows
    /// to the next page; Finished tells when the last row is out.
    /// </summary>
    public class PrintedReportSection
    {
        private readonly DataGridView _grid;
        private readonly List<int> _gridColumns = new List<int>();
        private int _row;
        private bool _waited;

        public List<PrintedReportColumn> Columns = new List<PrintedReportColumn>();

        private bool _pageBreak;
        /// <summary>
        /// Set to end the page after this section. A section left unfinished has filled its page,
        /// so it ends the page too.
        /// </summary>
        public bool InsertPageBreak { get { return _pageBreak || !Finished; } set { _pageBreak = value; } }

        public bool Finished { get; private set; }

        public PrintedReportSection(DataGridView grid)
        {
            _grid = grid;
            foreach (DataGridViewColumn col in grid.Columns)
            {
                if (!col.Visible) continue;
                _gridColumns.Add(col.Index);
                Columns.Add(new PrintedReportColumn(GetValueType(col)));
            }
        }

        private static Type GetValueType(DataGridViewColumn col)
        {
            if (col is DataGridViewCheckBoxColumn) return typeof(bool);
            if (col is DataGridViewImageColumn) return typeof(Image);
            if (col is DataGridViewButtonColumn) return typeof(Button);
            return typeof(string);
        }

        /// <summary>
        /// Each row is measured first and drawn only when all its cells fit in what is left of
        /// rect; a row too tall even for an empty page is drawn as far as it goes. Returns the height
        /// used, so the next section starts below it.
        /// </summary>
        public float Print(bool doPrint, RectangleF rect, PrintPageEventArgs e)
        {
            if (Finished)
            {
                // The counting pass finished this section; the real pass starts it again.
                Finished = false;
                _row = 0;
            }
            float top = rect.Top;
            while (_row < _grid.Rows.Count)
            {
                DataGridViewRow row = _grid.Rows[_row];
                if (row.IsNewRow)
                {
                    _row++;
                    continue;
                }
                RectangleF area = new RectangleF(rect.Left, top, rect.Width, rect.Bottom - top);
                float height;
                bool fits = PrintRow(row, false, area, e, out height);
                if (!fits && (top > rect.Top || !_waited))
                {
                    // A row that fits nowhere in the area waits for the next page, once.
                    _waited = top == rect.Top;
                    return top - rect.Top;
                }
                _waited = false;
                if (doPrint) PrintRow(row, true, area, e, out height);
                top += height;
                _row++;
            }
            Finished = true;
            return top - rect.Top;
        }

        private bool PrintRow(DataGridViewRow row, bool doPrint, RectangleF area, PrintPageEventArgs e, out float height)
        {
            bool fits = true;
            height = 0;
            float left = area.Left;
            for (int i = 0; i < Columns.Count; i++)
            {
                PrintedReportColumn col = Columns[i];
                col.Left = left;
                col.CharactersFitted = -1;
                RectangleF cell = col.PrintCell(row.Cells[_gridColumns[i]], doPrint, area, e);
                if (col.CharactersFitted != -1) fits = false;
                height = Math.Max(height, cell.Height);
                left += col.Width;
            }
            return fits;
        }
    }
}
