/*
 * Exercises cell addressing, style sharing, the shared-string table and sheet copying in XlsxCore.
 * Each test opens a template built by TestBook and disposes it through the returned scope. Tests
 * that check what is persisted call TestBook.Reopen first, which saves, closes and loads the saved
 * bytes again. They then read through the new book or pull raw XML parts out of the saved file
 * with TestBook.Part. The address tests compare the A1 parser behind Cell with the zero-based Pos
 * coordinates and with the separate XlsxSharedA1toXYW range parser.
 */
using System;
using System.Linq;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using Xunit;

namespace JalvoRia.Xlsx.Tests
{
	public class RuleTests
	{
		/// <summary>
		/// Each case pairs an A1 address with its zero-based column and row. The cases cover
		/// lower-case letters, a two-letter column (AA is 26), a dollar-anchored row, and the last
		/// cell XFD1048576 at 16383, 1048575.
		/// </summary>
		[Theory]
		[InlineData("A1", 0, 0)]
		[InlineData("b3", 1, 2)]
		[InlineData("AA10", 26, 9)]
		[InlineData("C$4", 2, 3)]
		[InlineData("XFD1048576", 16383, 1048575)]
		public void CellAddress_SelectsTheCell(string address, int x, int y)
		{
			using (var s = TestBook.Open(TestBook.Template()))
			{
				// Writing 9 through the A1 address and reading it back through Pos(x, y) shows
				// that both ways of addressing reach the same cell.
				s.Book.Cell(address).Long = 9;
				Assert.Equal(9, s.Book.Pos(x, y).Long);
				int sx = -1, sy = -1, ex = -1, ey = -1, f1 = 0, f2 = 0;
				// The range parser gets the address as a one-cell range such as "C$4:C$4" and must
				// give equal start and end coordinates; the two flag outputs are not checked.
				Assert.True(XlsxCore.XlsxSharedA1toXYW(address + ":" + address, ref sx, ref sy, ref ex, ref ey, ref f1, ref f2));
				Assert.Equal(new[] { x, y, x, y }, new[] { sx, sy, ex, ey });
			}
		}

		/// <summary>
		/// Cell accepts a comma-separated list of ranges and Pos(x1, y1, x2, y2) a rectangle, and
		/// each must set every cell it covers.
		/// </summary>
		[Fact]
		public void CellAddress_RangesAndListsSelectEveryCell()
		{
			using (var s = TestBook.Open(TestBook.Template()))
			{
				s.Book.Cell("B2:C3,E1").Str = "x";
				s.Book.Pos(0, 4, 1, 4).Long = 3;
				// Renders the top-left 5x5 block row by row, one character per cell, with '.' for
				// an empty string. B2:C3 gives ".xx.." on rows 2 and 3, E1 puts x at the end of
				// row 1, and Pos(0,4,1,4) fills the first two cells of row 5 with 3.
				string cells = string.Concat(Enumerable.Range(0, 5).SelectMany(y => Enumerable.Range(0, 5).Select(x => s.Book.Pos(x, y).Str == "" ? "." : s.Book.Pos(x, y).Str)));
				Assert.Equal("....x" + ".xx.." + ".xx.." + "....." + "33...", cells);
			}
		}

		/// <summary>
		/// A1 notation has no row 0, XFE is one column past XFD, and an empty address names no
		/// cell.
		/// </summary>
		[Theory]
		[InlineData("A0")]
		[InlineData("XFE1")]
		[InlineData("")]
		public void CellAddress_OutsideTheSheetIsRefused(string address)
		{
			using (var s = TestBook.Open(TestBook.Template()))
			{
				s.Book.Cell(address).Str = "x";
				// The write does not throw; the refusal shows only as cmErrorCoordinates in
				// ErrorNo.
				Assert.Equal(ErrorNo.cmErrorCoordinates, s.Book.ErrorNo);
				int x = 0, y = 0, xf = 0, type = 0, i = 0, next = 0;
				string str = "", formula = "";
				double d = 0;
				// GetReadBin walks stored cells from offset 0, and next comes back -1 here, so the
				// refused write left no cell in the book.
				s.Book.GetReadBin(ref x, ref y, ref xf, ref str, ref type, ref d, ref i, ref formula, 0, ref next);
				Assert.Equal(-1, next);
			}
		}

		// The same look on two cells shares one XF; a cell's own font stays with the border added to it.
		[Fact]
		public void Styles_SameLookSharesOneXf()
		{
			// Two fonts (the second bold), the usual two fills, one empty border and two XFs: XF 0
			// is plain and XF 1 uses the bold font, which A1 carries through s="1".
			string styles = "<fonts count=\"2\"><font><sz val=\"11\"/><name val=\"Arial\"/></font><font><b/><sz val=\"11\"/><name val=\"Arial\"/></font></fonts>"
				+ "<fills count=\"2\"><fill><patternFill patternType=\"none\"/></fill><fill><patternFill patternType=\"gray125\"/></fill></fills>"
				+ "<borders count=\"1\"><border><left/><right/><top/><bottom/><diagonal/></border></borders>"
				+ "<cellXfs count=\"2\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\"/><xf numFmtId=\"0\" fontId=\"1\" fillId=\"0\" borderId=\"0\" applyFont=\"1\"/></cellXfs>";
			using (var s = TestBook.Open(TestBook.Template("<sheetData><row r=\"1\"><c r=\"A1\" s=\"1\"/></row></sheetData>", styles)))
			{
				var b = s.Book;
				// A1 starts on the bold XF 1, while B1 and D4 start on the default XF 0. The same
				// left border must then give B1 and D4 one shared new XF, and give A1 a separate
				// one that keeps the bold font.
				b.Cell("A1").LineLeft(BorderStyle.Thin, xlColor.Black);
				b.Cell("B1").LineLeft(BorderStyle.Thin, xlColor.Black);
				b.Cell("D4").LineLeft(BorderStyle.Thin, xlColor.Black);
				// Reopening saves and reloads, so the XF indexes read below are the ones written
				// to the file.
				TestBook.Reopen(s);
				b = s.Book;
				var xfs = new int[3];
				int x = 0, y = 0, off = 0, next = 0;
				// GetReadBin returns one stored cell per call and sets next to the offset of the
				// following one. Feeding next back as off reads the three written cells in turn,
				// collecting each XF index.
				for (int n = 0; n < 3; n++, off = next)
				{
					int type = 0, i = 0;
					string str = "", formula = "";
					double d = 0;
					b.GetReadBin(ref x, ref y, ref xfs[n], ref str, ref type, ref d, ref i, ref formula, off, ref next);
				}
				Assert.Equal(xfs[1], xfs[2]);
				Assert.NotEqual(xfs[0], xfs[1]);
				var attr = new CellAttrInfo[2];
				b.GetAttr(xfs[0], ref attr[0]);
				b.GetAttr(xfs[1], ref attr[1]);
				// ifnt is 1 (bold) for A1's XF and 0 for the shared one. dgLeft is 1 on both, so
				// each new XF carries the border.
				Assert.Equal(new[] { 1, 0 }, attr.Select(a => (int)a.ifnt));
				Assert.Equal(new[] { 1, 1 }, attr.Select(a => (int)a.dgLeft));
				int xfCount = 0, fmtCount = 0, fontCount = 0;
				b.GetAttrCount(ref xfCount, ref fmtCount, ref fontCount);
				// The two template XFs plus the two new ones make four; giving B1 and D4 separate
				// XFs would make five.
				Assert.Equal(4, xfCount);
				// Both new XFs point at one added border, so the border count goes from 1 to 2.
				Assert.Contains("<borders count=\"2\">", TestBook.Part(s.File, "xl/styles.xml"));
			}
		}

		// A string already in the table is referenced, not added again; spaces at the ends and a leading quote are handled.
		[Fact]
		public void SharedStrings_OneEntryPerText()
		{
			// The table starts as x and y, and A1 already refers to entry 1 (y).
			using (var s = TestBook.Open(TestBook.Template("<sheetData><row r=\"1\"><c r=\"A1\" t=\"s\"><v>1</v></c></row></sheetData>", sst: "<si><t>x</t></si><si><t>y</t></si>")))
			{
				var b = s.Book;
				// B1 reuses y. C1 and D1 share one new entry, " new ", with its spaces kept. E1
				// loses its leading quote and stores 123.
				b.Cell("B1").Str = "y";
				b.Cell("C1,D1").Str = " new ";
				b.Cell("E1").Str = "'123";
				TestBook.Reopen(s);
				b = s.Book;
				// x, y, " new " and "123" make four unique entries; adding every write as a new
				// entry would have made six.
				Assert.Equal(4, b.SharedStringCount);
				Assert.Equal(new[] { "x", "y", " new ", "123" }, Enumerable.Range(0, 4).Select(b.GetSharedString));
				Assert.Equal(new[] { "y", "y", " new ", " new ", "123" }, Enumerable.Range(0, 5).Select(x => b.Pos(x, 0).Str));
				// The saved part's uniqueCount agrees with the four entries.
				Assert.Contains("uniqueCount=\"4\"", TestBook.Part(s.File, "xl/sharedStrings.xml"));
			}
		}

		// A copied sheet gets its own part, content type, workbook relationship and sheetId, and copies of its related parts.
		[Fact]
		public void CopySheet_GivesTheCopyItsOwnParts()
		{
			const string rel = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/";
			// Sheet 1 has a string cell, an external hyperlink on rId1 and a table on rId2, so the
			// copy needs its own rels part and its own table part.
			byte[] template = TestBook.Template("<sheetData><row r=\"1\"><c r=\"A1\" t=\"s\"><v>0</v></c></row></sheetData><hyperlinks><hyperlink ref=\"A1\" r:id=\"rId1\"/></hyperlinks><tableParts count=\"1\"><tablePart r:id=\"rId2\"/></tableParts>", sst: "<si><t>link</t></si>", parts: new[] {
				"xl/worksheets/_rels/sheet1.xml.rels", "<Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\"><Relationship Id=\"rId1\" Type=\"" + rel + "hyperlink\" Target=\"http://example.com/\" TargetMode=\"External\"/><Relationship Id=\"rId2\" Type=\"" + rel + "table\" Target=\"../tables/table1.xml\"/></Relationships>",
				"xl/tables/table1.xml", "<table xmlns=\"" + TestBook.Main + "\" id=\"1\" name=\"T\" displayName=\"T\" ref=\"A1:A2\"><tableColumns count=\"1\"><tableColumn id=\"1\" name=\"a\"/></tableColumns></table>" });
			using (var s = TestBook.Open(template))
			{
				// The workbook already uses rId1 to rId3, so the copy's workbook relationship is
				// expected as rId4 and its sheetId as 2.
				s.Book.CopySheet(0, -1, "Copy");
				TestBook.Reopen(s);
				// A1 still reads "link" after the copy and the save, so the shared string it
				// refers to survived both.
				Assert.Equal("link", s.Book.Cell("A1").Str);
				Assert.Contains("<sheet name=\"Copy\" sheetId=\"2\" r:id=\"rId4\"", TestBook.Part(s.File, "xl/workbook.xml"));
				Assert.Contains("Id=\"rId4\" Type=\"" + rel + "worksheet\" Target=\"worksheets/sheet2.xml\"", TestBook.Part(s.File, "xl/_rels/workbook.xml.rels"));
				string types = TestBook.Part(s.File, "[Content_Types].xml");
				Assert.Contains("PartName=\"/xl/worksheets/sheet2.xml\"", types);
				// The table is duplicated as table2.xml and gets its own content-type entry.
				Assert.Contains("PartName=\"/xl/tables/table2.xml\"", types);
				string rels = TestBook.Part(s.File, "xl/worksheets/_rels/sheet2.xml.rels");
				Assert.Contains("Id=\"rId1\" Type=\"" + rel + "hyperlink\" Target=\"http://example.com/\" TargetMode=\"External\"", rels);
				// Relationship ids in the copied rels stay as they were; only the table target
				// moves to the new part.
				Assert.Contains("Id=\"rId2\" Type=\"" + rel + "table\" Target=\"../tables/table2.xml\"", rels);
				string table = TestBook.Part(s.File, "xl/tables/table2.xml");
				// The copied table takes id 2 and does not repeat the name T, which the first
				// table already uses.
				Assert.Contains("id=\"2\"", table);
				Assert.DoesNotContain("name=\"T\"", table);
			}
		}
	}
}
