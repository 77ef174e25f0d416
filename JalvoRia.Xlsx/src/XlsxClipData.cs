/*
 * Holds a block of copied sheet data: the cell list, row list, column keys and merged areas, plus
 * the source sheet, origin and size. Clear empties the four lists but leaves sheetId, sx, sy,
 * xcnt, ycnt and clipMode unchanged. Dispose clears them and sets them to null, so Clear must not
 * be called after Dispose, where it would throw NullReferenceException.
 */
namespace JalvoRia.Xlsx
{
    using System.Collections.Generic;

    internal class XlsxClipData : XlsxDisposable
    {
        internal List<CT_c> blockList = new List<CT_c>();
        internal List<ColumnKey> colList = new List<ColumnKey>();
        internal ClipMode clipMode;
        internal List<RectArea> mergeList = new List<RectArea>();
        internal List<CT_row> rowList = new List<CT_row>();
        /// <summary>
        /// -1 until a sheet is assigned.
        /// </summary>
        internal int sheetId = -1;
        internal int sx;
        internal int sy;
        internal int xcnt;
        internal int ycnt;

        public XlsxClipData()
        {
        }

        public void Clear()
        {
            this.blockList.Clear();
            this.rowList.Clear();
            this.colList.Clear();
            this.mergeList.Clear();
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    this.blockList.Clear();
                    this.blockList = null;
                    this.rowList.Clear();
                    this.rowList = null;
                    this.colList.Clear();
                    this.colList = null;
                    this.mergeList.Clear();
                    this.mergeList = null;
                }
                this.disposed = true;
            }
        }
    }
}
