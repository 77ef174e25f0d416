/*
 * Keeps a worksheet's sheetData rows in a list ordered by the zero-based row index ry. It provides
 * row and cell lookup, cell iteration, row height and style lookups, and column and row insertion
 * and deletion. Lookups build a probe CT_row carrying only ry and binary-search the list, relying
 * on ChildCompare and on CreateRow adding rows in sorted position. start and next share
 * read_row_index and read_col_index as a cursor, so start must come before next. Insert and delete
 * first update addresses held by the parent CT_worksheet and the workbook, then each row.
 */
namespace JalvoRia.Xlsx
{
    using JalvoRia.ExcelCreator;
    using System;
    using System.Xml;
    internal class CT_sheetData : XlsxBase
    {
        /// <summary>
        /// Set to -1 when a non-empty sheetData element is parsed; nothing else here changes it.
        /// </summary>
        internal int defry;
        /// <summary>
        /// searchStream and streamMode are copied from the entry in the constructor and are not
        /// used otherwise in this class.
        /// </summary>
        internal TemporaryFile searchStream;
        internal StreamMode streamMode;
        internal int ownSheetIndex;
        internal int maxSharedIndex;
        /// <summary>
        /// The cursor for start and next: an index into the row list and an index into the current
        /// row's cells. int.MaxValue marks a position with nothing left to read.
        /// </summary>
        internal int read_row_index;
        internal int read_col_index;
        internal XlsxSheetData xlsxSheetData;
        internal XlsxBookData xlsxBookData;
        public CT_sheetData()
        {
        }

        public CT_sheetData(XmlsEntry entry, XlsxBase parent)
        {
            // Reserves room for 1024 rows before parsing, so the list grows less often on large
            // sheets.
            base.mainNodeList.Capacity = 0x400;
            base.SetParent(parent, null);
            this.streamMode = entry.streamMode;
            this.searchStream = entry.searchStream;
            this.GetElementData(entry.xlsxXml.reader);
        }

        /// <summary>
        /// Disposes every child row before the base disposal, and only on the first explicit
        /// Dispose call.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!base.disposed)
            {
                if (disposing)
                {
                    int capacity = base.mainNodeList.Count;
                    for (int i = 0; i < capacity; i++)
                    {
                        base.mainNodeList[i].Dispose();
                    }
                }
            }
            base.Dispose(disposing);
        }

        internal override bool GetElementData(XmlReader reader)
        {
            base.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int capacity = reader.AttributeCount;
                for (int i = 0; i < capacity; i++)
                {
                    reader.MoveToAttribute(i);
                    base.LearnAttribute(reader.Name, reader.Value, null, false, -1);
                }
                reader.MoveToElement();
            }
            if (!reader.IsEmptyElement)
            {
                // This is set only when there is content to read; an empty element leaves defry at
                // its previous value.
                this.defry = -1;
                while (reader.Read())
                {
                    if (reader.NodeType == XmlNodeType.EndElement)
                    {
                        break;
                    }
                    if (reader.NodeType == XmlNodeType.Element)
                    {
                        string str;
                        if (((str = reader.Name) != null) && (str == "row"))
                        {
                            // row elements are parsed as CT_row children, which ChildCompare and
                            // the searches below later read back from mainNodeList. Any other
                            // element is kept as a default node.
                            base.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_row>(reader);
                        }
                        else
                        {
                            base.AppendDefaultNodeList(reader, null, -1, false);
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Orders rows by ry in ascending order: rows 3 and 7 give -4, so row 3 sorts first. Both
        /// items must be CT_row or the cast throws.
        /// </summary>
        internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
        {
            CT_row row = (CT_row) item1;
            return (row.ry - ((CT_row) item2).ry);
        }

        internal CT_row SelectRow(int sy, bool create)
        {
            // The probe carries only ry because ChildCompare looks at nothing else.
            CT_row itemToFind = new CT_row {
                ry = sy
            };
            int index = base.BinarySearch(itemToFind, SearchMode.FindOnly, null);
            if (index >= 0)
            {
                return (CT_row) base.mainNodeList[index];
            }
            if (!create)
            {
                return null;
            }
            // With create set, a missing row is added empty through CreateRow, so the result is
            // never null in that case.
            return this.CreateRow(sy, null);
        }

        internal CT_row CreateRow(int sy, CT_row sourceRow)
        {
            // r and spans start as fresh attributes so that they can be registered with
            // LearnAttribute below.
            CT_row row = new CT_row {
                r = new XlsxBaseAttr(),
                spans = new XlsxBaseAttr()
            };
            bool isCopy = sourceRow != null;
            // When copying, the cells are readdressed to the target row. For example, a cell at rx
            // 2 copied to sy 4 gets ry 4, and its name is rebuilt from (2, 4) by
            // XlsxShared.Cells.GetName.
            if (isCopy)
            {
                row.Copy(sourceRow);
                foreach (CT_c cell in row.mainNodeList)
                {
                    cell.ry = sy;
                    if (cell.r == null)
                    {
                        cell.r = new XlsxBaseAttr();
                    }
                    cell.r.value = new XlsxShared.Cells(cell.rx, cell.ry).GetName();
                }
            }
            row.SetParent(this, "row");
            row.ry = sy;
            // The r attribute is one-based while ry is zero-based, so sy 4 becomes "5".
            row.r.value = (row.ry + 1).ToString();
            row.LearnAttribute("r", null, row.r, isCopy, -1);
            row.LearnAttribute("spans", null, row.spans, isCopy, -1);
            CT_worksheet parent = (CT_worksheet) base.parent;
            // Only a new, uncopied row picks up the sheet-wide custom height, and only when
            // sheetFormatPr.customHeight is "1" or "true". In that case the row takes the default
            // row height unless it already has a valid ht, and gets customHeight "1". A copied row
            // skips this block.
            if (!isCopy && ((parent.xlsxSheetData.worksheet.sheetFormatPr.customHeight != null) && (parent.xlsxSheetData.worksheet.sheetFormatPr.customHeight.value == "1" || parent.xlsxSheetData.worksheet.sheetFormatPr.customHeight.value == "true")))
            {
                if (!XlsxBaseAttr.IsValid(row.ht))
                {
                    row.ht = new XlsxBaseAttr {
                        name = parent.xlsxSheetData.worksheet.sheetFormatPr.defaultRowHeight.name,
                        value = parent.xlsxSheetData.worksheet.sheetFormatPr.defaultRowHeight.value
                    };
                }
                row.customHeight = new XlsxBaseAttr {
                    value = "1"
                };
                row.LearnAttribute("ht", null, row.ht, isCopy, -1);
                row.LearnAttribute("customHeight", null, row.customHeight, isCopy, -1);
            }
            // SortedAddChild places the row among its siblings. The binary searches in this class
            // need the list to stay ordered by ry.
            base.SortedAddChild(row, null);
            base.SetModify();
            return row;
        }

        internal bool RemoveRow(int sy)
        {
            CT_row itemToFind = new CT_row {
                ry = sy
            };
            // Only an exact match is removed. A missing row returns false without marking the
            // sheet as modified.
            int index = base.BinarySearch(itemToFind, SearchMode.FindOnly, null);
            if (index < 0)
            {
                return false;
            }
            base.SetModify();
            return this.RemoveChild(index, 1);
        }

        internal bool RemoveCell(int sx, int sy)
        {
            // Removing a cell never creates a row; a missing row means there was nothing to
            // remove.
            CT_row row = this.SelectRow(sy, false);
            if (row == null)
            {
                return false;
            }
            return row.RemoveCell(sx);
        }

        internal bool WriteValue(int sx, int sy, XlsxCellValue cellValue)
        {
            // Writing creates the row if needed, then lets the row place the cell at sx.
            CT_row row = this.SelectRow(sy, true);
            if (row == null)
            {
                return false;
            }
            row.WriteValue(sx, cellValue);
            return true;
        }

        internal CT_c SelectCell(int sx, int sy)
        {
            CT_row row = this.SelectRow(sy, false);
            if (row == null)
            {
                return null;
            }
            return row.SelectCell(sx, false);
        }

        /// <summary>
        /// Positions the cursor for next: the row index comes from a FindOfStartPos search for sy,
        /// and the cell index inside that row from a search for sx. If no row is found, the row
        /// cursor becomes int.MaxValue and next returns false at once. If no cell is found, the
        /// column cursor becomes int.MaxValue, which next treats as the end of that row. The sx
        /// position applies only to this first row; later rows are read from column 0.
        /// </summary>
        internal bool start(int sx, int sy)
        {
            CT_row itemToFind = new CT_row {
                ry = sy
            };
            int index = base.BinarySearch(itemToFind, SearchMode.FindOfStartPos, null);
            if (index < 0)
            {
                this.read_row_index = 0x7fffffff;
                return false;
            }
            this.read_row_index = index;
            CT_c key = new CT_c {
                rx = sx
            };
            CT_row row = (CT_row) base.mainNodeList[this.read_row_index];
            this.read_col_index = row.BinarySearch(key, SearchMode.FindOfStartPos, null);
            if (this.read_col_index < 0)
            {
                this.read_col_index = 0x7fffffff;
            }
            return true;
        }

        /// <summary>
        /// Returns the cell under the cursor and advances past it. When the column cursor is at or
        /// past the row's cell count, it is reset to 0 and the row cursor moves on, so rows with no
        /// cells are skipped. Returns false once every row is used up, marking the sheet as
        /// modified on the way out.
        /// </summary>
        internal bool next(ref int sx, ref int sy, ref CT_row row, ref CT_c cell)
        {
            int rowCount = base.GetMainChildCount();
            while (this.read_row_index < rowCount)
            {
                CT_row readRow = (CT_row) base.mainNodeList[this.read_row_index];
                int cellCount = readRow.GetMainChildCount();
                if (this.read_col_index >= cellCount)
                {
                    this.read_col_index = 0;
                }
                else
                {
                    CT_c c = (CT_c) readRow.mainNodeList[this.read_col_index];
                    sy = c.ry;
                    sx = c.rx;
                    row = readRow;
                    cell = c;
                    this.read_col_index++;
                    return true;
                }
                this.read_row_index++;
            }
            base.SetModify();
            return false;
        }

        /// <summary>
        /// Scans every cell starting from (0,0). A cell counts when vMode is non-zero or v has a
        /// non-empty nodeValue; with dataOnly set, other cells are skipped, otherwise every cell
        /// counts. lastY ends as the row of the last counted cell. With xOnly, lastX is the largest
        /// counted column; otherwise it is the column of the last counted cell. For counted cells
        /// (2,0), (5,0) and (1,3) the result is (5,3) with xOnly and (1,3) without. When nothing
        /// counted, it returns false and both outputs are -1.
        /// </summary>
        internal bool GetLastPos(ref int sx, ref int sy, bool dataOnly, bool xOnly)
        {
            int lastX = -1;
            int lastY = -1;
            bool found = this.start(0, 0);
            while (found)
            {
                CT_row row = null;
                CT_c cell = null;
                int x = 0;
                int y = 0;
                found = this.next(ref x, ref y, ref row, ref cell);
                if (found)
                {
                    if ((cell.vMode != 0) || ((cell.v != null) && !string.IsNullOrEmpty(cell.v.nodeValue)))
                    {
                        lastY = y;
                        if (xOnly)
                        {
                            if (x > lastX)
                            {
                                lastX = x;
                            }
                        }
                        else
                        {
                            lastX = x;
                        }
                    }
                    else if (dataOnly)
                    {
                        // continue goes back to the while test with found still true, which moves
                        // on to the next cell.
                        continue;
                    }
                    else
                    {
                        lastY = y;
                        if (xOnly)
                        {
                            if (x > lastX)
                            {
                                lastX = x;
                            }
                        }
                        else
                        {
                            lastX = x;
                        }
                    }
                }
            }
            sx = lastX;
            sy = lastY;
            return (lastY >= 0);
        }

        internal bool ColumnInsert(int rx, int count)
        {
            // Address holders are updated before the cells. The calc chain, defined names, merged
            // cells, hyperlinks and varName all receive count in the fifth ChangeAddress argument.
            // definedNames, mergeCells and hyperlinks may be absent and are checked first; varName
            // is not checked.
            CT_worksheet tworksheet = (CT_worksheet) base.parent;
            ((CT_worksheet) base.parent).xlsxBookData.CalcChainChangeAddress(rx, 0, 0, 0, count, 0, tworksheet);
            if (((CT_worksheet) base.parent).xlsxBookData.workbook.definedNames != null)
            {
                ((CT_worksheet) base.parent).xlsxBookData.workbook.definedNames.ChangeAddress(rx, 0, 0, 0, count, 0, tworksheet.ownSheetIndex);
            }
            if (tworksheet.mergeCells != null)
            {
                tworksheet.mergeCells.ChangeAddress(rx, 0, 0, 0, count, 0);
            }
            if (tworksheet.hyperlinks != null)
            {
                tworksheet.hyperlinks.ChangeAddress(rx, 0, 0, 0, count, 0);
            }
            tworksheet.xlsxSheetData.varName.ChangeAddress(rx, 0, 0, 0, count, 0);
            // Rows are visited from last to first, and each row moves its own cells. After that,
            // the column definitions are shifted.
            for (int i = base.GetMainChildCount() - 1; i >= 0; i--)
            {
                CT_row trow = (CT_row) base.mainNodeList[i];
                trow.ColumnInsert(rx, count);
            }
            CT_cols tcols = ((CT_worksheet) base.parent).cols;
            if (tcols != null)
            {
                tcols.ColumnInsert(rx, count);
            }
            base.SetModify();
            return true;
        }

        internal bool ColumnDelete(int rx, int count, bool condense)
        {
            CT_worksheet parent = (CT_worksheet) base.parent;
            ((CT_worksheet) base.parent).xlsxBookData.CalcChainClear((CT_worksheet) base.parent, rx, 0, (rx + count) - 1, 0xfffff);
            // Only a condensing delete updates references. Here count goes in the third
            // ChangeAddress argument, while the calc chain gets -count in the fifth.
            if (condense)
            {
                ((CT_worksheet) base.parent).xlsxBookData.CalcChainChangeAddress(rx, 0, 0, 0, -count, 0, parent);
                if (((CT_worksheet) base.parent).xlsxBookData.workbook.definedNames != null)
                {
                    ((CT_worksheet) base.parent).xlsxBookData.workbook.definedNames.ChangeAddress(rx, 0, count, 0, 0, 0, parent.ownSheetIndex);
                }
                if (parent.mergeCells != null)
                {
                    parent.mergeCells.ChangeAddress(rx, 0, count, 0, 0, 0);
                }
                if (parent.hyperlinks != null)
                {
                    parent.hyperlinks.ChangeAddress(rx, 0, count, 0, 0, 0);
                }
                parent.xlsxSheetData.varName.ChangeAddress(rx, 0, count, 0, 0, 0);
            }
            // Rows and column definitions always receive the delete, and condense is passed on to
            // them as well.
            for (int i = base.GetMainChildCount() - 1; i >= 0; i--)
            {
                CT_row trow = (CT_row) base.mainNodeList[i];
                trow.ColumnDelete(rx, count, condense);
            }
            CT_cols tcols = ((CT_worksheet) base.parent).cols;
            if (tcols != null)
            {
                tcols.ColumnDelete(rx, count, condense);
            }
            base.SetModify();
            return true;
        }

        internal bool RowInsert(int ry, int count)
        {
            CT_worksheet parent = (CT_worksheet) base.parent;
            ((CT_worksheet) base.parent).xlsxBookData.CalcChainChangeAddress(0, ry, 0, 0, 0, count, parent);
            if (((CT_worksheet) base.parent).xlsxBookData.workbook.definedNames != null)
            {
                ((CT_worksheet) base.parent).xlsxBookData.workbook.definedNames.ChangeAddress(0, ry, 0, 0, 0, count, parent.ownSheetIndex);
            }
            if (parent.mergeCells != null)
            {
                parent.mergeCells.ChangeAddress(0, ry, 0, 0, 0, count);
            }
            if (parent.hyperlinks != null)
            {
                parent.hyperlinks.ChangeAddress(0, ry, 0, 0, 0, count);
            }
            parent.xlsxSheetData.varName.ChangeAddress(0, ry, 0, 0, 0, count);
            CT_row itemToFind = new CT_row {
                ry = ry
            };
            int index = base.BinarySearch(itemToFind, SearchMode.FindOfStartPos, null);
            if (index < 0)
            {
                return false;
            }
            int mainChildCount = base.GetMainChildCount();
            int childIdx = -1;
            int removeCount = 0;
            // Rows from the found position onward move down by count. The first row whose new
            // index would exceed 0xfffff is removed along with every row after it. For example,
            // with count 10 a row at 0xffff8 would reach 0x100002, so it and all later rows are
            // removed.
            while (index < mainChildCount)
            {
                CT_row trow = (CT_row) base.mainNodeList[index];
                if ((trow.ry + count) > 0xfffff)
                {
                    childIdx = index;
                    removeCount = mainChildCount - index;
                    break;
                }
                trow.ry += count;
                // The row's r and each cell's r are rebuilt from the new indices, and each cell's
                // r is registered again with LearnAttribute.
                trow.r.value = (trow.ry + 1).ToString();
                foreach (CT_c cell in trow.mainNodeList)
                {
                    cell.ry += count;
                    if (cell.r == null)
                    {
                        cell.r = new XlsxBaseAttr();
                    }
                    cell.r.value = new XlsxShared.Cells(cell.rx, cell.ry).GetName();
                    cell.LearnAttribute("r", null, cell.r, true, -1);
                }
                index++;
            }
            if (removeCount != 0)
            {
                this.RemoveChild(childIdx, removeCount);
            }
            base.SetModify();
            return true;
        }

        internal bool RowDelete(int ry, int count, bool condense)
        {
            CT_worksheet parent = (CT_worksheet) base.parent;
            // The deleted block, columns 0 through 0x3fff over count rows from ry, is cleared in
            // the sheet data and in the calc chain before anything moves.
            parent.xlsxSheetData.BlockClear(0, ry, 0x3fff, count);
            ((CT_worksheet) base.parent).xlsxBookData.CalcChainClear((CT_worksheet) base.parent, 0, ry, 0x3fff, (ry + count) - 1);
            if (condense)
            {
                ((CT_worksheet) base.parent).xlsxBookData.CalcChainChangeAddress(0, ry, 0, 0, 0, -count, parent);
                if (((CT_worksheet) base.parent).xlsxBookData.workbook.definedNames != null)
                {
                    ((CT_worksheet) base.parent).xlsxBookData.workbook.definedNames.ChangeAddress(0, ry, 0, count, 0, 0, parent.ownSheetIndex);
                }
                if (parent.mergeCells != null)
                {
                    parent.mergeCells.ChangeAddress(0, ry, 0, count, 0, 0);
                }
                if (parent.hyperlinks != null)
                {
                    parent.hyperlinks.ChangeAddress(0, ry, 0, count, 0, 0);
                }
                parent.xlsxSheetData.varName.ChangeAddress(0, ry, 0, count, 0, 0);
            }
            CT_row itemToFind = new CT_row {
                ry = ry
            };
            int index = base.BinarySearch(itemToFind, SearchMode.FindOfStartPos, null);
            if (index < 0)
            {
                return false;
            }
            int mainChildCount = base.GetMainChildCount();
            int childIdx = -1;
            int removeCount = 0;
            // Rows inside the deleted span form one run starting at childIdx and are removed
            // together after the loop; later rows move up by count only when condensing. For
            // example, deleting count 3 at ry 2 with rows 2, 4, 6 and 9 removes rows 2 and 4,
            // turns 6 into 3 (r "4") and turns 9 into 6.
            while (index < mainChildCount)
            {
                CT_row trow = (CT_row) base.mainNodeList[index];
                if (trow.ry < (ry + count))
                {
                    if (childIdx < 0)
                    {
                        childIdx = index;
                    }
                    removeCount++;
                }
                else if (condense)
                {
                    // r is computed before ry is decremented. It gives the same one-based value,
                    // ry - count + 1, as computing it afterwards would.
                    trow.r.value = ((trow.ry - count) + 1).ToString();
                    trow.ry -= count;
                    foreach (CT_c cell in trow.mainNodeList)
                    {
                        cell.ry -= count;
                        if (cell.r == null)
                        {
                            cell.r = new XlsxBaseAttr();
                        }
                        cell.r.value = new XlsxShared.Cells(cell.rx, cell.ry).GetName();
                        cell.LearnAttribute("r", null, cell.r, true, -1);
                    }
                }
                index++;
            }
            if (removeCount != 0)
            {
                this.RemoveChild(childIdx, removeCount);
            }
            base.SetModify();
            return true;
        }

        /// <summary>
        /// Returns true with 0 for a hidden row ("1" or "true"), and true with the parsed ht for a
        /// row that has a valid ht. Returns false, leaving rowHeight untouched, when the row is
        /// missing or has no valid height. An unparsable ht still returns true, with rowHeight set
        /// to 0 by TryParse.
        /// </summary>
        internal bool GetRowHeight(int sy, ref double rowHeight)
        {
            CT_row row = this.SelectRow(sy, false);
            if (row == null)
            {
                return false;
            }
            if (XlsxBaseAttr.IsValid(row.hidden) && (row.hidden.value == "1" || row.hidden.value == "true"))
            {
                rowHeight = 0.0;
                return true;
            }
            if (XlsxBaseAttr.IsValid(row.ht))
            {
                double.TryParse(row.ht.value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out rowHeight);
                return true;
            }
            return false;
        }

        internal bool SetRowHeight(int sy, double rowHeight)
        {
            // Negative heights, and rows outside 0 to 0xfffff, are rejected before any row is
            // created.
            if (rowHeight < 0.0)
            {
                return false;
            }
            if ((sy < 0) || (sy > 0xfffff))
            {
                return false;
            }
            CT_row row = this.SelectRow(sy, true);
            if (row == null)
            {
                return false;
            }
            // A non-zero height unhides the row; a height of 0 leaves hidden as it was.
            if ((rowHeight != 0.0) && (row.hidden != null))
            {
                row.RemoveAttribute("hidden");
                row.hidden = null;
            }
            if (row.ht == null)
            {
                row.ht = new XlsxBaseAttr();
            }
            if (row.customHeight == null)
            {
                row.customHeight = new XlsxBaseAttr();
            }
            // Validity is checked before the new value is written, so it reports whether the
            // attribute was already in use. Only attributes that were not valid before are
            // registered with LearnAttribute below.
            bool isNewHeight = !XlsxBaseAttr.IsValid(row.ht);
            // Uses the invariant culture so the decimal separator is always a dot, matching how
            // GetRowHeight parses it.
            row.ht.value = rowHeight.ToString(System.Globalization.CultureInfo.InvariantCulture);
            bool isNewCustomHeight = !XlsxBaseAttr.IsValid(row.customHeight);
            row.customHeight.value = "1";
            if (isNewHeight)
            {
                row.LearnAttribute("ht", null, row.ht, false, -1);
                row.LearnAttribute("customHeight", null, row.customHeight, false, -1);
            }
            else if (isNewCustomHeight)
            {
                row.LearnAttribute("customHeight", null, row.customHeight, false, -1);
            }
            return true;
        }

        /// <summary>
        /// Returns the row's s attribute as an integer. Returns -1 when the row or a valid s is
        /// missing, and 0 when s does not parse.
        /// </summary>
        internal int GetRowXfNo(int sy)
        {
            CT_row row = this.SelectRow(sy, false);
            if ((row == null) || !XlsxBaseAttr.IsValid(row.s))
            {
                return -1;
            }
            int result = 0;
            int.TryParse(row.s.value, out result);
            return result;
        }

        internal void SetShapeId(int shapeId)
        {
            int count;
            // Rounds shapeId up to the next multiple of 1024 and adds 1: shapeId 2050 gives (2 +
            // 1) * 1024 + 1 = 3073. Exact multiples also move up, so 2048 also gives 3073.
            int firstShapeId = (((shapeId / 0x400) + 1) * 0x400) + 1;
            CT_worksheet parent = (CT_worksheet)base.parent;
            // Requires the worksheet to have alternateContent.choice.controls. Each control, in
            // childNodeList order, then gets a consecutive id starting at firstShapeId: 3073, 3074
            // and so on.
            CT_controls tcontrols = parent.alternateContent.choice.controls;
            count = tcontrols.childNodeList.Count;
            if (count > 0)
            {
                for (int i = 0; i < count; i++)
                {
                    CT_AlternateContent customClass = (CT_AlternateContent)tcontrols.childNodeList[i].customClass;
                    CT_control control = customClass.choice.control;
                    control.shapeId.value = (firstShapeId + i).ToString();
                }
            }
        }
    }
}
