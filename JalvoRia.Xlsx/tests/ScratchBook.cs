/*
 * Builds multi-sheet workbooks in memory for the variable, name, page setup, drawing and
 * validation tests, then opens, saves and reopens them with XlsxCore under a temporary output
 * path. Make assembles the package, and callers can add parts, such as the drawing parts for
 * sheet1 that Drawing and Anchor produce. Rels writes relationship parts from flat id, type and
 * target triples. The constructor runs an optional callback before OpenBookEmbed, so settings such
 * as Keyword and VarInsertMode apply while the book is read. Reopen saves the book and opens the
 * saved file as a second ScratchBook, which Dispose releases together with this one.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Text;
using JalvoRia.ExcelCreator.Xlsx;
using Xunit;

namespace JalvoRia.Xlsx.Tests
{
	// 変数・名前・ページ設定・図形・検証の試験用：小さなブックをその場で作り、XlsxCore で開いて保存する
	internal sealed class ScratchBook : IDisposable
	{
		const string Main = "http://schemas.openxmlformats.org/spreadsheetml/2006/main";
		const string Ct = "application/vnd.openxmlformats-officedocument.spreadsheetml.";
		internal const string Rel = "http://schemas.openxmlformats.org/officeDocument/2006/relationships";
		internal readonly XlsxCore X = new XlsxCore(800912677);
		/// <summary>
		/// Each instance gets a fresh file name, so tests do not share output files; Dispose
		/// deletes the file.
		/// </summary>
		internal readonly string Out = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xlsx");
		ScratchBook reopened;

		// before: 開く前の設定（Keyword、VarInsertMode）
		internal ScratchBook(byte[] template, Action<XlsxCore> before = null)
		{
			if (before != null)
				before(X);
			// OpenBookEmbed reads the template bytes directly and uses Out as the save target; a
			// non-zero result fails the test at construction.
			Assert.Equal(0, X.OpenBookEmbed(Out, template));
		}

		internal static string Data(string name)
		{
			return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name);
		}

		// sheets: 各シートの worksheet 要素の中身、names: definedName 要素、sst: 共有文字列、parts: 部品名と内容（string か byte[]）の組
		internal static byte[] Make(string[] sheets, string names = null, string[] sst = null, params object[] parts)
		{
			// The archive is disposed at the end of the using block, which writes its central
			// directory, so ms.ToArray must come after that block; leaveOpen keeps ms usable.
			MemoryStream ms = new MemoryStream();
			using (ZipArchive zip = new ZipArchive(ms, ZipArchiveMode.Create, true))
			{
				StringBuilder types = new StringBuilder("<Types xmlns=\"http://schemas.openxmlformats.org/package/2006/content-types\"><Default Extension=\"rels\" ContentType=\"application/vnd.openxmlformats-package.relationships+xml\"/><Default Extension=\"xml\" ContentType=\"application/xml\"/><Override PartName=\"/xl/workbook.xml\" ContentType=\"" + Ct + "sheet.main+xml\"/><Override PartName=\"/xl/styles.xml\" ContentType=\"" + Ct + "styles+xml\"/>");
				StringBuilder wb = new StringBuilder("<workbook xmlns=\"" + Main + "\" xmlns:r=\"" + Rel + "\"><bookViews><workbookView/></bookViews><sheets>");
				// Flat triples of id, type and target. Styles and shared strings take rIdS and
				// rIdT so that rId1..rIdN stay free for the sheets.
				List<string> rels = new List<string> { "rIdS", "styles", "styles.xml", "rIdT", "sharedStrings", "sharedStrings.xml" };
				// Sheets are numbered from 1: sheet i gets part sheet{i}.xml, name Sheet{i},
				// sheetId i and relationship rId{i}.
				for (int i = 1; i <= sheets.Length; i++)
				{
					types.Append("<Override PartName=\"/xl/worksheets/sheet" + i + ".xml\" ContentType=\"" + Ct + "worksheet+xml\"/>");
					wb.Append("<sheet name=\"Sheet" + i + "\" sheetId=\"" + i + "\" r:id=\"rId" + i + "\"/>");
					rels.AddRange(new[] { "rId" + i, "worksheet", "worksheets/sheet" + i + ".xml" });
					Put(zip, "xl/worksheets/sheet" + i + ".xml", "<worksheet xmlns=\"" + Main + "\" xmlns:r=\"" + Rel + "\">" + sheets[i - 1] + "</worksheet>");
				}
				// The shared-strings part, its content type and its relationship are always
				// written, even when there are no strings, in which case the part holds an empty
				// sst.
				types.Append("<Override PartName=\"/xl/sharedStrings.xml\" ContentType=\"" + Ct + "sharedStrings+xml\"/></Types>");
				Put(zip, "[Content_Types].xml", types.ToString());
				Put(zip, "_rels/.rels", Rels("rId1", "officeDocument", "xl/workbook.xml"));
				// definedNames follows sheets, the order the SpreadsheetML workbook schema
				// requires.
				Put(zip, "xl/workbook.xml", wb + "</sheets>" + (names == null ? "" : "<definedNames>" + names + "</definedNames>") + "</workbook>");
				Put(zip, "xl/_rels/workbook.xml.rels", Rels(rels.ToArray()));
				Put(zip, "xl/sharedStrings.xml", "<sst xmlns=\"" + Main + "\">" + (sst == null ? "" : "<si><t>" + string.Join("</t></si><si><t>", sst) + "</t></si>") + "</sst>");
				Put(zip, "xl/styles.xml", "<styleSheet xmlns=\"" + Main + "\"><fonts count=\"1\"><font><sz val=\"11\"/><name val=\"Arial\"/></font></fonts><fills count=\"2\"><fill><patternFill patternType=\"none\"/></fill><fill><patternFill patternType=\"gray125\"/></fill></fills><borders count=\"1\"><border><left/><right/><top/><bottom/><diagonal/></border></borders><cellStyleXfs count=\"1\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\"/></cellStyleXfs><cellXfs count=\"1\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\" xfId=\"0\"/></cellXfs></styleSheet>");
				// Extra parts are read as name, content pairs; the i + 1 bound ignores a trailing
				// name that has no content.
				for (int i = 0; i + 1 < parts.Length; i += 2)
					Put(zip, (string)parts[i], parts[i + 1]);
			}
			return ms.ToArray();
		}

		// 文字列は XML 宣言を付けて、byte[] はそのまま書く
		static void Put(ZipArchive zip, string name, object data)
		{
			// A byte[] is written unchanged, so binary parts such as images can be added; anything
			// else becomes text with the XML declaration in front, UTF-8 encoded.
			byte[] bytes = data as byte[] ?? Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>\n" + data);
			using (Stream s = zip.CreateEntry(name).Open())
				s.Write(bytes, 0, bytes.Length);
		}

		// 関係の部品：Id、種類（relationships/ の後ろ）、Target の組
		internal static string Rels(params string[] idTypeTarget)
		{
			StringBuilder sb = new StringBuilder("<Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\">");
			// Entries are read three at a time, and leftover items short of a full triple are
			// ignored. The type is appended to the relationships namespace after a slash, so
			// "drawing" becomes .../relationships/drawing.
			for (int i = 0; i + 2 < idTypeTarget.Length; i += 3)
				sb.Append("<Relationship Id=\"" + idTypeTarget[i] + "\" Type=\"" + Rel + "/" + idTypeTarget[i + 1] + "\" Target=\"" + idTypeTarget[i + 2] + "\"/>");
			return sb + "</Relationships>";
		}

		// sheet1 の rels（rId1 が drawing1.xml）と drawing1.xml（anchors は wsDr の中身）
		internal static object[] Drawing(string anchors)
		{
			// The drawing takes rId1 in sheet1's rels, so a sheet passed to Make refers to it as
			// <drawing r:id="rId1"/>.
			return new object[] { "xl/worksheets/_rels/sheet1.xml.rels", Rels("rId1", "drawing", "../drawings/drawing1.xml"),
				"xl/drawings/drawing1.xml", "<xdr:wsDr xmlns:xdr=\"http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing\" xmlns:a=\"http://schemas.openxmlformats.org/drawingml/2006/main\" xmlns:r=\"" + Rel + "\">" + anchors + "</xdr:wsDr>" };
		}

		// B 列 row 行から D 列 row+2 行までの図形（body は xdr:sp か xdr:pic）
		internal static string Anchor(int row, string body)
		{
			// Column and row numbers in the anchor are zero-based, and all offsets are 0, so the
			// shape spans whole cells from column 1 to column 3.
			return "<xdr:twoCellAnchor><xdr:from><xdr:col>1</xdr:col><xdr:colOff>0</xdr:colOff><xdr:row>" + row + "</xdr:row><xdr:rowOff>0</xdr:rowOff></xdr:from><xdr:to><xdr:col>3</xdr:col><xdr:colOff>0</xdr:colOff><xdr:row>" + (row + 2) + "</xdr:row><xdr:rowOff>0</xdr:rowOff></xdr:to>" + body + "<xdr:clientData/></xdr:twoCellAnchor>";
		}

		// 保存して閉じる
		internal void Save()
		{
			// CloseBook(true) writes the book to Out, and ErrorNo must read 0 afterwards.
			X.CloseBook(true);
			Assert.Equal(0, (int)X.ErrorNo);
		}

		// 保存したブックの部品
		internal string Part(string name)
		{
			// The book must already be saved, and the name must be an entry of the saved package.
			using (ZipArchive zip = ZipFile.OpenRead(Out))
			using (StreamReader r = new StreamReader(zip.GetEntry(name).Open()))
				return r.ReadToEnd();
		}

		// 保存したブックをテンプレートとして開き直す
		internal XlsxCore Reopen()
		{
			// The current book is saved and closed first, so only the returned XlsxCore is usable
			// afterwards. The reopened instance writes to its own new output file.
			Save();
			reopened = new ScratchBook(File.ReadAllBytes(Out));
			return reopened.X;
		}

		public void Dispose()
		{
			// Releases the reopened book first, then this book, and finally deletes this
			// instance's saved file.
			if (reopened != null)
				reopened.Dispose();
			X.Dispose();
			File.Delete(Out);
		}
	}

	// Keyword と VarInsertMode は全体で共有される：変える試験は他と並べて走らせない
	[CollectionDefinition("shared statics", DisableParallelization = true)]
	public class SharedStatics
	{
	}
}
