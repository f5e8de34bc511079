/*
 * Lays out and prints a report made of an ordered list of sections through one shared
 * PrintDocument, with print, preview and page-setup dialogs in front of it. Init must run before
 * any print or preview, since it creates the fonts and the Sections list that page layout reads.
 * When printing starts, BeginPrint resets the page counters. The first PrintPage event then runs a
 * measuring pass over every page, with drawing off because the total is still negative, and only
 * after that fills the real page. Each page gets a header from the second page on, a footer with
 * name, page number and time, and as many sections as fit between them.
 */
using System;
using System.Drawing;
using System.Drawing.Printing; 
using System.Windows.Forms;
using System.Collections.Generic;
namespace MelbeLia.Reports
{
    public class PrintedReport
    {
        #region "Singleton"
        /// <summary>
        /// Created on the first read of Instance; every later read returns the same object, so
        /// fonts, sections and printer settings carry over from one print to the next.
        /// </summary>
        static PrintedReport singleInstance;
        public static PrintedReport Instance
        {
            get
            {
                if (singleInstance == null)
                {
                    singleInstance = new PrintedReport();
                }
                return singleInstance;
            }
        }
        #endregion  //"Singleton"

        /// <summary>
        /// Created on the first Print call and then reused, so the printer chosen there stays
        /// selected on later calls.
        /// </summary>
        PrintDialog   PrintDialog1   = null;
        PrintDocument PrintDocument1 = null;
        string sPageHeader = "";
        string sReportHeaderText = "";
        string sDocumentName = "Print document";
        /// <summary>
        /// Preview window size in pixels; PrintPreview recomputes it before showing the dialog and
        /// then stores the size the window had when it closed.
        /// </summary>
        Size oDisplaySize = new Size(0, 0);
        
        /// <summary>
        /// Page currently being laid out, starting at 1; FillPage advances it each time more pages
        /// follow.
        /// </summary>
        private int nPageNo;
        /// <summary>
        /// Total page count, or -1 until the measuring pass has run; the drawing methods draw only
        /// when this is zero or more.
        /// </summary>
        private int nNumPages;
        public Font DefaultFont;
        public Font PageHeaderFont;
        public Font PageFooterFont;
        public List<PrintedReportSection> Sections;
        /// <summary>
        /// Section the next page resumes with; null means start at the first section, and FillPage
        /// sets it back to null once the last section finishes, so the real pass restarts at
        /// Sections[0] after the measuring pass.
        /// </summary>
        private PrintedReportSection currentSection = null;


        public PrintDocument Document { get { return PrintDocument1; } set { PrintDocument1 = value; } }
        public string DocumentName    { get { return sDocumentName;  } set { sDocumentName  = value; } }
        public string PageHeader      { get { return sPageHeader;    } set { sPageHeader    = value; } }
        public string ReportHeaderText
        {
            set
            {
                //This funtion should never be used. Usually "auto" fits should only
                //make use of  PageHeader. We are keeping it for this special case.
                sReportHeaderText = value;
            }
        }

        protected PrintedReport()
        {
            // The field initializer leaves PrintDocument1 null at this point, so the handlers are
            // attached exactly once, to the single instance.
            if (PrintDocument1 == null)
            {
                PrintDocument1 = new PrintDocument();
                PrintDocument1.BeginPrint += new PrintEventHandler(PrintDocument1_BeginPrint);
                PrintDocument1.PrintPage  += new PrintPageEventHandler(PrintDocument1_PrintPage);
            }
            PrintDocument1.DocumentName = "";
        }


        public void Init()
        {
            DefaultFont    = new Font(Control.DefaultFont, FontStyle.Regular);
            PageHeaderFont = new Font(Control.DefaultFont, FontStyle.Regular);
            PageFooterFont = new Font(Control.DefaultFont, FontStyle.Regular);
            // A new empty list on every call, so sections must be added after Init.
            Sections = new List<PrintedReportSection>();
            PrintDocument1.DefaultPageSettings.Landscape = false;
            
        }


        public void Print()
        {
            if(PrintDialog1 == null)
            {
                PrintDialog1          = new PrintDialog();
                PrintDialog1.Document = PrintDocument1;
                // The dialog edits the document's printer settings; after OK they are copied back
                // before printing, so the choice made in the dialog is what Print uses.
                PrintDialog1.PrinterSettings = PrintDocument1.PrinterSettings;
                PrintDialog1.UseEXDialog = true;
            }
            if (PrintDialog1.ShowDialog() == DialogResult.OK)
            {
                PrintDialog1.Document         = PrintDocument1;
                PrintDocument1.PrinterSettings = PrintDialog1.PrinterSettings;
                // Only here does the document take the configured name, which the footer prints; a
                // preview shows whatever name the document has at that moment.
                PrintDocument1.DocumentName    = sDocumentName;
                PrintDocument1.Print();
            }
        }


        public void PrintPreview()
        {
            PrintPreviewDialog dlg = new PrintPreviewDialog();
            try
            {
                Size oScreenSize = new Size(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height);
                oDisplaySize = new Size(0,0);
                // Starts from 600 by 800 and keeps at least 200 pixels of screen free in each
                // direction: on a 1024 by 768 screen the width stays 600 and the height drops to
                // 768 - 200 = 568.
                if((oDisplaySize.Width == 0) & (oDisplaySize.Height == 0))
                {
                    int diff = 200;
                    oDisplaySize.Width  = 600;
                    oDisplaySize.Height = 800;
                    if(oScreenSize.Width < oDisplaySize.Width + diff)
                    {
                        oDisplaySize.Width = oScreenSize.Width - diff;
                    }
                    if(oScreenSize.Height < oDisplaySize.Height + diff)
                    {
                        oDisplaySize.Height = oScreenSize.Height - diff;
                    }
                }
                dlg.Size = oDisplaySize;
                dlg.Document = PrintDocument1;
                dlg.ShowDialog();
                // Keeps the size the user left the window at, although the next call starts again
                // from 600 by 800.
                oDisplaySize = dlg.Size;
            }
            catch (System.Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }


        public void PrintSetup()
        {
            PageSetupDialog dlg = new PageSetupDialog();
            dlg.PageSettings    = PrintDocument1.DefaultPageSettings;
            dlg.PrinterSettings = PrintDocument1.PrinterSettings;
            try{
                if (dlg.ShowDialog() == DialogResult.OK)
                {
                    PrintDocument1.DefaultPageSettings = dlg.PageSettings;
                    PrintDocument1.PrinterSettings     = dlg.PrinterSettings;
                }
            }
            catch (System.Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }


        private void PrintDocument1_BeginPrint(object sender, PrintEventArgs e)
        {
            // Runs before every print and every preview, so each run measures the page count
            // afresh.
            nPageNo     = 1;
            nNumPages   = -1;
        }


        private void PrintDocument1_PrintPage (object sender, PrintPageEventArgs e)
        {
            // Mono's printer graphics place and size text in points, not in the page's 1/100 inch:
            // a unit of 0.72 points draws text and lines where they are measured and laid out.
            if(Type.GetType("Mono.Runtime") != null && !PrintDocument1.PrintController.IsPreview)
            {
                e.Graphics.PageUnit = GraphicsUnit.Point;
                e.Graphics.Transform = new System.Drawing.Drawing2D.Matrix(0.72f, 0, 0, 0.72f, 0, 0);
            }
            // Measuring pass: FillPage runs with drawing off until it reports no more pages,
            // leaving nPageNo on the last page, e.g. 3 for a three-page report (1, then 2 and 3 as
            // pages follow).
            if(nNumPages < 0)
            {
                //This may not be as robust as a called subroutin with all these vars visible to it
                e.HasMorePages = true;
                while(e.HasMorePages)
                {
                    FillPage(true, e);
                }
                // With the count known, the print page range is set and numbering restarts, and
                // this same event then lays out and draws page 1 for real.
                nNumPages = nPageNo;
                PrintDocument1.PrinterSettings.MinimumPage = 1;
                PrintDocument1.PrinterSettings.MaximumPage = nNumPages;
                nPageNo    = 1;
            }
            FillPage(false, e);
        }


        private void FillPage(bool bPreFlight, PrintPageEventArgs e)
        {
            // Drawing depends on whether the page count is known, not on the flag passed in;
            // heights are computed the same way in both passes, so page breaks match.
            bool bDoPrint       = (nNumPages >= 0);
            bool bManualPage    = false;
            float nHeaderHeight = 0;
            if(nPageNo > 1)
            {
                nHeaderHeight = DrawPageHeader(e, e.MarginBounds.Top);
            }
            float FooterHeight = DrawFooter(e);

            // Sections get the margin box minus header and footer heights; as each section reports
            // the height it used, the top moves down and the remaining height shrinks.
            RectangleF rect = new RectangleF(e.MarginBounds.Left, 
                                             e.MarginBounds.Top + nHeaderHeight, 
                                             e.MarginBounds.Width, 
                                             e.MarginBounds.Height - FooterHeight - nHeaderHeight);

            if(currentSection == null)
            {
                if(Sections.Count == 0)
                    throw new System.Exception("The grid doesn't have any sections");
                currentSection = Sections[0];
            }
            // A section with InsertPageBreak set ends the page after its output, even if space
            // remains.
            while((currentSection != null) && !bManualPage)
            {
                float nUsed = currentSection.Print(bDoPrint, rect, e);
                rect.Y += nUsed; rect.Height -= nUsed;
                bManualPage = currentSection.InsertPageBreak;
                // Only a finished section hands over to the next one; an unfinished section stays
                // current, so the next page resumes with it.
                if(currentSection.Finished)
                {
                    int nIndex = Sections.IndexOf(currentSection);
                    if(nIndex < Sections.Count-1)
                    {
                        currentSection = Sections[nIndex+1];
                    }
                    else
                    {
                        currentSection = null;
                    }
                }
            }

            // No current section means every section has finished and the document ends here;
            // otherwise the page number moves on for the next call.
            if(currentSection == null)
            {
                e.HasMorePages = false;
            }
            else
            {
                nPageNo++;
                e.HasMorePages = true;
            }
        }


        private float DrawPageHeader(PrintPageEventArgs e, float nTop)
        {
            float nLeft     = e.MarginBounds.Left;
            float height    = 0;
            bool  bDoPrint  = (nNumPages >= 0);
            const  int ADJUST_PAGE_HEADER_HEIGHT = 11;
            if(!String.IsNullOrEmpty(PageHeader))
            {
                // The header box is the measured text height plus 11, returned even when nothing
                // is drawn so the measuring pass reserves the same space.
                height = e.Graphics.MeasureString(PageHeader, PageHeaderFont).Height + ADJUST_PAGE_HEADER_HEIGHT;
                RectangleF rect     = new RectangleF(nLeft, nTop, e.MarginBounds.Width, height);

                if(bDoPrint) e.Graphics.DrawString(PageHeader, PageHeaderFont, Brushes.Black, rect);
            }
            return height;
        }


        private float DrawFormattedString(PrintPageEventArgs e, string sString, Font font, int nPosV, StringAlignment oAlignment)
        {
            bool bDoPrint = (nNumPages >= 0);
            // Measured wrapped at the margin width, and the height is returned in both passes, so
            // the footer takes the same space when measuring and when printing.
            SizeF sizeActual = e.Graphics.MeasureString(sString, font, e.MarginBounds.Width);

            if(bDoPrint)
            {
                StringFormat Format       = new StringFormat();
                Format.Alignment          = oAlignment;
                RectangleF rect = new RectangleF(e.MarginBounds.Left, nPosV, e.MarginBounds.Width, sizeActual.Height);
                e.Graphics.DrawString(sString, font, Brushes.Black, rect, Format);
                Format.Dispose();
            }
            return sizeActual.Height;
        }


        private float DrawFooter(PrintPageEventArgs e)
        {
            float nLeft     = e.MarginBounds.Left;
            float height    = 0;
            bool  bDoPrint  = (nNumPages >= 0);
            const int FOOTER_MARGIN = 7; 
            // The footer sits 7 units below the bottom margin, with three strings on one line:
            // name on the right, numbering in the centre, date and time on the left.
            int nPosV = e.MarginBounds.Top + e.MarginBounds.Height + FOOTER_MARGIN;

            //Draw the document name
            height = Math.Max(height, DrawFormattedString(e, PrintDocument1.DocumentName, PageFooterFont, nPosV, StringAlignment.Far));


            //Draw the page number
            string sPageNumbering = nPageNo.ToString() + " of " + nNumPages.ToString() ;
            height = Math.Max(height, DrawFormattedString(e, sPageNumbering, PageFooterFont, nPosV, StringAlignment.Center));


            //Draw the date
            string sDate = DateTime.Now.ToLongDateString() + " " + DateTime.Now.ToShortTimeString();
            height = Math.Max(height, DrawFormattedString(e, sDate, PageFooterFont, nPosV, StringAlignment.Near));

            // The tallest of the three strings plus 11 is what FillPage takes from the page's
            // usable height.
            if(height > 0) height += 11;
            return height;
        }


        public static float MeasureString(Graphics g, Font f, string str, int marginWidth, StringFormat fmt)
        {
            // Returns only the width of the text wrapped at marginWidth; text cells use it to size
            // their columns.
            return g.MeasureString(str, f, marginWidth, fmt).Width;
        }
    }
}
