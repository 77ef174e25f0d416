/*
 * Fills a sheet's printer-settings record and anchors drawings to the cell grid. SetPaperSize
 * reads the DEVMODE of the named or default printer and copies it into printerSettingsBin. It then
 * patches orientation, paper number, length, width and form name at fixed byte offsets, with
 * GetPaperNumber mapping a paper name to the printer's paper number. SetShapePosition turns pixel
 * offsets and sizes into a from/to anchor of column, row and EMU offsets by walking the real
 * column widths and row heights. It then swaps any reversed ends and records the flip.
 */
using System;
using System.Collections.Generic;
using System.Security;
using System.Text;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Drawing.Drawing2D;
using JalvoRia.Xlsx;

namespace JalvoRia.ExcelCreator.Xlsx
{
    public partial class XlsxCore : IDisposable
    {
#region メソッド
        /// <summary>
        /// Returns the paper number written into the record. That is the printer's number for
        /// paperName, 0x7fff when no name is given or none matches, or -1 when neither the printer
        /// nor the sheet supplies a record. height and width go straight into the length and width
        /// fields, and orientation is derived from them.
        /// </summary>
        private int SetPaperSize(Int16 height, Int16 width, string paperName, string printerName, ref XlsxPrinterSettingsBin printerSettingsBin)
        {
            Int32 ret = 0x7fff;

            //プリンター設定取得
            System.Drawing.Printing.PrintDocument pd = new System.Drawing.Printing.PrintDocument();

            if (!string.IsNullOrEmpty(printerName))
            {
                pd.PrinterSettings.PrinterName = printerName;
            }

            IntPtr ptrHdevmode = System.IntPtr.Zero;
            IntPtr ptrPrinterSettingsBin = System.IntPtr.Zero;
            DEVMODE dm = new DEVMODE();

            try
            {
                // The handle is locked and unmarshalled so that dmSize and dmDriverExtra are
                // known. Any exception here clears both pointers, which sends control to the
                // sheet's stored record instead.
                ptrHdevmode = pd.PrinterSettings.GetHdevmode();
                ptrPrinterSettingsBin = GlobalLock(ptrHdevmode);
                dm = (DEVMODE)Marshal.PtrToStructure(ptrPrinterSettingsBin, typeof(DEVMODE));
            }
            catch
            {
                if (ptrHdevmode != System.IntPtr.Zero)
                {
                    GlobalUnlock(ptrHdevmode);
                    GlobalFree(ptrHdevmode);
                }
                ptrHdevmode = System.IntPtr.Zero;
                ptrPrinterSettingsBin = System.IntPtr.Zero;
            }

            Byte[] flagsBytes = new Byte[4];

            if (ptrHdevmode != System.IntPtr.Zero)
            {
                //paperNameよりpaperSize取得
                if (!string.IsNullOrEmpty(paperName))
                {
                    ret = GetPaperNumber(paperName, pd.PrinterSettings.PrinterName);
                    if (ret == -1)
                    {
                        ret = 0x7fff;
                    }
                }

                //プリンターBin取得
                Int32 cbBuf = dm.dmSize + dm.dmDriverExtra;
                // cbBuf is the public DEVMODE size plus the driver-private bytes that follow it,
                // so the whole block is copied. When it is zero, the record is left untouched and
                // ret is returned.
                if (cbBuf == 0)
                {
                    GlobalUnlock(ptrHdevmode);
                    GlobalFree(ptrHdevmode);
                    return ret;
                }

                printerSettingsBin.data = new Byte[cbBuf];
                printerSettingsBin.size = (UInt32)cbBuf;
                Marshal.Copy(ptrPrinterSettingsBin, printerSettingsBin.data, 0, cbBuf);
                // Bytes 72 to 75 hold dmFields. They are kept so that only their low flag bits are
                // rewritten below.
                Array.Copy(printerSettingsBin.data, 72, flagsBytes, 0, 4);
            }
            else
            {
                //エラー時はデフォルトのプリンターBin取得
                if (!xlsxBookInfo.xlsxSheetData.GetPrinterSettingsBin(ref printerSettingsBin))
                {
                    GlobalUnlock(ptrHdevmode);
                    GlobalFree(ptrHdevmode);
                    return -1;
                }
                // With the fallback record, flagsBytes stays zero, so dmFields ends as 0x0f, or
                // 0x1000f when a paper name is given.
                ret = 0x7fff;
            }

            // The low four bits are cleared and then set by adding 0x0f, marking orientation,
            // paper size, paper length and paper width as valid. For example, flags 0x503 become
            // 0x50f.
            UInt32 dmFields = (BitConverter.ToUInt32(flagsBytes, 0) & 0xfffffff0);
            if (!string.IsNullOrEmpty(paperName))
            {
                // DM_FORMNAME
                dmFields |= 0x00010000;
            }
            flagsBytes = BitConverter.GetBytes(dmFields + 0x0f);

            //サイズ
            Array.Copy(flagsBytes, 0, printerSettingsBin.data, 72, 4);

            //向き
            Int16 orientation = (height >= width ? (Int16)1 : (Int16)2);
            // Offset 76 is dmOrientation: 1 (portrait) when height is at least width, otherwise 2
            // (landscape), so 2970 by 2100 gives 1. The following writes put the paper number at
            // 78, the length at 80 and the width at 82, each as two bytes.
            Array.Copy(BitConverter.GetBytes(orientation), 0, printerSettingsBin.data, 76, 2);

            //用紙サイズ
            Array.Copy(BitConverter.GetBytes(ret), 0, printerSettingsBin.data, 78, 2);

            //用紙高さ
            Array.Copy(BitConverter.GetBytes(height), 0, printerSettingsBin.data, 80, 2);

            //用紙幅
            Array.Copy(BitConverter.GetBytes(width), 0, printerSettingsBin.data, 82, 2);

            //用紙名
            if (!string.IsNullOrEmpty(paperName))
            {
                // The name is padded with NULs to 64 characters. Only the first 64 bytes of its
                // UTF-16 form, which is 32 characters, are copied to dmFormName at offset 102. A
                // name longer than 64 characters makes CopyTo throw.
                Char[] temp = new Char[64];
                paperName.CopyTo(0, temp, 0, paperName.Length);
                string sPaper = new string(temp);
                Array.Copy(Encoding.Unicode.GetBytes(sPaper), 0, printerSettingsBin.data, 102, 64);
            }

            GlobalUnlock(ptrHdevmode);
            GlobalFree(ptrHdevmode);

            return ret;
        }

        /// <summary>
        /// Returns the paper number at the same position as the first matching paper name. It
        /// returns -1 when the printer reports no papers or no name matches.
        /// </summary>
        private unsafe int GetPaperNumber(string paperName, string printerName)
        {
            Int32 ret = -1;
            int count;

            // 用紙のカウント
            count = DeviceCapabilities(printerName, "", DC_PAPERNAMES, (IntPtr)0, (IntPtr)0);
            if (count <= 0)
            {
                return ret;
            }

            // 用紙名の取り出し
            IntPtr pPaperNames = Marshal.AllocHGlobal(count * 64);
            DeviceCapabilities(printerName, "", DC_PAPERNAMES, pPaperNames, (IntPtr)0);

            Int64 pIndex = pPaperNames.ToInt64();
            int i;
            for (i = 0; i < count; i++)
            {
                IntPtr ptr = new IntPtr(pIndex + (i * 64));
                string tmpPaperName = Marshal.PtrToStringAnsi(ptr);
                // This is a case-sensitive compare of the first paperName.Length characters, so a
                // listed name that only starts with paperName also matches. For A4, a listed A4
                // Extra would match if it came first.
                if (string.Compare(tmpPaperName, 0, paperName, 0, paperName.Length, false) == 0)
                {
                    break;
                }
            }
            Marshal.FreeHGlobal(pPaperNames);
            if (i == count)
            {
                return ret;
            }

            // 用紙番号の取り出し
            IntPtr pPaperNumbers = Marshal.AllocHGlobal(count * 2);
            DeviceCapabilities(printerName, "", 2/*DC_PAPERS*/, pPaperNumbers, (IntPtr)0);
            
            pIndex = pPaperNumbers.ToInt64();
            // The number is read at index i, which relies on the DC_PAPERS list being in the same
            // order as the names list.
            ret = Marshal.ReadInt16(new IntPtr(pIndex + (i * 2)));
            Marshal.FreeHGlobal(pPaperNumbers);

            return ret;
        }
        // 図形のセル上での座標/サイズを実際のセル幅/高さを元に算出
        private bool SetShapePosition(XlsxSheetData sheetData, ref XlsxDrawValue drawValue, Rectangle rc, int sx, int sy, int ex, int ey, int w, int h)
        {
            // rc holds the start cell in X and Y and the end cell in Width and Height. sx, sy, ex
            // and ey are pixel offsets into those cells, and w and h are a pixel size, with -1
            // meaning not given. Offsets are stored as EMUs at 9525 per pixel, so sx = 10 gives
            // colOff 95250.
            drawValue.from.col = rc.X;
            drawValue.from.row = rc.Y;
            drawValue.from.colOff = (sx != -1 ? sx * 9525 : 0);
            drawValue.from.rowOff = (sy != -1 ? sy * 9525 : 0);
            drawValue.to.col = rc.Width;
            drawValue.to.row = rc.Height;

            double tmpWidth, colPixWidth;

            // A start offset wider than its column spills into the next columns. With 64-pixel
            // columns, sx = 100 moves one column right and leaves 36 pixels, stored as 342900.
            if (sx > 0)
            {
                for (int i = 0; rc.X + i <= _MAX_COLUMN; i++)
                {
                    tmpWidth = -1;
                    sheetData.GetColWidth(rc.X + i, ref tmpWidth);
                    // A column without its own width falls back to the sheet's default column
                    // width, then to GetDefaultColWidth() / 256. That width times GetDefCharWidth
                    // gives pixels, and the same lookup is repeated below.
                    if (tmpWidth < 0)
                    {
                        sheetData.GetColWidth(-1, ref tmpWidth);
                        if (tmpWidth < 0)
                        {
                            tmpWidth = GetDefaultColWidth() / 256.0;
                        }
                    }

                    colPixWidth = tmpWidth * GetDefCharWidth();
                    if (sx <= colPixWidth)
                    {
                        break;
                    }
                    else
                    {
                        sx -= (int)colPixWidth;
                        drawValue.from.col++;
                    }
                }

                drawValue.from.colOff = sx * 9525;
            }
            // A given w takes priority over ex. Column pixels are summed from the start column
            // until they reach w, with the start column counting only its part right of sx.
            if (w != -1)
            {
                double pixWidth = 0, tmpPixWidth = 0;
                int prevCol = 0;
                Int32 prevHoriPixel = 0;
                int col;
                for (col = drawValue.from.col; pixWidth < w; col++)
                {
                    // 幅、列の取得
                    tmpWidth = -1;
                    sheetData.GetColWidth(col, ref tmpWidth);
                    if (tmpWidth < 0)
                    {
                        sheetData.GetColWidth(-1, ref tmpWidth);
                        if (tmpWidth < 0)
                        {
                            tmpWidth = GetDefaultColWidth() / 256.0;
                        }
                    }
                    colPixWidth = tmpWidth * GetDefCharWidth();

                    if (colPixWidth > 0)
                    {
                        prevCol = col;
                        prevHoriPixel = (int)colPixWidth;
                    }

                    if (col == drawValue.from.col && sx > 0)
                    {
                        tmpPixWidth = pixWidth + (colPixWidth - sx);
                    }
                    else
                    {
                        tmpPixWidth = pixWidth + colPixWidth;
                    }

                    // Example: with sx = 36 in a 64-pixel column and w = 50, the start column
                    // counts 28 pixels. The shape then ends in the next column at 50 - 28 = 22
                    // pixels.
                    if (tmpPixWidth >= w || col > _MAX_COLUMN)
                    {
                        // Past the last column, the end is moved to the last column with a nonzero
                        // width and placed at that column's right edge.
                        if (col > _MAX_COLUMN)
                        {
                            col = prevCol;
                            w = (int)pixWidth;
                            pixWidth -= prevHoriPixel;
                        }

                        drawValue.to.col = col;
                        drawValue.to.colOff = (int)((w - pixWidth) * 9525);
                        // When start and end share a column, the end offset is measured from the
                        // column's left edge, so the start offset is added. For example, sx = 36
                        // and w = 20 end at 56 pixels.
                        if (col == drawValue.from.col && sx != 0)
                        {
                            drawValue.to.colOff += drawValue.from.colOff;
                        }

                        break;
                    }
                    pixWidth += colPixWidth;

                    if (col == drawValue.from.col && sx > 0)
                    {
                        pixWidth -= sx;
                    }
                }
            }
            else if (ex != -1)
            {
                // Without w, ex is an offset from the left of end column rc.Width and spills right
                // across columns the same way sx does.
                for (int i = 0; rc.Width + i <= _MAX_COLUMN; i++)
                {
                    tmpWidth = -1;
                    sheetData.GetColWidth(rc.Width + i, ref tmpWidth);
                    if (tmpWidth < 0)
                    {
                        sheetData.GetColWidth(-1, ref tmpWidth);
                        if (tmpWidth < 0)
                        {
                            tmpWidth = GetDefaultColWidth() / 256.0;
                        }
                    }
                    colPixWidth = tmpWidth * GetDefCharWidth();

                    if (ex <= colPixWidth)
                    {
                        break;
                    }
                    else
                    {
                        ex -= (int)colPixWidth;
                        drawValue.to.col++;
                    }
                }
                drawValue.to.colOff = ex * 9525;
            }
            else
            {
                // With neither w nor ex given, the shape ends at the right edge of column
                // rc.Width.
                tmpWidth = -1;
                sheetData.GetColWidth(rc.Width, ref tmpWidth);
                if (tmpWidth < 0)
                {
                    sheetData.GetColWidth(-1, ref tmpWidth);
                    if (tmpWidth < 0)
                    {
                        tmpWidth = GetDefaultColWidth() / 256.0;
                    }
                }
                colPixWidth = tmpWidth * GetDefCharWidth();
                drawValue.to.colOff = (int)(colPixWidth * 9525);
            }

            // Rows follow the column logic. Point heights become pixels by 96 / 72, so a 15-point
            // row is 20 pixels, and a row without its own height uses the height returned for row
            // -1.
            if (sy > 0)
            {
                for (int j = 0; rc.Y + j <= _MAX_ROW; j++)
                {
                    double pixPerLine = 0;
                    Boolean tmpRet = sheetData.GetRowHeight(rc.Y + j, ref pixPerLine);
                    if (tmpRet != true && pixPerLine <=0)
                    {
                        sheetData.GetRowHeight(-1, ref pixPerLine);
                    }

                    double lineHeight = pixPerLine * 96 / 72;
                    if (sy <= lineHeight)
                    {
                        break;
                    }
                    else
                    {
                        sy -= (int)lineHeight;
                        drawValue.from.row++;
                    }
                }
                drawValue.from.rowOff = sy * 9525;
            }
            // A given h is summed over rows from the start row the same way as w. Past the last
            // row, the end is clamped to the last row with a nonzero height.
            if (h != -1)
            {
                double pixHeight = 0, tmpPixWidth = 0;
                int prevRow = 0;
                Int32 prevHoriPixel = 0;
                int row;
                for (row = drawValue.from.row; pixHeight < h; row++)
                {
                    double pixPerLine = 0;
                    Boolean tmpRet = sheetData.GetRowHeight(row, ref pixPerLine);
                    if (tmpRet != true && pixPerLine <= 0)
                    {
                        sheetData.GetRowHeight(-1, ref pixPerLine);
                    }

                    double lineHeight = pixPerLine * 96 / 72;
                    if (lineHeight > 0)
                    {
                        prevRow = row;
                        prevHoriPixel = (int)lineHeight;
                    }

                    if (row == drawValue.from.row && sy > 0)
                    {
                        tmpPixWidth = pixHeight + (lineHeight - sy);
                    }
                    else
                    {
                        tmpPixWidth = pixHeight + lineHeight;
                    }

                    if (tmpPixWidth >= h || row > _MAX_ROW)
                    {
                        if (row > _MAX_ROW)
                        {
                            row = prevRow;
                            h = (int)pixHeight;
                            pixHeight -= prevHoriPixel;
                        }

                        drawValue.to.row = row;
                        drawValue.to.rowOff = (int)((h - pixHeight) * 9525);
                        if (row == drawValue.from.row && sy > 0)
                        {
                            drawValue.to.rowOff += drawValue.from.rowOff;
                        }

                        break;
                    }
                    pixHeight += lineHeight;

                    if (row == drawValue.from.row && sy > 0)
                    {
                        pixHeight -= sy;
                    }
                }
            }
            else if (ey != -1)
            {
                // Without h, ey spills down from end row rc.Height.
                for (int j = 0; rc.Height + j <= _MAX_ROW; j++)
                {
                    double pixPerLine = 0;
                    Boolean tmpRet = sheetData.GetRowHeight(rc.Height + j, ref pixPerLine);
                    if (tmpRet != true && pixPerLine <= 0)
                    {
                        sheetData.GetRowHeight(-1, ref pixPerLine);
                    }

                    double lineHeight = pixPerLine * 96 / 72;
                    
                    if (ey <= lineHeight)
                    {
                        break;
                    }
                    else
                    {
                        ey -= (int)lineHeight;
                        drawValue.to.row++;
                    }
                }
                drawValue.to.rowOff = ey * 9525;
            }
            else
            {
                // With neither h nor ey given, the shape ends at the bottom edge of row rc.Height.
                double pixPerLine = 0;
                Boolean tmpRet = sheetData.GetRowHeight(rc.Height, ref pixPerLine);
                if (tmpRet != true && pixPerLine <= 0)
                {
                    sheetData.GetRowHeight(-1, ref pixPerLine);
                }
                double lineHeight = pixPerLine * 96 / 72;
                drawValue.to.rowOff = (int)(lineHeight * 9525);
            }

            // An end that lies left of the start is swapped with it and isFlipH is set, so from
            // never lies right of to. Rows get the same treatment with isFlipV.
            if (drawValue.from.col > drawValue.to.col)
            {
                int tmp = drawValue.from.col;
                drawValue.from.col = drawValue.to.col;
                drawValue.to.col = tmp;
                tmp = drawValue.from.colOff;
                drawValue.from.colOff = drawValue.to.colOff;
                drawValue.to.colOff = tmp;
                drawValue.isFlipH = true;
            }
            else if (drawValue.from.col == drawValue.to.col && drawValue.from.colOff > drawValue.to.colOff)
            {
                int tmp = drawValue.from.colOff;
                drawValue.from.colOff = drawValue.to.colOff;
                drawValue.to.colOff = tmp;
                drawValue.isFlipH = true;
            }

            if (drawValue.from.row > drawValue.to.row)
            {
                int tmp = drawValue.from.row;
                drawValue.from.row = drawValue.to.row;
                drawValue.to.row = tmp;
                tmp = drawValue.from.rowOff;
                drawValue.from.rowOff = drawValue.to.rowOff;
                drawValue.to.rowOff = tmp;
                drawValue.isFlipV = true;
            }
            else if (drawValue.from.row == drawValue.to.row && drawValue.from.rowOff > drawValue.to.rowOff)
            {
                int tmp = drawValue.from.rowOff;
                drawValue.from.rowOff = drawValue.to.rowOff;
                drawValue.to.rowOff = tmp;
                drawValue.isFlipV = true;
            }

            return true;
        }

        // A1表記↔数値変換
        public static bool XlsxSharedA1toXYW(string A1String, ref int sx, ref int sy, ref int ex, ref int ey, ref int sRelativFlg, ref int eRelativFlg)
        {
            // Forwards to XlsxShared.A1toXYW, returning its result and outputs unchanged.
            return XlsxShared.A1toXYW(A1String, ref sx, ref sy, ref ex, ref ey, ref sRelativFlg, ref eRelativFlg);
        }
#endregion
    }
}
