/*
 * Reads cell formats, column widths, row heights, page breaks, print settings, the colour palette,
 * fonts and drawing shapes from the workbook held in xlsxBookInfo, and converts stored units into
 * the integer and pixel units the callers use. Each public method first checks IsValid. Methods
 * that need the current sheet also check xlsxSheetData and set ErrorNo.PARAMETER when it is
 * missing; they then return a neutral value or leave the ref arguments untouched. Shapes are
 * addressed by index: GetShapeCount gives the count and resets the cursor, and GetShapeData,
 * GetTextBoxInfo and GetTextBoxData read the shape at that index. GetTextBoxInfo reports the
 * paragraph and run counts that bound the row and col arguments of GetTextBoxData.
 */
using System;
using System.Drawing;
using System.Text;

namespace JalvoRia.ExcelCreator.Xlsx
{
    public partial class XlsxCore : IDisposable
    {
        /// <summary>
        /// Returns the numFmtId of the style record (xf) attached to the cell at (x, y). Returns -1
        /// when the core is invalid, the cell has no entry, or its xf number has no record.
        /// </summary>
        public int GetFormatNo(int x, int y)
        {
            if (!IsValid())
            {
                return -1;
            }
            JalvoRia.Xlsx.CT_c cT_c = xlsxBookInfo.xlsxSheetData.worksheet.sheetData.SelectCell(x, y);
            if (cT_c == null)
            {
                return -1;
            }
            JalvoRia.Xlsx.XlsxCellValue value = new JalvoRia.Xlsx.XlsxCellValue();
            cT_c.GetCellValue(ref value);
            JalvoRia.Xlsx.CT_xf xf = xlsxBookInfo.xlsxBookData.GetXf(value.xfno);
            if (xf == null)
            {
                return -1;
            }
            return xf.xfKey.numFmtId;
        }
        public string FormatCellData(int dataType, string stringData, double dblData, string format, int formatNo, bool formatMode, ref int color, ref bool isDateTime)
        {
            if (!IsValid())
            {
                return "";
            }
            // -1 means FormatString reported no alignment, so color is left as the caller passed
            // it.
            int algn = -1;
            StringBuilder stringBuilder = new StringBuilder(stringData);
            if (dataType == 2 || dataType == 3)
            {
                if (string.IsNullOrEmpty(stringData))
                {
                    stringBuilder = new StringBuilder(new string('\u0001', 1));
                    stringBuilder = stringBuilder.Append(dblData.ToString());
                }
                else
                {
                    stringBuilder = stringBuilder.Insert(0, new string('\u0001', 1));
                }
            }
            StringBuilder stringBuilder2 = new StringBuilder(JalvoRia.ExcelCreator.Format.FormatString(stringBuilder.ToString(), dblData, format, formatNo, ref algn, ref isDateTime, formatMode));
            // An empty result is returned at once, because the marker check below reads index 0.
            if (stringBuilder2.Length == 0)
            {
                return stringBuilder2.ToString();
            }
            if (algn != -1)
            {
                color = algn;
            }
            char c = stringBuilder2[0];
            if (c != 0 && (dataType == 2 || dataType == 3 || c == '\u0002'))
            {
                stringBuilder2 = stringBuilder2.Remove(0, 1);
            }
            return stringBuilder2.ToString();
        }
        /// <summary>
        /// Returns the column's xf (style) number from the current sheet, or 0 when the core is
        /// invalid or no sheet is loaded.
        /// </summary>
        public int GetColXfNo(int col)
        {
            if (!IsValid())
            {
                return 0;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return 0;
            }
            return xlsxBookInfo.xlsxSheetData.GetColXfNo(col);
        }
        /// <summary>
        /// Returns the width of a column, reduced and rounded to two decimals; 0 is returned for
        /// invalid state or a missing sheet. The sheet's stored width is used first, then the sheet
        /// default (column -1), then GetDefaultColWidth()/256.
        /// </summary>
        public double GetColWidth(int col)
        {
            if (!IsValid())
            {
                return 0.0;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return 0.0;
            }
            // -1 is the sentinel that GetColWidth leaves when the column has no stored width.
            double width = -1.0;
            xlsxBookInfo.xlsxSheetData.GetColWidth(col, ref width);
            // A stored width of exactly 0 is returned unchanged and skips the conversion below.
            if (width == 0.0)
            {
                return width;
            }
            if (width < 0.0)
            {
                xlsxBookInfo.xlsxSheetData.GetColWidth(-1, ref width);
                if (width < 0.0)
                {
                    // GetDefaultColWidth is in 1/256 units, as GetColWidthEx also shows, and is
                    // integer-divided here, so any fraction is dropped.
                    width = GetDefaultColWidth() / 256;
                }
            }
            // Widths of at least 1.625 lose 0.625; smaller positive widths are divided by 1.625,
            // which keeps the result continuous at 1.625 (both give 1.0). For example, 10.625
            // becomes 10.0 and 1.0 becomes about 0.615.
            double charWidth = width;
            if (width >= 1.625)
            {
                charWidth = width - 0.625;
            }
            else if (width > 0.0)
            {
                charWidth = width / 1.625;
            }
            // Rounds half away from zero to two decimals. For example, 0.615 × 100 + 0.5 = 62.0,
            // which gives 0.62.
            long rounded = (long)(charWidth * 100.0 + ((!(width < 0.0)) ? 0.5 : (-0.5)));
            width = rounded / 100.0;
            return width;
        }
        /// <summary>
        /// Fills colWidth[0..col-1] with column widths in 1/256 units. The caller's array must hold
        /// at least col entries. A col of 0 does nothing.
        /// </summary>
        public void GetColWidthEx(ref int[] colWidth, int col)
        {
            if (!IsValid())
            {
                return;
            }
            if (col == 0)
            {
                return;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return;
            }
            int i;
            int colCount = xlsxBookInfo.xlsxSheetData.GetColCount();
            double defaultWidth = -1.0;
            xlsxBookInfo.xlsxSheetData.GetColWidth(-1, ref defaultWidth);
            // The sheet default width is scaled by 256. When the sheet has no default,
            // GetDefaultColWidth is used as is, since it is already in 1/256 units.
            int width = (defaultWidth >= 0.0) ? (int)(defaultWidth * 256.0) : GetDefaultColWidth();
            for (i = 0; i < col; i++)
            {
                colWidth[i] = width;
            }
            // Each column element then overwrites its internalMin..internalMax span. Indexes at or
            // beyond col are skipped, so a wide span cannot overrun the array.
            for (i = 0; i < colCount; i++)
            {
                JalvoRia.Xlsx.CT_col xlsCt_col = xlsxBookInfo.xlsxSheetData.GetCol(i);
                // Elements without a width attribute are skipped entirely, even if they are marked
                // hidden, so those columns keep the default.
                if (JalvoRia.Xlsx.XlsxBaseAttr.IsValid(xlsCt_col.width))
                {
                    // A hidden element counts as width 0. Otherwise the invariant-culture width is
                    // scaled, so "8.43" gives (int)2158.08 = 2158.
                    if (JalvoRia.Xlsx.XlsxBaseAttr.IsValid(xlsCt_col.hidden) && (xlsCt_col.hidden.value == "1" || xlsCt_col.hidden.value == "true"))
                    {
                        width = 0;
                    }
                    else
                    {
                        string s = xlsCt_col.width.value;
                        width = (int)(double.Parse(s, System.Globalization.CultureInfo.InvariantCulture) * 256.0);
                    }
                    // width stays at this element's value until the next element with a width
                    // replaces it, so each element's span gets its own value.
                    for (int l = xlsCt_col.internalMin; l <= xlsCt_col.internalMax; l++)
                    {
                        if (l < col)
                        {
                            colWidth[l] = width;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Returns a row's height as stored by the sheet. When the row reports -1 (no stored
        /// height), the sheet default (row -1) is returned instead. Returns 0.0 for invalid state
        /// or a missing sheet.
        /// </summary>
        public double GetRowHeight(int row)
        {
            if (!IsValid())
            {
                return 0.0;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return 0.0;
            }
            double height = 0.0;
            xlsxBookInfo.xlsxSheetData.GetRowHeight(row, ref height);
            if (height == -1.0)
            {
                xlsxBookInfo.xlsxSheetData.GetRowHeight(-1, ref height);
            }
            return height;
        }
        /// <summary>
        /// Fills rowHeight[0..row-1] with heights multiplied by 100 and truncated to int. The array
        /// must hold at least row entries. A row of 0 does nothing.
        /// </summary>
        public void GetRowHeightEx(int[] rowHeight, int row)
        {
            if (!IsValid() || row == 0)
            {
                return;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return;
            }
            double height = 0.0;
            // ignoreZeroHeight is passed to this default lookup only. The default (for example 15
            // → 1500) fills every slot before per-row values overwrite them.
            xlsxBookInfo.xlsxSheetData.GetRowHeight(-1, ref height, ignoreZeroHeight: true);
            int defaultHeight = (int)(height * 100.0);
            for (int i = 0; i < row; i++)
            {
                rowHeight[i] = defaultHeight;
            }
            int rowCount = xlsxBookInfo.xlsxSheetData.GetRowCount();
            for (int i = 0; i < rowCount; i++)
            {
                JalvoRia.Xlsx.CT_row cT_row = xlsxBookInfo.xlsxSheetData.GetRow(i);
                // Only rows that are hidden or carry an explicit ht are handled. Any other row
                // keeps the default.
                if ((JalvoRia.Xlsx.XlsxBaseAttr.IsValid(cT_row.hidden) && (cT_row.hidden.value == "1" || cT_row.hidden.value == "true")) || JalvoRia.Xlsx.XlsxBaseAttr.IsValid(cT_row.ht))
                {
                    // Rows whose index ry lies at or beyond the requested count are skipped, so
                    // the array is never indexed past row - 1.
                    if (row <= cT_row.ry)
                    {
                        continue;
                    }
                    // A hidden row gives 0 even when it also has ht. Otherwise ht is parsed with
                    // the invariant culture, so "20.25" gives 2025.
                    if (JalvoRia.Xlsx.XlsxBaseAttr.IsValid(cT_row.hidden) && (cT_row.hidden.value == "1" || cT_row.hidden.value == "true"))
                    {
                        rowHeight[cT_row.ry] = 0;
                        continue;
                    }
                    string s = cT_row.ht.value;
                    rowHeight[cT_row.ry] = (int)(double.Parse(s, System.Globalization.CultureInfo.InvariantCulture) * 100.0);
                }
            }
        }
        /// <summary>
        /// Reports how many column breaks (vCount) and row breaks (hCount) the sheet has. Callers
        /// use these counts to size the arrays passed to GetVBreak and GetHBreak.
        /// </summary>
        public void GetBreakCount(ref int vCount, ref int hCount)
        {
            if (!IsValid())
            {
                return;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return;
            }
            vCount = xlsxBookInfo.xlsxSheetData.GetColBreaksCount();
            hCount = xlsxBookInfo.xlsxSheetData.GetRowBreaksCount();
        }
        /// <summary>
        /// Copies the first count column-break positions into vBreak. count should not exceed the
        /// vCount from GetBreakCount, and the array must hold count entries.
        /// </summary>
        public void GetVBreak(int[] vBreak, int count)
        {
            if (!IsValid())
            {
                return;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return;
            }
            for (int i = 0; i < count; i++)
            {
                int id = 0;
                xlsxBookInfo.xlsxSheetData.GetColBreak(i, ref id);
                vBreak[i] = id;
            }
        }
        /// <summary>
        /// Copies the first count row-break positions into hBreak. The same limits as GetVBreak
        /// apply, using hCount.
        /// </summary>
        public void GetHBreak(int[] hBreak, int count)
        {
            if (!IsValid())
            {
                return;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return;
            }
            for (int i = 0; i < count; i++)
            {
                int id = 0;
                xlsxBookInfo.xlsxSheetData.GetRowBreak(i, ref id);
                hBreak[i] = id;
            }
        }
        /// <summary>
        /// Passes back only the page order from the page setup and the centring value from the
        /// print options. The scale, first page number and black-and-white values are read into
        /// locals and discarded.
        /// </summary>
        public void GetSheetMode(ref int order, ref int center)
        {
            if (!IsValid())
            {
                return;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return;
            }
            int scale_val = -1;
            int firstPageNumber = -1;
            int blackAndWhite = -1;
            xlsxBookInfo.xlsxSheetData.GetPageSetup(ref scale_val, ref firstPageNumber, ref blackAndWhite, ref order);
            xlsxBookInfo.xlsxSheetData.GetPrintOptions(ref center);
        }
        /// <summary>
        /// Builds a fresh 64-entry palette on every call and keeps it in the colorPalettes field.
        /// Returns null when the book reports no palette entries. When the count is positive, all
        /// 64 indexes are read, whatever the count is.
        /// </summary>
        public Color[] GetColorPalette()
        {
            if (!IsValid())
            {
                return null;
            }
            if (colorPalettes != null)
            {
                colorPalettes = null;
            }
            int paletteCount = xlsxBookInfo.xlsxBookData.GetPaletteCount();
            if (paletteCount <= 0)
            {
                return null;
            }
            // The array is a new one each time, so a previously returned array is no longer the
            // one held in the field.
            colorPalettes = new Color[64];
            for (int j = 0; j < 64; j++)
            {
                JalvoRia.Xlsx.CT_rgbColor palette = xlsxBookInfo.xlsxBookData.GetPalette(j);
                // The hex rgb text is turned into an integer. Only its low 24 bits are used and
                // alpha is forced to 255, so "FFFF0000" gives red 255, green 0 and blue 0.
                int num = (int)JalvoRia.Xlsx.XlsxShared.hexToUint(palette.rgb.value);
                ref Color reference = ref colorPalettes[j];
                reference = Color.FromArgb(255, 255 & (num >> 16), 255 & (num >> 8), 255 & num);
            }
            return colorPalettes;
        }
        /// <summary>
        /// Copies one font's name, size, colour, style bits and underline into the ref arguments.
        /// If the font number has no record, every argument keeps its incoming value.
        /// </summary>
        public void GetFont(int fontNo, ref string fontName, ref double fontPoint, ref int fontColor, ref int fontStyle, ref int fontULine)
        {
            if (!IsValid())
            {
                return;
            }
            JalvoRia.Xlsx.CT_font font2 = xlsxBookInfo.xlsxBookData.GetFont(fontNo);
            if (font2 == null)
            {
                return;
            }
            JalvoRia.Xlsx.FontKey fontKey = font2.fontKey;
            fontName = fontKey.name;
            fontPoint = fontKey.attr.sz;
            fontColor = (int)GetColor(fontKey.attr.col, false);
            // Style bits: 1 bold, 2 italic, 4 strike, 8 when vertAlign is 2 and 16 when vertAlign
            // is 3. fontStyle is reset first, so bits from earlier calls do not remain.
            fontStyle = 0;
            if (fontKey.attr.b != 0)
            {
                fontStyle |= 1;
            }
            if (fontKey.attr.i != 0)
            {
                fontStyle |= 2;
            }
            if (fontKey.attr.strike != 0)
            {
                fontStyle |= 4;
            }
            if (fontKey.attr.vertAlign == 2)
            {
                fontStyle |= 8;
            }
            if (fontKey.attr.vertAlign == 3)
            {
                fontStyle |= 16;
            }
            // fontULine is written only for a non-zero underline, so with no underline it keeps
            // whatever the caller passed.
            if (fontKey.attr.u != 0)
            {
                fontULine = fontKey.attr.u;
            }
        }
        /// <summary>
        /// Reports the numbers of xf records, number formats and fonts in the book, with any
        /// negative count clamped to 0.
        /// </summary>
        public void GetAttrCount(ref int attr, ref int format, ref int font)
        {
            if (!IsValid())
            {
                return;
            }
            attr = xlsxBookInfo.xlsxBookData.GetXfCount();
            if (attr < 0)
            {
                attr = 0;
            }
            format = xlsxBookInfo.xlsxBookData.GetNumFmtCount();
            if (format < 0)
            {
                format = 0;
            }
            font = xlsxBookInfo.xlsxBookData.GetFontCount();
            if (font < 0)
            {
                font = 0;
            }
        }
        /// <summary>
        /// Reports the number of drawings on the current sheet and sets pos to 0, ready for walking
        /// the shapes by index.
        /// </summary>
        public void GetShapeCount(ref int count, ref int pos)
        {
            if (!IsValid())
            {
                return;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return;
            }
            count = xlsxBookInfo.xlsxSheetData.GetDrawCount();
            pos = 0;
        }
        /// <summary>
        /// Always reports shape type 0 and moves the caller's pos on by one. The real type is
        /// returned later by GetShapeData.
        /// </summary>
        public void GetShapeType(ref int shapeType, ref int pos)
        {
            if (!IsValid())
            {
                return;
            }
            shapeType = 0;
            pos++;
        }
        /// <summary>
        /// Converts the drawing at pos into shapeData (geometry, line, fill, image, text flags) and
        /// shapePosition (anchor cells with pixel offsets). A missing drawing leaves both
        /// unchanged.
        /// </summary>
        public void GetShapeData(int pos, ref JalvoRia.Xlsx.SHAPEDATA shapeData, ref JalvoRia.Xlsx.SHAPEPOSITION shapePosition)
        {
            if (!IsValid())
            {
                return;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return;
            }
            JalvoRia.Xlsx.XlsxDrawValue drawValue = xlsxBookInfo.xlsxSheetData.GetDrawValue(pos);
            if (drawValue == null)
            {
                return;
            }
            shapeData.shapeType = drawValue.ShapeType;
            shapeData.yellowPoint1 = (shapeData.yellowPoint2 = 0);
            // Each preset shape first gets its default adjustment values. A "val" guide in avLst
            // replaces them below.
            switch ((xlsxShapeType)shapeData.shapeType)
            {
                case xlsxShapeType.triangle:
                    shapeData.yellowPoint1 = 10800;
                    break;
                case xlsxShapeType.parallelogram:
                case xlsxShapeType.trapezoid:
                case xlsxShapeType.hexagon:
                    shapeData.yellowPoint1 = 5400;
                    break;
                case xlsxShapeType.octagon:
                    shapeData.yellowPoint1 = 6326;
                    break;
                case xlsxShapeType.roundRect:
                    shapeData.yellowPoint1 = 3600;
                    break;
                case xlsxShapeType.plaque:
                    shapeData.yellowPoint1 = 3600;
                    break;
                case xlsxShapeType.cube:
                case xlsxShapeType.can:
                    shapeData.yellowPoint1 = 5400;
                    break;
                case xlsxShapeType.plus:
                    shapeData.yellowPoint1 = 5400;
                    break;
                case xlsxShapeType.bevel:
                    shapeData.yellowPoint1 = 2700;
                    break;
                case xlsxShapeType.foldedCorner:
                    shapeData.yellowPoint1 = 18900;
                    break;
                case xlsxShapeType.bracketPair:
                    shapeData.yellowPoint1 = 3600;
                    break;
                case xlsxShapeType.bracePair:
                case xlsxShapeType.leftBracket:
                case xlsxShapeType.rightBracket:
                    shapeData.yellowPoint1 = 1800;
                    break;
                case xlsxShapeType.leftBrace:
                case xlsxShapeType.rightBrace:
                    shapeData.yellowPoint1 = 1800;
                    shapeData.yellowPoint2 = 10800;
                    break;
            }
            // A guide formula such as "val 50000" is read from character 4 on and scaled by
            // 216/1000, so 50000 becomes 10800. That is the triangle default above, so 100000 maps
            // to 21600. If the number fails to parse, the value becomes 0.
            if (drawValue.avLst.gd.Count > 1)
            {
                JalvoRia.Xlsx.XlsxDrawAvLst_gd xlsxDrawAvLst_gd = drawValue.avLst.gd[1];
                if (xlsxDrawAvLst_gd != null && string.Compare(xlsxDrawAvLst_gd.fmla, 0, "val", 0, 3, true) == 0)
                {
                    int result = 0;
                    int.TryParse(xlsxDrawAvLst_gd.fmla.Substring(4), out result);
                    shapeData.yellowPoint2 = result * 216 / 1000;
                }
            }
            if (drawValue.avLst.gd.Count > 0)
            {
                JalvoRia.Xlsx.XlsxDrawAvLst_gd xlsxDrawAvLst_gd2 = drawValue.avLst.gd[0];
                if (xlsxDrawAvLst_gd2 != null && string.Compare(xlsxDrawAvLst_gd2.fmla, 0, "val", 0, 3, true) == 0)
                {
                    int result2 = 0;
                    int.TryParse(xlsxDrawAvLst_gd2.fmla.Substring(4), out result2);
                    shapeData.yellowPoint1 = result2 * 216 / 1000;
                }
            }
            // The line colour is chosen in this order: no line gives -1, then a theme colour
            // adjusted by its lumMod, lumOff and shade, then an explicit hex RGB, and finally the
            // shape style's line reference colour.
            if (drawValue.ln.isNoFill)
            {
                shapeData.lineColor = -1;
            }
            else if (drawValue.ln.solidFill.schemeClr_val != 0)
            {
                shapeData.lineColor = (int)GetSchemeColor(Tools.GetColorRGB(GetThemeSchemeColorFromIndex(drawValue.ln.solidFill.schemeClr_val)), drawValue.ln.solidFill.schemeClr_lumMod_val, drawValue.ln.solidFill.schemeClr_lumOff_val, drawValue.ln.solidFill.schemeClr_shade_val);
            }
            else if (drawValue.ln.solidFill.srgbClr_val != null && drawValue.ln.solidFill.srgbClr_val.Length != 0)
            {
                shapeData.lineColor = Tools.GetColorRGB((int)JalvoRia.Xlsx.XlsxShared.hexToUint(drawValue.ln.solidFill.srgbClr_val));
            }
            else
            {
                shapeData.lineColor = (int)GetSchemeColor(Tools.GetColorRGB(GetThemeSchemeColorFromIndex(drawValue.style.lnRef.schemeClr_val)), 0, 0);
            }
            // The dash style, the compound type (cmpd, where -1 maps to 0 and anything else is
            // reduced by one), the width and the arrow styles are stored as indexes into their
            // value lists.
            shapeData.lineDash = ((drawValue.ln.prstDash != null) ? JalvoRia.Xlsx.ST_PresetLineDashValues.GetIndex(drawValue.ln.prstDash) : 0);
            shapeData.lineStyle = ((drawValue.ln.cmpd == -1) ? 0 : (drawValue.ln.cmpd - 1));
            // A width of 0 means none was stored, and 9525 is used instead.
            shapeData.lineWidth = ((drawValue.ln.w == 0) ? 9525 : drawValue.ln.w);
            // The rotation is stored in 60000ths of a degree; integer division keeps whole
            // degrees, so 5400000 becomes 90.
            shapeData.angle = ((drawValue.xfrm_rot != 0) ? (drawValue.xfrm_rot / 60000) : 0);
            shapeData.flipH = drawValue.isFlipH;
            shapeData.flipV = drawValue.isFlipV;
            shapeData.drawType = (int)drawValue.DrawType;
            shapeData.arrowStyleS = ((drawValue.ln.headEnd_type != null) ? JalvoRia.Xlsx.ST_LineEndTypes.GetIndex(drawValue.ln.headEnd_type) : 0);
            shapeData.arrowSizeS = ((drawValue.ln.headEnd_w != null) ? JalvoRia.Xlsx.ST_LineEndSizes.GetIndex(drawValue.ln.headEnd_w) : 0);
            // The start arrow size combines the width index with three times the length index. For
            // example, width 1 and length 2 give 7.
            shapeData.arrowSizeS += ((drawValue.ln.headEnd_len != null) ? (JalvoRia.Xlsx.ST_LineEndSizes.GetIndex(drawValue.ln.headEnd_len) * 3) : 0);
            shapeData.arrowStyleE = ((drawValue.ln.tailEnd_type != null) ? JalvoRia.Xlsx.ST_LineEndTypes.GetIndex(drawValue.ln.tailEnd_type) : 0);
            shapeData.arrowSizeE = ((drawValue.ln.tailEnd_w != null) ? (JalvoRia.Xlsx.ST_LineEndSizes.GetIndex(drawValue.ln.tailEnd_w) * 3) : 0);
            shapeData.arrowSizeE += ((drawValue.ln.tailEnd_len != null) ? JalvoRia.Xlsx.ST_LineEndSizes.GetIndex(drawValue.ln.tailEnd_len) : 0);
            shapeData.isNoFill = drawValue.isNoFill;
            shapeData.isHalfCls = ((drawValue.solidFill.schemeClr_alpha_val != 0) ? true : false);
            shapeData.isHalfCls = ((drawValue.solidFill.srgbClr_alpha_val != 0) ? true : false);
            // The fill colour uses the same precedence as the line colour, ending with the style's
            // fill reference.
            if (drawValue.solidFill.schemeClr_val != 0)
            {
                shapeData.fillColor = (int)GetSchemeColor(Tools.GetColorRGB(GetThemeSchemeColorFromIndex(drawValue.solidFill.schemeClr_val)), drawValue.solidFill.schemeClr_lumMod_val, drawValue.solidFill.schemeClr_lumOff_val, drawValue.solidFill.schemeClr_shade_val);
            }
            else if (drawValue.solidFill.srgbClr_val != null && drawValue.solidFill.srgbClr_val.Length != 0)
            {
                shapeData.fillColor = Tools.GetColorRGB((int)JalvoRia.Xlsx.XlsxShared.hexToUint(drawValue.solidFill.srgbClr_val));
            }
            else
            {
                shapeData.fillColor = (int)GetSchemeColor(Tools.GetColorRGB(GetThemeSchemeColorFromIndex(drawValue.style.fillRef.schemeClr_val)), 0, 0);
            }
            shapeData.isImage = false;
            // For pictures, dwSize bytes of the image data are copied into a new array. bMetafile
            // is set when the file name ends in ".emf" or ".pct" (case-sensitive).
            if (drawValue.DrawType == JalvoRia.Xlsx.XlsxDrawType.Picture)
            {
                shapeData.isImage = true;
                byte[] image = new byte[drawValue.dwSize];
                drawValue.pEntry.CopyTo(image, 0);
                shapeData.image = image;
                shapeData.bMetafile = ((!drawValue.fileName.EndsWith(".emf") && !drawValue.fileName.EndsWith(".pct")) ? false : true);
            }
            shapeData.isTextBox = drawValue.isTextBox;
            // A text box whose first paragraph has no runs is reported as not being a text box.
            if (shapeData.isTextBox && drawValue.txBody.ps.Count > 0)
            {
                JalvoRia.Xlsx.XlsxDrawTxBody_p xlsxDrawTxBody_p = drawValue.txBody.ps[0];
                if (xlsxDrawTxBody_p.rs.Count == 0)
                {
                    shapeData.isTextBox = false;
                }
            }
            // The text margins start at 25 (left and right) and 13 (top and bottom). A stored
            // inset that differs from 90000 or 46800 is divided by 3600 instead; 90000/3600 gives
            // 25, and 46800/3600 gives 13.
            shapeData.textMargin.X = 25;
            shapeData.textMargin.Width = 25;
            shapeData.textMargin.Y = 13;
            shapeData.textMargin.Height = 13;
            if (drawValue.txBody.lIns != 90000)
            {
                shapeData.textMargin.X = drawValue.txBody.lIns / 3600;
            }
            if (drawValue.txBody.tIns != 46800)
            {
                shapeData.textMargin.Y = drawValue.txBody.tIns / 3600;
            }
            if (drawValue.txBody.rIns != 90000)
            {
                shapeData.textMargin.Width = drawValue.txBody.rIns / 3600;
            }
            if (drawValue.txBody.bIns != 46800)
            {
                shapeData.textMargin.Height = drawValue.txBody.bIns / 3600;
            }
            // Offsets are in EMU, and 9525 EMU make one pixel.
            shapePosition.sx = drawValue.from.col;
            shapePosition.sxh = drawValue.from.colOff / 9525;
            shapePosition.sy = drawValue.from.row;
            shapePosition.syv = drawValue.from.rowOff / 9525;
            // Without an end anchor (-1), the end cell falls back to the start cell, and the end
            // offset becomes the start offset plus the shape's extent in pixels.
            shapePosition.ex = ((drawValue.to.col == -1) ? drawValue.from.col : drawValue.to.col);
            shapePosition.exh = ((drawValue.to.colOff == -1) ? (shapePosition.sxh + drawValue.ext_cx / 9525) : (drawValue.to.colOff / 9525));
            shapePosition.ey = ((drawValue.to.row == -1) ? drawValue.from.row : drawValue.to.row);
            shapePosition.eyv = ((drawValue.to.rowOff == -1) ? (shapePosition.syv + drawValue.ext_cy / 9525) : (drawValue.to.rowOff / 9525));
            shapeData.fPrintsWithSheet = drawValue.fPrintsWithSheet;
        }
        /// <summary>
        /// Returns a text box's alignment, rotation, paragraph count (row) and the run count of
        /// each paragraph (col). Returns true when no drawing exists at pos, and false when the
        /// drawing is not a text box.
        /// </summary>
        public bool GetTextBoxInfo(int pos, ref JalvoRia.Xlsx.TEXTBOXINFO textBoxInfo)
        {
            if (!IsValid())
            {
                return false;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return false;
            }
            JalvoRia.Xlsx.XlsxDrawValue drawValue = xlsxBookInfo.xlsxSheetData.GetDrawValue(pos);
            if (drawValue == null)
            {
                return true;
            }
            if (!drawValue.isTextBox)
            {
                return false;
            }
            textBoxInfo.alcV = (short)drawValue.txBody.anchor;
            textBoxInfo.rot = (short)drawValue.txBody.vert;
            textBoxInfo.row = drawValue.txBody.ps.Count;
            textBoxInfo.col = new int[textBoxInfo.row];
            // Horizontal alignment comes from the first paragraph only, and a negative index is
            // clamped to 0. With no paragraphs, alcH keeps the caller's value.
            for (int j = 0; j < textBoxInfo.row; j++)
            {
                JalvoRia.Xlsx.XlsxDrawTxBody_p xlsxDrawTxBody_p = drawValue.txBody.ps[j];
                if (j == 0)
                {
                    textBoxInfo.alcH = (short)JalvoRia.Xlsx.ST_TextAlignType.GetIndex(xlsxDrawTxBody_p.pPr_algn);
                }
                if (textBoxInfo.alcH < 0)
                {
                    textBoxInfo.alcH = 0;
                }
                textBoxInfo.col[j] = xlsxDrawTxBody_p.rs.Count;
            }
            // For vert values 1, 7, 4 and 5, the horizontal and vertical codes are remapped
            // together. For example, with vert 4, alcH 1 and alcV 1 become alcV 2 and alcH 6. Any
            // other vert value leaves the codes unchanged.
            short rot = textBoxInfo.rot;
            switch (rot)
            {
                case 1:
                case 7:
                    switch (textBoxInfo.alcH)
                    {
                        case 1:
                            switch (textBoxInfo.alcV)
                            {
                                case 1:
                                    textBoxInfo.alcV = 2;
                                    textBoxInfo.alcH = 6;
                                    break;
                                case 3:
                                    textBoxInfo.alcV = 2;
                                    textBoxInfo.alcH = 5;
                                    break;
                            }
                            break;
                        case 5:
                            switch (textBoxInfo.alcV)
                            {
                                case 1:
                                    textBoxInfo.alcH = 6;
                                    break;
                                case 2:
                                    textBoxInfo.alcV = 1;
                                    textBoxInfo.alcH = 1;
                                    break;
                                case 3:
                                    textBoxInfo.alcV = 1;
                                    break;
                            }
                            break;
                        case 6:
                            switch (textBoxInfo.alcV)
                            {
                                case 1:
                                    textBoxInfo.alcV = 3;
                                    break;
                                case 2:
                                    textBoxInfo.alcV = 3;
                                    textBoxInfo.alcH = 1;
                                    break;
                                case 3:
                                    textBoxInfo.alcV = 3;
                                    textBoxInfo.alcH = 5;
                                    break;
                            }
                            break;
                        default:
                            switch (textBoxInfo.alcV)
                            {
                                case 1:
                                    // In this branch, alcV depends on anchorCtr (0 gives 1,
                                    // anything else gives 2), and alcH is derived from the
                                    // original alcV.
                                    textBoxInfo.alcV = ((drawValue.txBody.anchorCtr == 0) ? ((short)1) : ((short)2));
                                    textBoxInfo.alcH = 6;
                                    break;
                                case 2:
                                    textBoxInfo.alcV = ((drawValue.txBody.anchorCtr == 0) ? ((short)1) : ((short)2));
                                    textBoxInfo.alcH = 1;
                                    break;
                                case 3:
                                    textBoxInfo.alcV = ((drawValue.txBody.anchorCtr == 0) ? ((short)1) : ((short)2));
                                    textBoxInfo.alcH = 5;
                                    break;
                            }
                            break;
                    }
                    break;
                case 4:
                    switch (textBoxInfo.alcH)
                    {
                        case 1:
                            switch (textBoxInfo.alcV)
                            {
                                case 1:
                                    textBoxInfo.alcV = 2;
                                    textBoxInfo.alcH = 6;
                                    break;
                                case 2:
                                    textBoxInfo.alcV = 2;
                                    textBoxInfo.alcH = 1;
                                    break;
                                default:
                                    textBoxInfo.alcV = 2;
                                    textBoxInfo.alcH = 5;
                                    break;
                            }
                            break;
                        case 5:
                            switch (textBoxInfo.alcV)
                            {
                                case 1:
                                    textBoxInfo.alcV = 1;
                                    textBoxInfo.alcH = 6;
                                    break;
                                case 2:
                                    textBoxInfo.alcV = 1;
                                    textBoxInfo.alcH = 1;
                                    break;
                                default:
                                    textBoxInfo.alcV = 1;
                                    textBoxInfo.alcH = 5;
                                    break;
                            }
                            break;
                        case 6:
                            switch (textBoxInfo.alcV)
                            {
                                case 1:
                                    textBoxInfo.alcV = 3;
                                    textBoxInfo.alcH = 6;
                                    break;
                                case 2:
                                    textBoxInfo.alcV = 3;
                                    textBoxInfo.alcH = 1;
                                    break;
                                default:
                                    textBoxInfo.alcV = 3;
                                    textBoxInfo.alcH = 5;
                                    break;
                            }
                            break;
                    }
                    break;
                case 5:
                    switch (textBoxInfo.alcH)
                    {
                        case 1:
                            switch (textBoxInfo.alcV)
                            {
                                case 1:
                                    textBoxInfo.alcV = 2;
                                    textBoxInfo.alcH = 5;
                                    break;
                                case 2:
                                    textBoxInfo.alcV = 2;
                                    textBoxInfo.alcH = 1;
                                    break;
                                default:
                                    textBoxInfo.alcV = 2;
                                    textBoxInfo.alcH = 6;
                                    break;
                            }
                            break;
                        case 5:
                            switch (textBoxInfo.alcV)
                            {
                                case 1:
                                    textBoxInfo.alcV = 3;
                                    textBoxInfo.alcH = 5;
                                    break;
                                case 2:
                                    textBoxInfo.alcV = 3;
                                    textBoxInfo.alcH = 1;
                                    break;
                                default:
                                    textBoxInfo.alcV = 3;
                                    textBoxInfo.alcH = 6;
                                    break;
                            }
                            break;
                        case 6:
                            switch (textBoxInfo.alcV)
                            {
                                case 1:
                                    textBoxInfo.alcV = 1;
                                    textBoxInfo.alcH = 5;
                                    break;
                                case 2:
                                    textBoxInfo.alcV = 1;
                                    textBoxInfo.alcH = 1;
                                    break;
                                default:
                                    textBoxInfo.alcV = 1;
                                    textBoxInfo.alcH = 6;
                                    break;
                            }
                            break;
                    }
                    break;
            }
            return true;
        }
        /// <summary>
        /// Fills textBoxData from run col of paragraph row of the drawing at pos. Neither index is
        /// range-checked, so both must stay below the counts from GetTextBoxInfo.
        /// </summary>
        public void GetTextBoxData(int pos, int row, int col, ref JalvoRia.Xlsx.TEXTBOXDATA textBoxData)
        {
            if (!IsValid())
            {
                return;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.PARAMETER);
                return;
            }
            JalvoRia.Xlsx.XlsxDrawValue drawValue = xlsxBookInfo.xlsxSheetData.GetDrawValue(pos);
            if (drawValue == null)
            {
                return;
            }
            JalvoRia.Xlsx.XlsxDrawTxBody_p xlsxDrawTxBody_p = drawValue.txBody.ps[row];
            JalvoRia.Xlsx.XlsxDrawTxBody_r xlsxDrawTxBody_r = xlsxDrawTxBody_p.rs[col];
            // Empty run text is reported as a single space.
            textBoxData.text = (string.IsNullOrEmpty(xlsxDrawTxBody_r.t) ? " " : xlsxDrawTxBody_r.t);
            // When the run text is a keyword, the text is taken instead from the first run of the
            // first paragraph of the raw txBody node, if that run has text.
            if (JalvoRia.Xlsx.XlsxVarName.IsKeyWord(xlsxDrawTxBody_r.t))
            {
                JalvoRia.Xlsx.CT_txBody cT_txBody = drawValue.txBody_DontTouch;
                if (cT_txBody.GetFirstChild() is JalvoRia.Xlsx.CT_p cT_p && cT_p.GetFirstChild() is JalvoRia.Xlsx.CT_r { t: { } } cT_r)
                {
                    textBoxData.text = cT_r.t.nodeValue;
                }
            }
            textBoxData.fontName = "";
            // "+mn-lt" points to the theme's minor Latin font, so it is reported as no font name,
            // just as a missing typeface is.
            if (!string.IsNullOrEmpty(xlsxDrawTxBody_r.latin.typeface) && string.Compare(xlsxDrawTxBody_r.latin.typeface, "+mn-lt", ignoreCase: true) != 0)
            {
                textBoxData.fontName = xlsxDrawTxBody_r.latin.typeface;
            }
            // Run size is stored in hundredths of a point, so 1100 becomes 11.0. A size of 0
            // leaves fontPoint untouched.
            if (xlsxDrawTxBody_r.sz != 0)
            {
                textBoxData.fontPoint = xlsxDrawTxBody_r.sz / 100.0;
            }
            // Style bits are ORed into the caller's value without a reset, so the caller should
            // clear fontStyle before the call.
            if (xlsxDrawTxBody_r.b != 0)
            {
                textBoxData.fontStyle |= 1;
            }
            if (xlsxDrawTxBody_r.i != 0)
            {
                textBoxData.fontStyle |= 2;
            }
            if (xlsxDrawTxBody_r.u != null)
            {
                textBoxData.fontULine = JalvoRia.Xlsx.ST_CompoundLine.GetIndex(xlsxDrawTxBody_r.u);
            }
            // The font colour is the theme colour with its adjustments when set, then an explicit
            // hex RGB, and black otherwise.
            if (xlsxDrawTxBody_r.rPr_solidFill.schemeClr_val != 0)
            {
                textBoxData.fontColor = (int)GetSchemeColor(Tools.GetColorRGB(GetThemeSchemeColorFromIndex(xlsxDrawTxBody_r.rPr_solidFill.schemeClr_val)), xlsxDrawTxBody_r.rPr_solidFill.schemeClr_lumMod_val, xlsxDrawTxBody_r.rPr_solidFill.schemeClr_lumOff_val, xlsxDrawTxBody_r.rPr_solidFill.schemeClr_shade_val);
            }
            else if (!string.IsNullOrEmpty(xlsxDrawTxBody_r.rPr_solidFill.srgbClr_val))
            {
                textBoxData.fontColor = Tools.GetColorRGB((int)JalvoRia.Xlsx.XlsxShared.hexToUint(xlsxDrawTxBody_r.rPr_solidFill.srgbClr_val));
            }
            else
            {
                textBoxData.fontColor = (int)Tools.RGB(0, 0, 0);
            }
        }
    }
}
