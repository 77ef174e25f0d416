/*
 * Checks row and column edits on XlsxCore: inserting, deleting, clearing and copying rows, and
 * deleting and clearing columns. It also checks a table resizing with its rows, and column widths
 * and row heights. FiveRows builds the shared sample. Merges are read as start and end
 * coordinates, so B3:C3 is (1, 2, 2, 2).
 */
using System;
using System.Drawing;
using System.Linq;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using Xunit;

namespace JalvoRia.Xlsx.Tests
{
	public class RowColumnTests
	{
		/// <summary>A book whose rows 1-5 hold r1..r5 in column A and 10..50 in column B, B3:C3 merged.</summary>
		static TestBook.Scope FiveRows()
		{
			// Column A points at shared string r - 1, B holds r followed by 0 (row 3 holds 30),
			// and C holds r.
			string rows = string.Concat(Enumerable.Range(1, 5).Select(r => string.Format(
				"<row r=\"{0}\"><c r=\"A{0}\" t=\"s\"><v>{1}</v></c><c r=\"B{0}\"><v>{0}0</v></c><c r=\"C{0}\"><v>{0}</v></c></row>", r, r - 1)));
			string sst = string.Concat(Enumerable.Range(1, 5).Select(r => "<si><t>r" + r + "</t></si>"));
			return TestBook.Open(TestBook.Template("<sheetData>" + rows + "</sheetData><mergeCells count=\"1\"><mergeCell ref=\"B3:C3\"/></mergeCells>", sst: sst));
		}

		static string ColumnA(XlsxCore b, int rows)
		{
			return string.Join(",", Enumerable.Range(0, rows).Select(y => b.Pos(0, y).Str));
		}

		[Fact]
		public void RowInsertDeleteAndClear()
		{
			using (var s = FiveRows())
			{
				var b = s.Book;
				// Two blank rows go in before row 2, so the merge on row index 2 moves to index 4.
				b.RowInsert(1, 2);
				Assert.Equal("r1,,,r2,r3,r4,r5", ColumnA(b, 7));
				Assert.Equal(new Rectangle(1, 4, 2, 4), b.GetMergeCellScope()[0]);
				// Removing rows 0 and 1 drops r1 and one blank row, lifting the merge to row 2.
				b.RowDelete(0, 2);
				Assert.Equal(",r2,r3,r4,r5,", ColumnA(b, 6));
				Assert.Equal(new Rectangle(1, 2, 2, 2), b.GetMergeCellScope()[0]);
				// Clearing empties r3's row without moving the rows below, so r4 stays at index 3
				// with 40 in B.
				b.RowClear(2, 1);
				TestBook.Reopen(s);
				Assert.Equal(",r2,,r4,r5,", ColumnA(s.Book, 6));
				Assert.Equal(40, s.Book.Pos(1, 3).Long);
			}
		}

		[Fact]
		public void RowCopyPasteAndRowCopyEx()
		{
			using (var s = FiveRows())
			{
				var b = s.Book;
				b.AddSheet(1, -1);
				b.RowCopy(0, 6);
				// A -1 destination holds the row for RowPaste, which puts r2 and its 20 at row 7.
				b.RowCopy(1, -1);
				b.RowPaste(7);
				// This places r3 and r4, from rows 2 and 3, into rows 1 and 2 of the new sheet.
				b.RowCopyEx(1, 2, 1, 2);
				Assert.Equal(ErrorNo.NoError, b.ErrorNo);
				TestBook.Reopen(s);
				b = s.Book;
				Assert.Equal("r1,r2,r3,r4,r5,,r1,r2,", ColumnA(b, 9));
				Assert.Equal(20, b.Pos(1, 7).Long);
				b.SheetNo = 1;
				Assert.Equal(",r3,r4,", ColumnA(b, 4));
				Assert.Equal(40, b.Pos(1, 2).Long);
			}
		}

		[Fact]
		public void ColumnDeleteAndClear()
		{
			using (var s = FiveRows())
			{
				var b = s.Book;
				// Column B moves into A, and the merge B3:C3 becomes A3:B3.
				b.ColumnDelete(0, 1);
				Assert.Equal(10, b.Pos(0, 0).Long);
				Assert.Equal(new Rectangle(0, 2, 1, 2), b.GetMergeCellScope()[0]);
				// Clearing empties only the new column A; the values from C, now in B, stay.
				b.ColumnClear(0, 1);
				TestBook.Reopen(s);
				Assert.Equal("", s.Book.Pos(0, 0).Str);
				Assert.Equal(1, s.Book.Pos(1, 0).Long);
			}
		}

		// A table (list object) on A1:C5 grows and shrinks with the rows.
		[Fact]
		public void TableRowInsertAndDelete_MoveTheTableRange()
		{
			byte[] template = TestBook.Template("<sheetData/><tableParts count=\"1\"><tablePart r:id=\"rId1\"/></tableParts>", sst: null, parts: new[] {
				"xl/worksheets/_rels/sheet1.xml.rels", "<Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\"><Relationship Id=\"rId1\" Type=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships/table\" Target=\"../tables/table1.xml\"/></Relationships>",
				"xl/tables/table1.xml", "<table xmlns=\"" + TestBook.Main + "\" id=\"1\" name=\"T\" displayName=\"T\" ref=\"A1:C5\"><autoFilter ref=\"A1:C5\"/><tableColumns count=\"3\"><tableColumn id=\"1\" name=\"a\"/><tableColumn id=\"2\" name=\"b\"/><tableColumn id=\"3\" name=\"c\"/></tableColumns></table>" });
			using (var s = TestBook.Open(template))
			{
				// A1:C5 grows by 3 rows to A1:C8, then loses 2 to end at A1:C6, and the autoFilter
				// follows.
				s.Book.TableRowInsert(2, 3);
				s.Book.TableRowDelete(3, 2);
				s.Book.CloseBook(true);
				Assert.Contains("ref=\"A1:C6\"><autoFilter ref=\"A1:C6\"", TestBook.Part(s.File, "xl/tables/table1.xml"));
			}
		}

		[Fact]
		public void ColWidthAndRowHeight_SetAndReadBack()
		{
			using (var s = TestBook.Open(TestBook.Template("<cols><col min=\"4\" max=\"4\" width=\"20.625\" customWidth=\"1\"/></cols><sheetData/>")))
			{
				s.Book.Cell("B1:C1").ColWidth = 12;
				s.Book.Cell("A3").RowHeight = 30;
				TestBook.Reopen(s);
				var b = s.Book;
				// Stored widths carry 0.625 over the shown width: 12 is stored as 12.625, and D's
				// 20.625 reads as 20.
				Assert.Equal(new[] { 12.0, 12.0, 20.0 }, new[] { b.GetColWidth(1), b.GetColWidth(2), b.GetColWidth(3) });
				Assert.Equal(12.0, b.Cell("B1").ColWidth);
				Assert.Equal(30.0, b.GetRowHeight(2));
				Assert.Equal(15.0, b.GetRowHeight(1));
				Assert.Equal(30.0, b.Cell("A3").RowHeight);
				var widths = new int[5];
				b.GetColWidthEx(ref widths, 5);
				// GetColWidthEx gives stored widths in 1/256 units, so 12.625 * 256 is 3232;
				// columns A and E share the default width.
				Assert.Equal(new[] { 12.625 * 256, 12.625 * 256, 20.625 * 256 }, widths.Skip(1).Take(3).Select(w => (double)w));
				Assert.Equal(widths[0], widths[4]);
				var heights = new int[4];
				b.GetRowHeightEx(heights, 4);
				// GetRowHeightEx gives hundredths of a point: 15 pt is 1500 and 30 pt is 3000.
				Assert.Equal(new[] { 1500, 1500, 3000, 1500 }, heights);
			}
		}
	}
}
