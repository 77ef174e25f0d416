/*
 * Checks writing and reading cell values and attributes on XlsxCore. It covers strings, integers
 * and formulas with cached results, their data types, shared strings and number formats. It also
 * covers date formatting, a culture that uses a decimal comma, and borders, diagonals, boxes,
 * merges, fonts and the indexed palette. Styles supplies a styles part whose cellXfs 1 to 3 the
 * sheet templates point at. Cell attributes are fetched by walking GetReadBin to the cell, taking
 * its XF number, then calling GetAttr.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using Xunit;

namespace JalvoRia.Xlsx.Tests
{
	public class CellTests
	{
		// xf 1: custom date format 164, xf 2: text "@", xf 3: font 1 (bold, underlined, palette colour 5, 14pt)
		static readonly string Styles = "<numFmts count=\"1\"><numFmt numFmtId=\"164\" formatCode=\"yyyy/mm/dd\"/></numFmts>"
			+ "<fonts count=\"2\"><font><sz val=\"11\"/><name val=\"Arial\"/></font><font><b/><u/><sz val=\"14\"/><color indexed=\"5\"/><name val=\"Courier New\"/></font></fonts>"
			+ "<fills count=\"2\"><fill><patternFill patternType=\"none\"/></fill><fill><patternFill patternType=\"gray125\"/></fill></fills>"
			+ "<borders count=\"1\"><border><left/><right/><top/><bottom/><diagonal/></border></borders>"
			+ "<cellStyleXfs count=\"1\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\"/></cellStyleXfs>"
			+ "<cellXfs count=\"4\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\" xfId=\"0\"/><xf numFmtId=\"164\" fontId=\"0\" fillId=\"0\" borderId=\"0\" xfId=\"0\" applyNumberFormat=\"1\"/>"
			+ "<xf numFmtId=\"49\" fontId=\"0\" fillId=\"0\" borderId=\"0\" xfId=\"0\" applyNumberFormat=\"1\"/><xf numFmtId=\"0\" fontId=\"1\" fillId=\"0\" borderId=\"0\" xfId=\"0\" applyFont=\"1\"/></cellXfs>"
			+ "<colors><indexedColors>" + string.Concat(Enumerable.Range(0, 64).Select(i => "<rgbColor rgb=\"FF" + i.ToString("X2") + "8000\"/>")) + "</indexedColors></colors>";

		[Fact]
		public void Values_WrittenAndReadBack()
		{
			// A1 holds 45000 under xf 1 (the date format) and B1 holds 12 under xf 2 (text "@").
			// B2 and C2 exist only as styled empty cells.
			string sheet = "<sheetData><row r=\"1\"><c r=\"A1\" s=\"1\"><v>45000</v></c><c r=\"B1\" s=\"2\"><v>12</v></c></row>"
				+ "<row r=\"2\"><c r=\"B2\" s=\"0\"/><c r=\"C2\" s=\"0\"/></row></sheetData>";
			using (var s = TestBook.Open(TestBook.Template(sheet, Styles)))
			{
				var b = s.Book;
				b.Cell("A2").Str = "text";
				b.Cell("B2").Long = -5;
				// Func2 stores the formula together with the cached result given; -10 is B2*2 with
				// B2 at -5.
				b.Pos(2, 1).Func2("B2*2", -10);
				b.Pos(3, 1).Func2("A2&\"!\"", "text!");
				TestBook.Reopen(s);
				b = s.Book;
				// Traced cell by cell: the date-formatted A1 gives 2; 12 under "@" and the string
				// cells A2 and D2 give 0; the numbers in B2 and C2 give 1.
				Assert.Equal(new[] { 2, 0, 0, 1, 1, 0 }, new[] { b.GetDataType(0, 0), b.GetDataType(1, 0), b.GetDataType(0, 1), b.GetDataType(1, 1), b.GetDataType(2, 1), b.GetDataType(3, 1) });
				Assert.Equal("text", b.GetSharedString(0));
				Assert.Equal("yyyy/mm/dd", b.GetFormat(0, 0));
				// GetFormat takes either a cell, returning A1's custom code from xf 1, or a
				// built-in format id such as 49.
				Assert.Equal("@", b.GetFormat(49));

				var cells = new List<string>();
				// The walk starts at offset 0. Each call reports one cell and the next offset, and
				// next == -1 marks the end, so off = next steps through the cells row by row, left
				// to right.
				int x = 0, y = 0, off = 0, next = 0;
				for (; ; off = next)
				{
					string str = "", formula = "";
					double d = 0;
					int xf = 0, type = 0, i = 0;
					b.GetReadBin(ref x, ref y, ref xf, ref str, ref type, ref d, ref i, ref formula, off, ref next);
					if (next == -1) break;
					cells.Add(string.Format("{0},{1} xf{2} t{3} {4}|{5}|{6}|{7}", x, y, xf, type, str, d, i, formula));
				}
				// The type decides which slot is filled: 3 puts integers in i, 2 puts doubles in
				// d, and 1 puts text in str. Formula cells also fill formula.
				Assert.Equal(new[] { "0,0 xf1 t3 |0|45000|", "1,0 xf2 t3 |0|12|", "0,1 xf0 t1 text|0|0|", "1,1 xf0 t3 |0|-5|",
					"2,1 xf0 t2 |-10|0|B2*2", "3,1 xf0 t1 text!|0|0|A2&\"!\"" }, cells);

				int color = 0;
				bool isDate = false;
				// FormatCellData formats the serial 45000 with A1's format code and id 164, and
				// must report it as a date through isDate.
				Assert.Equal("2023/03/15", b.FormatCellData(2, "", 45000, b.GetFormat(0, 0), 164, false, ref color, ref isDate));
				Assert.True(isDate);
			}
		}

		// A comma-decimal culture still writes and reads numbers in the file's own form.
		[Fact]
		public void Values_UnderACommaDecimalCulture_KeepTheFilesNumberForm()
		{
			// The culture is saved so the finally block can restore it for other tests on this
			// thread.
			var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
			System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
			try
			{
				using (var s = TestBook.Open(TestBook.Template()))
				{
					// Under de-DE, 1.5 prints as "1,5"; the sheet XML must still hold "1.5" and
					// read back as 1.5.
					s.Book.Pos(0, 0).Func2("3/2", 1.5);
					TestBook.Reopen(s);
					Assert.Contains("<v>1.5</v>", TestBook.Part(s.File, "xl/worksheets/sheet1.xml"));
					Assert.Equal(1.5, s.Book.Pos(0, 0).Value);
				}
			}
			finally
			{
				System.Threading.Thread.CurrentThread.CurrentCulture = culture;
			}
		}

		[Fact]
		public void Borders_BoxesMergesAndFonts_ReadBack()
		{
			// B2 uses xf 3 (font 1) and heads the merge B2:C3.
			string sheet = "<sheetData><row r=\"2\"><c r=\"B2\" s=\"3\"/><c r=\"C2\" s=\"0\"/></row><row r=\"3\"><c r=\"B3\" s=\"0\"/><c r=\"C3\" s=\"0\"/></row></sheetData><mergeCells count=\"1\"><mergeCell ref=\"B2:C3\"/></mergeCells>";
			using (var s = TestBook.Open(TestBook.Template(sheet, Styles)))
			{
				var b = s.Book;
				b.Cell("E5").LineLeft(BorderStyle.Thin, Color.Red);
				b.Cell("E5").LineTop(BorderStyle.Double, xlColor.Black);
				b.Cell("E5").LineRight(BorderStyle.Dotted, Color.Blue);
				b.Cell("E5").LineBottom(BorderStyle.Thick, Color.Lime);
				b.Cell("F5").LineRightUp(BorderStyle.Hair, Color.Black);
				b.Cell("G5").LineLeftUp(BorderStyle.Hair, Color.Black);
				b.Cell("A8:C9").Box(BorderStyle.Medium, (BoxType)0, Color.Black);
				TestBook.Reopen(s);
				b = s.Book;

				var e5 = Attr(b, 4, 4);
				// Each side got a different style, giving the codes Thin 1, Double 6, Dotted 4 and
				// Thick 5.
				Assert.Equal(new[] { 1, 6, 4, 5 }, new[] { e5.dgLeft, e5.dgTop, e5.dgRight, e5.dgBottom }.Select(v => (int)v));
				// Colours come back as BGR: Red left is 0x0000FF, Blue right is 0xFF0000 and Lime
				// bottom is 0x00FF00.
				Assert.Equal(new[] { 0x0000FF, 0x000000, 0xFF0000, 0x00FF00 }, new[] { e5.icvLeft, e5.icvTop, e5.icvRight, e5.icvBottom });
				// Both diagonals are Hair (code 7); grbitDiag must differ so that right-up stays
				// apart from left-up.
				Assert.Equal(new[] { 7, 7 }, new[] { (int)Attr(b, 5, 4).dgDiag, (int)Attr(b, 6, 4).dgDiag });
				Assert.NotEqual(Attr(b, 5, 4).grbitDiag, Attr(b, 6, 4).grbitDiag);
				// box: outer edges only
				var a8 = Attr(b, 0, 7);
				var b9 = Attr(b, 1, 8);
				// On A8:C9, the corner A8 gets Medium (2) on its left and top and -1, meaning no
				// border, on its inner sides. B9 gets only its bottom edge.
				Assert.Equal(new[] { 2, 2, -1, -1 }, new[] { a8.dgLeft, a8.dgTop, a8.dgRight, a8.dgBottom }.Select(v => (int)v));
				Assert.Equal(new[] { -1, -1, -1, 2 }, new[] { b9.dgLeft, b9.dgTop, b9.dgRight, b9.dgBottom }.Select(v => (int)v));

				Assert.Equal(1, b.GetMergeCellCount());
				// Merges read as start and end coordinates, so B2:C3 is (1, 1) to (2, 2).
				Assert.Equal(new Rectangle(1, 1, 2, 2), b.GetMergeCellScope()[0]);
				// Any cell of a merge maps to its top-left, so C3 maps to B2; a cell outside a
				// merge comes back unchanged.
				Assert.Equal(new Point(1, 1), b.GetMergeTop(2, 2));
				Assert.Equal(new Point(3, 3), b.GetMergeTop(3, 3));

				int xfCount = 0, fmtCount = 0, fontCount = 0;
				b.GetAttrCount(ref xfCount, ref fmtCount, ref fontCount);
				// There is one custom number format and the template's two fonts. The border
				// writes are expected to add XFs beyond the template's four.
				Assert.Equal(new[] { 1, 2 }, new[] { fmtCount, fontCount });
				Assert.True(xfCount > 4);
				var b2 = Attr(b, 1, 1);
				Assert.Equal(1, b2.ifnt);
				// Indexed colour i is written as FF, i, 80, 00, so entry 5 is RGB (5, 0x80, 0).
				// GetPalette returns it as BGR, 0x008005.
				Assert.Equal(Color.FromArgb(5, 0x80, 0), b.GetColorPalette()[5]);
				Assert.Equal(0x008005u, b.GetPalette(5));
				string name = null;
				double point = 0;
				int color = 0, style = 0, underline = 0;
				b.GetFont(b2.ifnt, ref name, ref point, ref color, ref style, ref underline);
				// Font 1 reads as Courier New at 14 pt, with style 1 for bold and underline 1; its
				// colour is the palette entry 5 value.
				Assert.Equal("Courier New|14|1|1", name + "|" + point + "|" + style + "|" + underline);
				Assert.Equal(0x008005, color);
			}
		}

		/// <summary>Attributes of a cell's XF, the XF number found as a caller finds it (GetReadBin).</summary>
		static CellAttrInfo Attr(XlsxCore b, int cx, int cy)
		{
			int x = 0, y = 0, xf = 0, type = 0, i = 0, off = 0, next = 0;
			for (; ; off = next)
			{
				string str = "", formula = "";
				double d = 0;
				b.GetReadBin(ref x, ref y, ref xf, ref str, ref type, ref d, ref i, ref formula, off, ref next);
				// A cell missing from the walk fails here instead of running past the end; the
				// loop stops at the first matching cell.
				Assert.NotEqual(-1, next);
				if (x == cx && y == cy) break;
			}
			var attr = new CellAttrInfo();
			b.GetAttr(xf, ref attr);
			return attr;
		}
	}
}
