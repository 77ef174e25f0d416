/*
 * Produces one-sheet template workbooks as byte arrays and opens them with XlsxCore through
 * OpenBookEmbed, using a temporary output file. Template writes the content types, relationships,
 * workbook, sheet and styles, plus shared strings when asked. Callers can replace the sheet body
 * and the style sheet body and can add parts. Open returns a Scope that owns the book and the
 * file. Reopen saves through CloseBook and swaps Scope.Book for a new instance loaded from the
 * saved bytes, and Part reads raw XML from the saved package. Setup failures throw
 * InvalidOperationException with ErrorNo in the message.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Text;
using JalvoRia.ExcelCreator.Xlsx;

namespace JalvoRia.Xlsx.Tests
{
	/// <summary>Builds small template workbooks and opens them as a caller does.</summary>
	internal static class TestBook
	{
		public const string Main = "http://schemas.openxmlformats.org/spreadsheetml/2006/main";
		const string Rel = "http://schemas.openxmlformats.org/officeDocument/2006/relationships";
		/// <summary>
		/// The default style sheet body: one font, the two standard fills, one empty border, and
		/// one cell XF based on style XF 0.
		/// </summary>
		const string Styles = "<fonts count=\"1\"><font><sz val=\"11\"/><name val=\"Arial\"/></font></fonts>"
			+ "<fills count=\"2\"><fill><patternFill patternType=\"none\"/></fill><fill><patternFill patternType=\"gray125\"/></fill></fills>"
			+ "<borders count=\"1\"><border><left/><right/><top/><bottom/><diagonal/></border></borders>"
			+ "<cellStyleXfs count=\"1\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\"/></cellStyleXfs>"
			+ "<cellXfs count=\"1\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\" xfId=\"0\"/></cellXfs>";

		/// <summary>A one-sheet workbook; sheet is the worksheet's children, styles the styleSheet's, sst the shared strings' (null: no part), parts more (name, xml) pairs.</summary>
		public static byte[] Template(string sheet = "<sheetData/>", string styles = Styles, string sst = null, params string[] parts)
		{
			var ms = new MemoryStream();
			// Disposing the archive writes its central directory and closes ms; ToArray still
			// works on a closed MemoryStream, so the complete zip is returned.
			using (var zip = new ZipArchive(ms, ZipArchiveMode.Create))
			{
				Action<string, string> add = (name, xml) =>
				{
					// UTF8Encoding(false) writes no byte-order mark, so each part starts directly
					// with the XML declaration.
					using (var w = new StreamWriter(zip.CreateEntry(name).Open(), new UTF8Encoding(false)))
						w.Write("<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>" + xml);
				};
				string ct = "application/vnd.openxmlformats-officedocument.spreadsheetml.";
				// The shared-strings override is added only when sst is given; a null sst leaves
				// the book with no shared-strings part, content type or relationship.
				add("[Content_Types].xml", "<Types xmlns=\"http://schemas.openxmlformats.org/package/2006/content-types\"><Default Extension=\"rels\" ContentType=\"application/vnd.openxmlformats-package.relationships+xml\"/><Default Extension=\"xml\" ContentType=\"application/xml\"/>"
					+ "<Override PartName=\"/xl/workbook.xml\" ContentType=\"" + ct + "sheet.main+xml\"/><Override PartName=\"/xl/worksheets/sheet1.xml\" ContentType=\"" + ct + "worksheet+xml\"/><Override PartName=\"/xl/styles.xml\" ContentType=\"" + ct + "styles+xml\"/>"
					+ (sst == null ? "" : "<Override PartName=\"/xl/sharedStrings.xml\" ContentType=\"" + ct + "sharedStrings+xml\"/>") + "</Types>");
				add("_rels/.rels", "<Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\"><Relationship Id=\"rId1\" Type=\"" + Rel + "/officeDocument\" Target=\"xl/workbook.xml\"/></Relationships>");
				// The sheet's rId1 resolves in workbook.xml.rels, not in _rels/.rels, which has an
				// rId1 of its own.
				add("xl/workbook.xml", "<workbook xmlns=\"" + Main + "\" xmlns:r=\"" + Rel + "\"><bookViews><workbookView/></bookViews><sheets><sheet name=\"Sheet1\" sheetId=\"1\" r:id=\"rId1\"/></sheets></workbook>");
				// Styles take rId2 and shared strings rId3, so rId4 is the next free id, which the
				// copy-sheet test expects for a new sheet.
				add("xl/_rels/workbook.xml.rels", "<Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\"><Relationship Id=\"rId1\" Type=\"" + Rel + "/worksheet\" Target=\"worksheets/sheet1.xml\"/><Relationship Id=\"rId2\" Type=\"" + Rel + "/styles\" Target=\"styles.xml\"/>"
					+ (sst == null ? "" : "<Relationship Id=\"rId3\" Type=\"" + Rel + "/sharedStrings\" Target=\"sharedStrings.xml\"/>") + "</Relationships>");
				// sheet goes in after sheetFormatPr, so it has to begin with sheetData or an
				// element that the schema allows later.
				add("xl/worksheets/sheet1.xml", "<worksheet xmlns=\"" + Main + "\" xmlns:r=\"" + Rel + "\"><sheetViews><sheetView tabSelected=\"1\" workbookViewId=\"0\"/></sheetViews><sheetFormatPr defaultRowHeight=\"15\"/>" + sheet + "</worksheet>");
				add("xl/styles.xml", "<styleSheet xmlns=\"" + Main + "\">" + styles + "</styleSheet>");
				if (sst != null) add("xl/sharedStrings.xml", "<sst xmlns=\"" + Main + "\" count=\"1\" uniqueCount=\"1\">" + sst + "</sst>");
				// parts must have an even length, because each name is followed by its XML.
				for (int i = 0; i < parts.Length; i += 2) add(parts[i], parts[i + 1]);
			}
			return ms.ToArray();
		}

		public static string TempName()
		{
			return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xlsx");
		}

		/// <summary>Opens a template as the product's classes do; the output file is deleted with the returned scope.</summary>
		public static Scope Open(byte[] template)
		{
			var s = new Scope { File = TempName(), Book = new XlsxCore(800912677) };
			// OpenBookEmbed reads the template from memory; a non-zero result throws with the
			// current ErrorNo.
			Assert(s.Book.OpenBookEmbed(s.File, template) == 0, "OpenBookEmbed failed: " + s.Book.ErrorNo);
			return s;
		}

		/// <summary>Saves the book and opens the saved file again.</summary>
		public static void Reopen(Scope s)
		{
			// CloseBook(true) writes s.File. Its bytes are read before the old instance is
			// disposed, then loaded into a fresh XlsxCore that keeps s.File as its output, so a
			// later save overwrites it.
			s.Book.CloseBook(true);
			Assert(s.Book.ErrorNo == 0, "CloseBook failed: " + s.Book.ErrorNo);
			byte[] saved = System.IO.File.ReadAllBytes(s.File);
			s.Book.Dispose();
			s.Book = new XlsxCore(800912677);
			Assert(s.Book.OpenBookEmbed(s.File, saved) == 0, "reopen failed: " + s.Book.ErrorNo);
		}

		/// <summary>Text of a part of a saved workbook.</summary>
		public static string Part(string file, string name)
		{
			using (var zip = ZipFile.OpenRead(file))
			using (var r = new StreamReader(zip.GetEntry(name).Open()))
				return r.ReadToEnd();
		}

		static void Assert(bool ok, string message)
		{
			// Throwing stops the test at the failing setup step, with the error number in the
			// message.
			if (!ok) throw new InvalidOperationException(message);
		}

		/// <summary>
		/// Owns one book and its output file. Reopen replaces Book, so Dispose releases whichever
		/// instance is current and then deletes the file.
		/// </summary>
		internal class Scope : IDisposable
		{
			public string File;
			public XlsxCore Book;
			public void Dispose()
			{
				Book.Dispose();
				System.IO.File.Delete(File);
			}
		}
	}
}
