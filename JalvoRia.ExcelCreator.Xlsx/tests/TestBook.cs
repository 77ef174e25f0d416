/*
 * Builds the xlsx test workbooks in memory as zip packages and opens them through XlsxCore for the
 * view tests. Build writes the package parts from the constant sheet, style, shared-string and
 * drawing XML. The parameterless Template supplies both sheets and a print area, while the other
 * overload wraps one sheet given by the caller. Open loads a template's bytes with OpenBookEmbed
 * against an output file, Fill writes column A of the second sheet, and Save runs Template, Open,
 * Fill and CloseBook in that order. Cell values in the XML are indexes into Strings and the
 * cellXfs list, so these must change together.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using JalvoRia.ExcelCreator.Xlsx;

// The gdi32 stand-in (stubs/gdi32view) measures text on one shared native graphics, so pages are
// laid out on one thread at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace JalvoRia.ExcelCreator.Xlsx.Tests
{
	/// <summary>
	/// The test workbook: sheet "Report" (a title in IPAMincho, text in DejaVu Sans, numbers with
	/// formats, a date, borders, a merged cell, a fill, a picture, an ellipse with text, a header
	/// and footer) and sheet "Data" (60 rows with a manual break after row 30 and a print area
	/// A1:B10; column A written through XlsxCore). Opened as the product's classes open a book.
	/// </summary>
	internal static class TestBook
	{
		/// <summary>
		/// Main is the SpreadsheetML namespace, used for the worksheet, workbook, styles and
		/// shared-strings parts.
		/// </summary>
		const string Main = "http://schemas.openxmlformats.org/spreadsheetml/2006/main";
		/// <summary>
		/// Rel is both the r: prefix namespace inside parts and the base of every relationship
		/// Type, e.g. Rel + "/worksheet".
		/// </summary>
		const string Rel = "http://schemas.openxmlformats.org/officeDocument/2006/relationships";
		/// <summary>
		/// Pkg is the namespace of the .rels parts themselves.
		/// </summary>
		const string Pkg = "http://schemas.openxmlformats.org/package/2006/relationships";
		/// <summary>
		/// Ends with a dot so that suffixes such as "spreadsheetml.styles+xml" can be appended
		/// directly.
		/// </summary>
		const string Ct = "application/vnd.openxmlformats-officedocument.";

		// xf 1 title, 2 "#,##0.00", 3 date, 4 yellow fill, 5 centred (merged), 6 percent, 7 text; 2..7 with thin borders
		const string Styles = "<numFmts count=\"2\"><numFmt numFmtId=\"164\" formatCode=\"#,##0.00\"/><numFmt numFmtId=\"165\" formatCode=\"yyyy/mm/dd\"/></numFmts>"
			+ "<fonts count=\"2\"><font><sz val=\"11\"/><name val=\"DejaVu Sans\"/></font><font><b/><sz val=\"16\"/><color rgb=\"FFC00000\"/><name val=\"IPAMincho\"/></font></fonts>"
			+ "<fills count=\"3\"><fill><patternFill patternType=\"none\"/></fill><fill><patternFill patternType=\"gray125\"/></fill>"
			+ "<fill><patternFill patternType=\"solid\"><fgColor rgb=\"FFFFFF00\"/><bgColor indexed=\"64\"/></patternFill></fill></fills>"
			+ "<borders count=\"2\"><border><left/><right/><top/><bottom/><diagonal/></border>"
			+ "<border><left style=\"thin\"><color indexed=\"64\"/></left><right style=\"thin\"><color indexed=\"64\"/></right><top style=\"thin\"><color indexed=\"64\"/></top><bottom style=\"thin\"><color indexed=\"64\"/></bottom><diagonal/></border></borders>"
			+ "<cellStyleXfs count=\"1\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\"/></cellStyleXfs>"
			+ "<cellXfs count=\"8\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\" xfId=\"0\"/>"
			+ "<xf numFmtId=\"0\" fontId=\"1\" fillId=\"0\" borderId=\"0\" xfId=\"0\" applyFont=\"1\"/>"
			+ "<xf numFmtId=\"164\" fontId=\"0\" fillId=\"0\" borderId=\"1\" xfId=\"0\" applyNumberFormat=\"1\" applyBorder=\"1\"/>"
			+ "<xf numFmtId=\"165\" fontId=\"0\" fillId=\"0\" borderId=\"1\" xfId=\"0\" applyNumberFormat=\"1\" applyBorder=\"1\"/>"
			+ "<xf numFmtId=\"0\" fontId=\"0\" fillId=\"2\" borderId=\"1\" xfId=\"0\" applyFill=\"1\" applyBorder=\"1\"/>"
			+ "<xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"1\" xfId=\"0\" applyBorder=\"1\" applyAlignment=\"1\"><alignment horizontal=\"center\"/></xf>"
			+ "<xf numFmtId=\"10\" fontId=\"0\" fillId=\"0\" borderId=\"1\" xfId=\"0\" applyNumberFormat=\"1\" applyBorder=\"1\"/>"
			+ "<xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"1\" xfId=\"0\" applyBorder=\"1\"/></cellXfs>";

		/// <summary>
		/// Shared strings in index order. A cell with t="s" holds an index, so A1's
		/// &lt;v&gt;0&lt;/v&gt; shows the first entry and A8's &lt;v&gt;7&lt;/v&gt; shows "Merged
		/// centre". Entries are written without XML escaping, so they must not contain &amp;, &lt;
		/// or &gt;.
		/// </summary>
		static readonly string[] Strings = { "売上報告 Report", "Item", "Amount", "Date", "Apple", "Orange", "Rate", "Merged centre" };

		/// <summary>
		/// Children of the "Report" sheet. Column A gets custom width 14 and columns B and C get
		/// 11. Each s picks a cellXfs entry; for example, B4 with s="2" shows 1234.5 as "#,##0.00"
		/// with a thin border. B8 and C8 are empty styled cells covered by the A8:C8 merge.
		/// paperSize 9 is A4. In the header, &amp;L, &amp;C and &amp;R start the left, centre and
		/// right parts, and &amp;P and &amp;N are the page number and page count. The drawing's
		/// r:id must match rId1 in sheet1.xml.rels.
		/// </summary>
		const string Report = "<cols><col min=\"1\" max=\"1\" width=\"14\" customWidth=\"1\"/><col min=\"2\" max=\"3\" width=\"11\" customWidth=\"1\"/></cols><sheetData>"
			+ "<row r=\"1\" ht=\"21\" customHeight=\"1\"><c r=\"A1\" s=\"1\" t=\"s\"><v>0</v></c></row>"
			+ "<row r=\"3\"><c r=\"A3\" s=\"7\" t=\"s\"><v>1</v></c><c r=\"B3\" s=\"7\" t=\"s\"><v>2</v></c><c r=\"C3\" s=\"7\" t=\"s\"><v>3</v></c></row>"
			+ "<row r=\"4\"><c r=\"A4\" s=\"7\" t=\"s\"><v>4</v></c><c r=\"B4\" s=\"2\"><v>1234.5</v></c><c r=\"C4\" s=\"3\"><v>45000</v></c></row>"
			+ "<row r=\"5\"><c r=\"A5\" s=\"7\" t=\"s\"><v>5</v></c><c r=\"B5\" s=\"2\"><v>-42</v></c><c r=\"C5\" s=\"3\"><v>45001</v></c></row>"
			+ "<row r=\"6\"><c r=\"A6\" s=\"4\" t=\"s\"><v>6</v></c><c r=\"B6\" s=\"6\"><v>0.125</v></c></row>"
			+ "<row r=\"8\"><c r=\"A8\" s=\"5\" t=\"s\"><v>7</v></c><c r=\"B8\" s=\"5\"/><c r=\"C8\" s=\"5\"/></row></sheetData>"
			+ "<mergeCells count=\"1\"><mergeCell ref=\"A8:C8\"/></mergeCells>"
			+ "<pageMargins left=\"0.7\" right=\"0.7\" top=\"0.75\" bottom=\"0.75\" header=\"0.3\" footer=\"0.3\"/>"
			+ "<pageSetup paperSize=\"9\" orientation=\"portrait\"/>"
			+ "<headerFooter><oddHeader>&amp;L&amp;A&amp;CReport&amp;RPage &amp;P of &amp;N</oddHeader><oddFooter>&amp;CFooter &amp;P/&amp;N</oddFooter></headerFooter>"
			+ "<drawing r:id=\"rId1\"/>";

		/// <summary>A one-sheet workbook for rules: sheet children and the workbook's definedNames.</summary>
		public static byte[] Template(string sheet, string definedNames = "")
		{
			// With report false, the single sheet is named "Sheet1" and the drawing, its
			// relationships and the picture are left out, so the given sheet XML must not
			// reference a drawing.
			return Build(new[] { sheet }, definedNames, false);
		}

		/// <summary>The two-sheet test workbook.</summary>
		public static byte[] Template()
		{
			// Column B of rows 1 to 60 holds ten times the row number; row 7 holds 70. Column A
			// stays empty so that Fill can write it.
			var rows = new StringBuilder("<sheetData>");
			for (int r = 1; r <= 60; r++)
			{
				rows.AppendFormat("<row r=\"{0}\"><c r=\"B{0}\"><v>{1}</v></c></row>", r, r * 10);
			}
			// brk id="30" breaks after row 30, giving pages of rows 1 to 30 and 31 to 60.
			rows.Append("</sheetData><pageMargins left=\"0.7\" right=\"0.7\" top=\"0.75\" bottom=\"0.75\" header=\"0.3\" footer=\"0.3\"/>"
				+ "<headerFooter><oddFooter>&amp;CPage &amp;P of &amp;N</oddFooter></headerFooter>"
				+ "<rowBreaks count=\"1\" manualBreakCount=\"1\"><brk id=\"30\" max=\"16383\" man=\"1\"/></rowBreaks>");
			// localSheetId is zero-based, so 1 ties the print area to "Data", the second sheet.
			return Build(new[] { Report, rows.ToString() }, "<definedName name=\"_xlnm.Print_Area\" localSheetId=\"1\">Data!$A$1:$B$10</definedName>", true);
		}

		static byte[] Build(string[] sheets, string definedNames, bool report)
		{
			// The stream is read only after the using block ends, because ZipArchive writes its
			// central directory on dispose. MemoryStream.ToArray still works after the archive has
			// closed the stream.
			var ms = new MemoryStream();
			using (var zip = new ZipArchive(ms, ZipArchiveMode.Create))
			{
				// Writes one text entry, prefixed with an XML declaration and encoded as UTF-8
				// without a byte-order mark.
				Action<string, string> add = (name, xml) =>
				{
					using (var w = new StreamWriter(zip.CreateEntry(name).Open(), new UTF8Encoding(false)))
						w.Write("<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>" + xml);
				};
				string types = "", sheetList = "", rels = "";
				// Sheet i gets the part sheet{i}.xml, sheetId i and relationship rId{i}.
				for (int i = 1; i <= sheets.Length; i++)
				{
					types += "<Override PartName=\"/xl/worksheets/sheet" + i + ".xml\" ContentType=\"" + Ct + "spreadsheetml.worksheet+xml\"/>";
					// The first sheet is named "Report" or "Sheet1"; every later sheet is named
					// "Data".
					sheetList += "<sheet name=\"" + (i == 1 ? (report ? "Report" : "Sheet1") : "Data") + "\" sheetId=\"" + i + "\" r:id=\"rId" + i + "\"/>";
					rels += "<Relationship Id=\"rId" + i + "\" Type=\"" + Rel + "/worksheet\" Target=\"worksheets/sheet" + i + ".xml\"/>";
					// Each sheet's own children follow sheetViews and sheetFormatPr, the order the
					// worksheet schema requires. Each sheets entry must therefore start at cols,
					// sheetData or a later element.
					add("xl/worksheets/sheet" + i + ".xml", "<worksheet xmlns=\"" + Main + "\" xmlns:r=\"" + Rel + "\"><sheetViews><sheetView " + (i == 1 ? "tabSelected=\"1\" " : "")
						+ "workbookViewId=\"0\"/></sheetViews><sheetFormatPr defaultRowHeight=\"15\"/>" + sheets[i - 1] + "</worksheet>");
				}
				// The drawing override is declared only when the drawing part is written. PNG
				// images are covered by the Default extension entry.
				add("[Content_Types].xml", "<Types xmlns=\"http://schemas.openxmlformats.org/package/2006/content-types\"><Default Extension=\"rels\" ContentType=\"application/vnd.openxmlformats-package.relationships+xml\"/>"
					+ "<Default Extension=\"xml\" ContentType=\"application/xml\"/><Default Extension=\"png\" ContentType=\"image/png\"/>"
					+ "<Override PartName=\"/xl/workbook.xml\" ContentType=\"" + Ct + "spreadsheetml.sheet.main+xml\"/>" + types
					+ "<Override PartName=\"/xl/styles.xml\" ContentType=\"" + Ct + "spreadsheetml.styles+xml\"/>"
					+ "<Override PartName=\"/xl/sharedStrings.xml\" ContentType=\"" + Ct + "spreadsheetml.sharedStrings+xml\"/>"
					+ (report ? "<Override PartName=\"/xl/drawings/drawing1.xml\" ContentType=\"" + Ct + "drawing+xml\"/>" : "") + "</Types>");
				add("_rels/.rels", "<Relationships xmlns=\"" + Pkg + "\"><Relationship Id=\"rId1\" Type=\"" + Rel + "/officeDocument\" Target=\"xl/workbook.xml\"/></Relationships>");
				// When definedNames is empty the element is left out rather than written empty.
				add("xl/workbook.xml", "<workbook xmlns=\"" + Main + "\" xmlns:r=\"" + Rel + "\"><bookViews><workbookView/></bookViews><sheets>" + sheetList + "</sheets>"
					+ (definedNames.Length == 0 ? "" : "<definedNames>" + definedNames + "</definedNames>") + "</workbook>");
				// Styles and shared strings use rId8 and rId9, which stay clear of the sheets'
				// rId1 to rIdN while there are fewer than eight sheets.
				add("xl/_rels/workbook.xml.rels", "<Relationships xmlns=\"" + Pkg + "\">" + rels
					+ "<Relationship Id=\"rId8\" Type=\"" + Rel + "/styles\" Target=\"styles.xml\"/><Relationship Id=\"rId9\" Type=\"" + Rel + "/sharedStrings\" Target=\"sharedStrings.xml\"/></Relationships>");
				add("xl/styles.xml", "<styleSheet xmlns=\"" + Main + "\">" + Styles + "</styleSheet>");
				// In the two-sheet book, count equals uniqueCount because the Report cells
				// reference each of the eight strings exactly once.
				add("xl/sharedStrings.xml", "<sst xmlns=\"" + Main + "\" count=\"" + Strings.Length + "\" uniqueCount=\"" + Strings.Length + "\">" + string.Concat(Strings.Select(s => "<si><t>" + s + "</t></si>")) + "</sst>");
				if (report)
				{
					// These entries chain sheet1 to drawing1 to image1.png. Both rId1 values must
					// match the r:id in Report and the r:embed in Drawing.
					add("xl/worksheets/_rels/sheet1.xml.rels", "<Relationships xmlns=\"" + Pkg + "\"><Relationship Id=\"rId1\" Type=\"" + Rel + "/drawing\" Target=\"../drawings/drawing1.xml\"/></Relationships>");
					add("xl/drawings/_rels/drawing1.xml.rels", "<Relationships xmlns=\"" + Pkg + "\"><Relationship Id=\"rId1\" Type=\"" + Rel + "/image\" Target=\"../media/image1.png\"/></Relationships>");
					add("xl/drawings/drawing1.xml", Drawing);
					// The PNG bytes are written raw rather than through add, which would prepend
					// an XML declaration.
					byte[] png = Picture();
					using (var s = zip.CreateEntry("xl/media/image1.png").Open())
						s.Write(png, 0, png.Length);
				}
			}
			return ms.ToArray();
		}

		const string A = "http://schemas.openxmlformats.org/drawingml/2006/main";
		/// <summary>
		/// Anchor cells are zero-based. The picture spans column 3 row 0 to column 5 row 6 (D1 to
		/// F7), and the ellipse spans column 3 row 8 to column 5 row 13 (D9 to F14). Sizes are in
		/// EMU at 914400 per inch, so cx 1219200 is 1.33 inch, or 128 pixels at 96 DPI. The outline
		/// width 19050 is 1.5 pt at 12700 EMU per point, and sz 1200 is 12 pt.
		/// </summary>
		const string Drawing = "<xdr:wsDr xmlns:xdr=\"http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing\" xmlns:a=\"" + A + "\" xmlns:r=\"" + Rel + "\">"
			+ "<xdr:twoCellAnchor editAs=\"oneCell\"><xdr:from><xdr:col>3</xdr:col><xdr:colOff>0</xdr:colOff><xdr:row>0</xdr:row><xdr:rowOff>0</xdr:rowOff></xdr:from>"
			+ "<xdr:to><xdr:col>5</xdr:col><xdr:colOff>0</xdr:colOff><xdr:row>6</xdr:row><xdr:rowOff>0</xdr:rowOff></xdr:to>"
			+ "<xdr:pic><xdr:nvPicPr><xdr:cNvPr id=\"2\" name=\"Picture 1\"/><xdr:cNvPicPr><a:picLocks noChangeAspect=\"1\"/></xdr:cNvPicPr></xdr:nvPicPr>"
			+ "<xdr:blipFill><a:blip r:embed=\"rId1\"/><a:stretch><a:fillRect/></a:stretch></xdr:blipFill>"
			+ "<xdr:spPr><a:xfrm><a:off x=\"0\" y=\"0\"/><a:ext cx=\"1219200\" cy=\"1143000\"/></a:xfrm><a:prstGeom prst=\"rect\"><a:avLst/></a:prstGeom></xdr:spPr></xdr:pic><xdr:clientData/></xdr:twoCellAnchor>"
			+ "<xdr:twoCellAnchor><xdr:from><xdr:col>3</xdr:col><xdr:colOff>0</xdr:colOff><xdr:row>8</xdr:row><xdr:rowOff>0</xdr:rowOff></xdr:from>"
			+ "<xdr:to><xdr:col>5</xdr:col><xdr:colOff>0</xdr:colOff><xdr:row>13</xdr:row><xdr:rowOff>0</xdr:rowOff></xdr:to>"
			+ "<xdr:sp macro=\"\" textlink=\"\"><xdr:nvSpPr><xdr:cNvPr id=\"3\" name=\"Oval 2\"/><xdr:cNvSpPr/></xdr:nvSpPr>"
			+ "<xdr:spPr><a:xfrm><a:off x=\"0\" y=\"0\"/><a:ext cx=\"1219200\" cy=\"952500\"/></a:xfrm><a:prstGeom prst=\"ellipse\"><a:avLst/></a:prstGeom>"
			+ "<a:solidFill><a:srgbClr val=\"9DC3E6\"/></a:solidFill><a:ln w=\"19050\"><a:solidFill><a:srgbClr val=\"1F4E79\"/></a:solidFill></a:ln></xdr:spPr>"
			+ "<xdr:txBody><a:bodyPr anchor=\"ctr\"/><a:lstStyle/><a:p><a:pPr algn=\"ctr\"/><a:r><a:rPr lang=\"en-US\" sz=\"1200\"><a:solidFill><a:srgbClr val=\"000000\"/></a:solidFill></a:rPr><a:t>Shape</a:t></a:r></a:p></xdr:txBody>"
			+ "</xdr:sp><xdr:clientData/></xdr:twoCellAnchor></xdr:wsDr>";

		/// <summary>A 64x48 PNG: blue with a red square in the middle.</summary>
		static byte[] Picture()
		{
			// The square starts at (20, 12) and is 24 pixels on each side. That leaves 20 pixels
			// on either side across the width of 64 and 12 above and below within the height of
			// 48.
			using (var bmp = new Bitmap(64, 48))
			using (var g = Graphics.FromImage(bmp))
			using (var ms = new MemoryStream())
			{
				g.Clear(Color.RoyalBlue);
				g.FillRectangle(Brushes.Red, 20, 12, 24, 24);
				bmp.Save(ms, ImageFormat.Png);
				return ms.ToArray();
			}
		}

		public static string TempName(string extension)
		{
			// Guid format "N" gives 32 hex digits with no hyphens, so each call yields a distinct
			// name in the temp folder. The file itself is not created here.
			return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + extension);
		}

		/// <summary>Opens a template as the product's classes do (output file out).</summary>
		public static XlsxCore Open(byte[] template, string output)
		{
			var book = new XlsxCore(800912677);
			// A non-zero result from OpenBookEmbed means failure, and ErrorNo is put into the
			// exception message.
			if (book.OpenBookEmbed(output, template) != 0)
				throw new InvalidOperationException("OpenBookEmbed failed: " + book.ErrorNo);
			return book;
		}

		/// <summary>Writes the test workbook to file through XlsxCore, which fills column A of "Data".</summary>
		public static void Save(string file)
		{
			// If Fill throws, CloseBook is skipped, but the using block still disposes the book.
			using (var book = Open(Template(), file))
			{
				Fill(book);
				book.CloseBook(true);
			}
		}

		public static void Fill(XlsxCore book)
		{
			// Index 1 selects "Data". Pos(0, r) is column A of row r + 1, so the loop writes "Row
			// 1" to A1 through "Row 60" to A60.
			book.SheetNo = 1;
			for (int r = 0; r < 60; r++)
				book.Pos(0, r).Str = "Row " + (r + 1);
			// Resetting to sheet 0 leaves "Report" selected for the next call on the book, such as
			// CloseBook in Save.
			book.SheetNo = 0;
		}
	}
}
