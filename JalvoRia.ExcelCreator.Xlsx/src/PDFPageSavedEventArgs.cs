/*
 * Carries the number of a page just saved to PDF and the total page count, plus a Stop flag that
 * starts false.
 */
using System;

namespace JalvoRia.ExcelCreator.Xlsx
{
    public class PDFPageSavedEventArgs : EventArgs
    {
        private readonly int pageNumber;
        private readonly int totalPage;
        private bool stop;
        public PDFPageSavedEventArgs(int pageNumber, int totalPage)
        {
            this.pageNumber = pageNumber;
            this.totalPage = totalPage;
        }

        public int PageNumber
        {
            get { return pageNumber; }
        }

        public int TotalPage
        {
            get { return totalPage; }
        }

        /// <summary>
        /// Handlers set this to true to ask the raiser to stop saving further pages.
        /// </summary>
        public bool Stop
        {
            get { return stop; }
            set { stop = value; }
        }
    }
}
