/*
 * A report column that lays out one cell at a time on a printed page, passing each cell to a
 * routine for its kind: text, button, check box or image. Each routine measures the cell, grows
 * the column's Width and MinimumWidth when the content needs more, may raise the grid row's
 * height, draws only when asked and when the cell fits, and returns the rectangle it used.
 * CharactersFitted then tells the caller whether that cell was placed in full (-1) or not. The
 * static lastRight is shared by every column, so that the backgrounds and borders of adjoining
 * cells meet at the same edge.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Printing;

namespace MelbeLia.Reports
{
    public class PrintedReportColumn:DataGridViewColumn
    {
        public PrintedReportColumn() : base()
        {
            // A column created without a type prints as text.
            this.Type = typeof(DataGridViewTextBoxColumn);
            Initialize();
        }
        public PrintedReportColumn(Type type) : base()
        {
            // The requested type goes through SetColumnType, so a control or value type such as
            // Button or bool becomes the matching grid column type.
            this.Type = type;
            Initialize();
        }
        private void Initialize()
        {
            // this.Width and this.MinimumWidth are this class's float fields, while only
            // base.Width reaches the grid's own column width; the printed width starts at 0 and
            // grows as cells are measured, with 5 as the minimum for text.
            this.Width      = 0;
            base.Width = 5;
            this.MinimumWidth = 5;
            Format = new StringFormat();
            Format.Alignment = StringAlignment.Center;
            Format.LineAlignment = StringAlignment.Center;
        }

        /// <summary>
        /// Width and MinimumWidth hide the base column's properties of the same names, so inside
        /// this class they are print layout values; Left is where the column starts on the page.
        /// </summary>
        public float Left,
                     Width,
                     MinimumWidth;
        
        private Type _type;
        public Type Type
        {
            get { return _type;}
            set { SetColumnType(value); }
        }
        public void SetColumnType(Type value)
        {
            // Button maps to a button column, CheckBox or bool to a check box column, Image to an
            // image column, and DataGridViewColumn is kept as it is; anything else, including the
            // grid column types themselves, becomes a text box column.
            if(value == typeof(DataGridViewColumn))
            {
                _type = value;
            }
            else if(value == typeof(Button))
            {
                _type = typeof(DataGridViewButtonColumn);
            }
            else if(value == typeof(CheckBox) || 
                    value == typeof(bool)        )
            {
                _type = typeof(DataGridViewCheckBoxColumn);
            }
            else if(value == typeof(Image))
            {
                _type = typeof(DataGridViewImageColumn);
            }
            else
            {    //Load default into something
                _type = typeof(DataGridViewTextBoxColumn);
            }
            // An instance of the chosen column type supplies the cell template, so new cells are
            // of the kind that gets printed.
            DataGridViewColumn col = (DataGridViewColumn) Activator.CreateInstance(_type);
            this.CellTemplate = col.CellTemplate;
        }
        /// <summary>
        /// -1 once the last cell was placed in full; otherwise the running count of characters
        /// placed for a text cell that did not fit, where 0 means nothing has been placed yet.
        /// </summary>
        public int CharactersFitted;
        public StringFormat Format;
        /// <summary>
        /// Right edge of the last cell background drawn by any column, carried from cell to cell
        /// and from page to page.
        /// </summary>
        static float lastRight = 0;
        public RectangleF PrintCell(DataGridViewCell oCell, 
                                    bool   bDoPrint, 
                                    RectangleF rect, 
                                    PrintPageEventArgs  e)
        {
            // Keeps the given left and top; the height and width come from the cell routine.
            RectangleF rectReturn = new RectangleF(rect.Left, 
                                                   rect.Top, 
                                                   rect.Width,
                                                   0);

            // Link columns print like text. Any other type, including a plain DataGridViewColumn,
            // yields an empty rectangle, so the cell takes no height or width.
            if( this.Type == typeof(DataGridViewTextBoxColumn) ||
                this.Type == typeof(DataGridViewLinkColumn)      )
            {
                rect = PrintTextBoxCell(oCell, bDoPrint, rect, e);
            }
            else if(this.Type == typeof(DataGridViewButtonColumn))
            {
                rect = PrintButtonCell(oCell, bDoPrint, rect, e);
            }
            else if(this.Type == typeof(DataGridViewCheckBoxColumn))
            {
                rect = PrintCheckBoxCell(oCell, bDoPrint, rect, e);
            }
            else if(this.Type == typeof(DataGridViewImageColumn))
            {
                rect = PrintImageCell(oCell, bDoPrint, rect, e);
            }
            else
            {
                rect = new RectangleF();
            }
            rectReturn.Height += rect.Height;
            rectReturn.Width   = rect.Width;
            return rectReturn;
        }

        private void DrawCellGraphics(DataGridViewCell oCell, RectangleF rect, PrintPageEventArgs  e)
        {
            //The "rect" width seems to be off by one for either the
            //left or right borders when the two contacting cells
            //have different background colors. In these cases, it
            //sometimes makes sense to slightly shift the rect.
            if(lastRight == 0 || (lastRight < rect.X -1  ||  lastRight > rect.X + 1) )
            {
                lastRight = rect.X;
            }

            // The box is at least as tall as the grid row, so the cells of one row line up even
            // when one of them measures shorter.
            RectangleF rectAdjusted = new RectangleF(rect.Left, rect.Top, rect.Width, Math.Max(rect.Height, oCell.OwningRow.Height));
            if(rectAdjusted.X != lastRight)
            {
                rectAdjusted.Width += rectAdjusted.X - lastRight;
                rectAdjusted.X      = lastRight;
            }

            // White backgrounds are left unfilled; the colour is compared by ARGB value and read
            // from the cell's own Style rather than its inherited style.
            if(oCell.Style.BackColor.ToArgb() != Color.White.ToArgb())
            {
                Pen penAdjusted     = new Pen(oCell.Style.BackColor);
                e.Graphics.FillRectangle(penAdjusted.Brush, rectAdjusted.X, rectAdjusted.Y, rectAdjusted.Width, rectAdjusted.Height);
            }
            if(oCell.DataGridView.CellBorderStyle != DataGridViewCellBorderStyle.None	)
            {
                e.Graphics.DrawRectangle(Pens.Black, rectAdjusted.X, rectAdjusted.Y, rectAdjusted.Width, rectAdjusted.Height);
            }

            // Stored so that the next adjoining cell can start exactly here.
            lastRight = rectAdjusted.X + rectAdjusted.Width;

            return;
        }

        private RectangleF PrintTextBoxCell(DataGridViewCell oCell, bool bDoPrint, RectangleF rect, PrintPageEventArgs  e)
        {
            float nWidth ;
            // MeasureTrailingSpaces makes trailing blanks count toward the measured width.
            StringFormat format = PrintedReportCell.GetStringFormat(oCell);
            format.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces;

            //Get the cell value
            string sValue = Convert.ToString(oCell.Value);
            if(sValue == null) sValue = "";

            Font font = oCell.InheritedStyle.Font; 
            Brush brush = new SolidBrush(oCell.InheritedStyle.ForeColor);

            //First measure the column width based on column contents
            float nCellContentWidth = 0;
            Padding oPadding = oCell.DataGridView.DefaultCellStyle.Padding;
            int nPaddingWidth = oPadding.Left + oPadding.Right;
            // Text width wrapped at the available width, at least MinimumWidth. Example:
            // MinimumWidth 5, text 40 wide and padding 2 + 2 give Width and MinimumWidth 44; a
            // later cell measuring 30 gives max(44, 30) = 44, which is not above 44, so the column
            // keeps 44. Columns only grow.
            nCellContentWidth = Math.Max(MinimumWidth, PrintedReport.MeasureString(e.Graphics, font, sValue, (int)rect.Width, format));
            if(nCellContentWidth > MinimumWidth)
            {
                nWidth         = nCellContentWidth + nPaddingWidth;
                this.MinimumWidth = nCellContentWidth + nPaddingWidth;
                this.Width     = nWidth;
            }
            else
            {
                nWidth = this.Width;
            }

            //Measure the column height now that we have a width.
            int nCharactersFitted = 0, nLinesFilled = 0;
            // The height measurement uses the settled width plus 1 and the remaining page height
            // less vertical padding, and it also counts how many characters fit.
            SizeF sizeCell = new SizeF(nWidth + 1,(rect.Height - oPadding.Top - oPadding.Bottom));
            SizeF size = e.Graphics.MeasureString(sValue, font, sizeCell, format, out nCharactersFitted, out nLinesFilled);
            size.Height += oPadding.Top + oPadding.Bottom;
            // Less room than one template row counts as nothing fitting.
            if(sizeCell.Height < oCell.DataGridView.RowTemplate.Height)
            {
                nCharactersFitted = 0;
            }
            // A partly placed cell adds its count to CharactersFitted; if the total is still 0,
            // the height becomes 0, so the cell is neither drawn nor given any space on this page.
            if(nCharactersFitted < sValue.Length)
            {
                if(this.CharactersFitted == -1) this.CharactersFitted = 0;
                this.CharactersFitted += nCharactersFitted;
                if(this.CharactersFitted == 0)
                    size.Height = 0;  //Take all in one print (On second thought, don't let it print)
            }
            else
            {
                //Tell the calling function that we printed it all
                this.CharactersFitted = -1;
            }
            float nHeight = size.Height;
            if(size.Height > 0)
            {
                //Check to see if cell is actually taller than the row
                //This happens when AutoSizeRowsMode == DataGridViewAutoSizeRowsMode.AllCells
                //and the cell text wraps.
                nHeight = Math.Max(nHeight, oCell.DataGridView.RowTemplate.Height);
                nHeight = Math.Max(nHeight, oCell.OwningRow.Height);

                // Writes the height back to the grid row, so later cells of the same row, and
                // later passes, use the taller row.
                oCell.OwningRow.Height = (int)nHeight;
                if(nHeight > rect.Height)
                {
                    size.Height = 0;   // this keeps a tall row from being printed on the second page but should fix this.
                }
            }
            // The returned rectangle keeps the full height even when the row did not fit and
            // nothing was drawn.
            RectangleF rectangle = new RectangleF(this.Left, rect.Top, this.Width, nHeight);
            if(bDoPrint && size.Height > 0 )
            {
                DrawCellGraphics(oCell, rectangle, e);

                // Text is drawn inside the cell's padding, on top of the background and border.
                RectangleF rectangleText = new RectangleF(this.Left + oPadding.Left, 
                                                          rect.Top  + oPadding.Top, 
                                                          this.Width  - oPadding.Left - oPadding.Right, 
                                                          nHeight     - oPadding.Top  - oPadding.Bottom);

                e.Graphics.DrawString(sValue, font, brush, rectangleText, format);
            }
            return rectangle;
        }

        private RectangleF PrintButtonCell(DataGridViewCell oCell, bool bDoPrint, RectangleF rect, PrintPageEventArgs  e)
        {
            Button btn = new Button();
            // The cell value must not be null. A real Button is sized to the column and rendered
            // to a bitmap, and the column widens to the button's preferred width.
            btn.Text = oCell.Value.ToString();
            this.Width = Math.Max(this.Width, btn.PreferredSize.Width);
            btn.Size = new Size(Convert.ToInt32(this.Width), oCell.OwningRow.Height); 
            Bitmap bm = new Bitmap(btn.Width, btn.Height); 
            btn.DrawToBitmap(bm,new Rectangle(0,0,bm.Width,bm.Height));
            if(bDoPrint) e.Graphics.DrawImage(bm, new Point(Convert.ToInt32(this.Left), Convert.ToInt32(rect.Top)));
            // Buttons always report being placed in full.
            CharactersFitted = -1;
            return new RectangleF(rect.Location, new SizeF(this.Width, oCell.OwningRow.Height));
        }

        private RectangleF PrintCheckBoxCell(DataGridViewCell oCell, bool bDoPrint, RectangleF rect, PrintPageEventArgs  e)
        {
            CheckBox chk = new CheckBox();
            Padding oPadding = oCell.DataGridView.DefaultCellStyle.Padding;
            // A fixed 14 by 14 box; adding the grid's default padding gives the smallest cell,
            // e.g. padding 2 all round gives 18 by 18.
            chk.Size = new Size(14, 14);
            Size sizeCell = new Size(chk.Size.Width  + oPadding.Left + oPadding.Right,
                                     chk.Size.Height + oPadding.Top  + oPadding.Bottom);

            if(this.MinimumWidth < sizeCell.Width)
            {
                this.MinimumWidth = Math.Max(this.MinimumWidth , sizeCell.Width);
                this.Width        = Math.Max(this.Width, this.MinimumWidth);
            }
            float nWidth  = this.Width;
            float nHeight = sizeCell.Height;

            nHeight = Math.Max(nHeight, oCell.DataGridView.RowTemplate.Height);
            // The row height is only ever raised, never lowered.
            oCell.OwningRow.Height = (int)Math.Max(nHeight, oCell.OwningRow.Height);

            // When the row does not fit on what is left of the page, the cell reports nothing
            // placed and zero height.
            if(rect.Height < nHeight)
            {  //This cell is too tall for this row.
                CharactersFitted = 0;
                nHeight = 0; 
            }
            else
            {
                CharactersFitted = -1;
            }
            RectangleF rectangle          = new RectangleF(this.Left, rect.Top, this.Width, nHeight);
            if(bDoPrint && nHeight > 0)
            {
                DrawCellGraphics(oCell, rectangle, e);

                // Value must be a bool or a CheckState, or unset (null or DBNull), which leaves the
                // box unchecked; anything else fails the cast.
                if(oCell.Value is bool)
                    chk.Checked = Convert.ToBoolean(oCell.Value);
                else if(oCell.Value != null && oCell.Value != DBNull.Value)
                    chk.CheckState = (CheckState) oCell.Value;
                Rectangle rectCheck = new Rectangle(0, 0, chk.Width, chk.Height);

                // Alignment comes from the column's default style and falls back to the grid's; if
                // both are NotSet, no case matches and the box stays at the cell's top-left
                // corner.
                DataGridViewContentAlignment alignment = this.DefaultCellStyle.Alignment;
	            if(alignment == DataGridViewContentAlignment.NotSet)
                {
		            alignment = oCell.DataGridView.DefaultCellStyle.Alignment;
                }
                    
	            switch(alignment)
                {
                    case DataGridViewContentAlignment.TopCenter:
                    case DataGridViewContentAlignment.TopLeft:
                    case DataGridViewContentAlignment.TopRight:
			            rectCheck.Y = oPadding.Top;
			            break;
                    
                    case DataGridViewContentAlignment.MiddleLeft:
                    case DataGridViewContentAlignment.MiddleCenter:
                    case DataGridViewContentAlignment.MiddleRight:
			            // Example: in a cell 22 high, the 14-high box is centred at (22 - 14) / 2
			            // = 4.
			            rectCheck.Y = Convert.ToInt32((nHeight - chk.Height) / 2f);
			            break;
                    
                    case DataGridViewContentAlignment.BottomLeft:
                    case DataGridViewContentAlignment.BottomCenter:
                    case DataGridViewContentAlignment.BottomRight:
			            rectCheck.Y = Convert.ToInt32(nHeight - chk.Height - oPadding.Bottom);
			            break;
		        }

	            switch(alignment)
                {
                    case DataGridViewContentAlignment.TopLeft:
                    case DataGridViewContentAlignment.MiddleLeft:
                    case DataGridViewContentAlignment.BottomLeft:
			            rectCheck.X = oPadding.Left;
			            break;
                    
                    case DataGridViewContentAlignment.TopCenter:
                    case DataGridViewContentAlignment.MiddleCenter:
                    case DataGridViewContentAlignment.BottomCenter:
			            // Example: in a column 30 wide, the box is centred at (30 - 14) / 2 = 8.
			            rectCheck.X = Convert.ToInt32((nWidth - chk.Width) / 2f);
			            break;
                    
                    case DataGridViewContentAlignment.TopRight:
                    case DataGridViewContentAlignment.MiddleRight:
                    case DataGridViewContentAlignment.BottomRight:
			            rectCheck.X = Convert.ToInt32(nWidth- chk.Width - oPadding.Right);
                        break;
                }

                Bitmap bmp = new Bitmap(chk.Width, chk.Height);
                Graphics bg= System.Drawing.Graphics.FromImage(bmp);
                // Filled white first, so the box is drawn on white whatever the cell's background.
                bg.FillRectangle(Brushes.White, new Rectangle(0, 0, bmp.Width, bmp.Height));
                chk.DrawToBitmap(bmp  , new Rectangle(0, 0, bmp.Width, bmp.Height));

                // Offsets within the cell become positions on the page.
                rectCheck.X  += Convert.ToInt32(this.Left);
                rectCheck.Y  += Convert.ToInt32(rect.Top);
                e.Graphics.DrawImage(bmp, rectCheck);
            }
            return rectangle;
        }

        /// <summary>
        /// Draws the image at its own size, centred in the cell with no scaling; the column widens
        /// to the widest image, and an image taller than the row extends past it. Value must be an
        /// Image. The returned rectangle is the image's, not the cell's. Example: for a cell 61
        /// wide and an image 40 wide, the offset is 21 / 2 = 10 by integer division.
        /// </summary>
        private RectangleF PrintImageCell(DataGridViewCell oCell, bool bDoPrint, RectangleF rect, PrintPageEventArgs  e)
        {
            Image bm = (Image)oCell.Value;
            this.Width = Math.Max(this.Width, bm.Width);
            Rectangle rectCell = new Rectangle(Convert.ToInt32(this.Left), 
                                               Convert.ToInt32(rect.Top), 
                                               Convert.ToInt32(this.Width), 
                                               oCell.OwningRow.Height);

            Rectangle rectImage = new Rectangle(Convert.ToInt32(this.Left + (rectCell.Width  - bm.Width)  / 2),
                                                Convert.ToInt32(rect.Top  + (rectCell.Height - bm.Height) / 2),
                                                bm.Width, 
                                                bm.Height);

            if(bDoPrint) e.Graphics.DrawImage(bm, rectImage);
            // Images always report being placed in full.
            CharactersFitted = -1;
            return rectImage;
        }
    }
}
