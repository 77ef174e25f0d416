/*
 * Tests how XlsxCore finds variables, meaning cell or text-box text that carries the keyword. It
 * also checks writes through variable names and how variable positions follow row changes. The
 * template has string cells, a formula result, a ##-prefixed cell and two text boxes, one of them
 * with its text split across two runs. Keyword and VarInsertMode are shared settings, so the class
 * runs in the non-parallel collection, and the theory that changes them puts the defaults back in
 * finally.
 */
using System;
using System.Drawing;
using System.Linq;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using Xunit;

namespace JalvoRia.Xlsx.Tests
{
	// Keyword と VarInsertMode を変えるので並べて走らせない
	[Collection("shared statics")]
	public class VarNameTests
	{
		// 変数：B2・C4 に **abc、D2 に **xyz、E2 に数式の結果 **f、F2 に ##h、テキストボックスに **tb と（二つの run に分かれた）**two
		static byte[] Template()
		{
			// The sheet's drawing element uses rId1, which ScratchBook.Drawing assigns to
			// drawing1.xml. Shared strings 0, 1 and 2 are **abc, **xyz and ##h.
			return ScratchBook.Make(new[] { "<sheetFormatPr defaultRowHeight=\"15\"/><sheetData><row r=\"2\"><c r=\"B2\" t=\"s\"><v>0</v></c><c r=\"D2\" t=\"s\"><v>1</v></c><c r=\"E2\" t=\"str\"><f>\"**f\"</f><v>**f</v></c><c r=\"F2\" t=\"s\"><v>2</v></c></row><row r=\"4\"><c r=\"C4\" t=\"s\"><v>0</v></c></row></sheetData><drawing r:id=\"rId1\"/>" },
				null, new[] { "**abc", "**xyz", "##h" }, ScratchBook.Drawing(TextBox(5, 2, "<a:r><a:t>**tb</a:t></a:r>") + TextBox(9, 3, "<a:r><a:t>**</a:t></a:r><a:r><a:t>two</a:t></a:r>")));
		}

		static string TextBox(int row, int id, string runs)
		{
			// txBox="1" marks the shape as a text box, and id sets both the cNvPr id and the TB
			// name.
			return ScratchBook.Anchor(row, "<xdr:sp><xdr:nvSpPr><xdr:cNvPr id=\"" + id + "\" name=\"TB" + id + "\"/><xdr:cNvSpPr txBox=\"1\"/></xdr:nvSpPr><xdr:spPr><a:prstGeom prst=\"rect\"><a:avLst/></a:prstGeom></xdr:spPr><xdr:txBody><a:bodyPr/><a:lstStyle/><a:p>" + runs + "</a:p></xdr:txBody></xdr:sp>");
		}

		static string Names(XlsxCore x, string only = null)
		{
			// Lists variables as name@X,Y, optionally only those with one name; a null from
			// GetVarNames gives an empty string.
			return string.Join(" ", (x.GetVarNames() ?? new CellPosition[0]).Where(c => only == null || c.VarName == only).Select(c => c.VarName + "@" + c.X + "," + c.Y));
		}

		static string TextBoxText(XlsxCore x, int pos)
		{
			TEXTBOXDATA data = new TEXTBOXDATA();
			// pos is the text box's index in the drawing.
			x.GetTextBoxData(pos, 0, 0, ref data);
			return data.text;
		}

		[Fact]
		public void Variables_FoundAndWrittenThroughTheirNames()
		{
			using (ScratchBook b = new ScratchBook(Template()))
			{
				XlsxCore x = b.X;
				// The six are **abc twice, **xyz, **f from the formula's cached value and both
				// text boxes, with **two found even though it is split over two runs. ##h is not a
				// variable under the default keyword, and text boxes report -1,-1.
				Assert.Equal(6, x.VarNameCount());
				Assert.Equal("**abc@1,1 **abc@2,3 **f@4,1 **tb@-1,-1 **two@-1,-1 **xyz@3,1", Names(x));
				// The second argument is a zero-based occurrence: 0 would be B2, 1 is C4 at (2,
				// 3), and 2 is past the last match, which gives -1,-1 and VarNameNotFound.
				Assert.Equal(new Point(2, 3), x.VarNamePos("**abc", 1));
				Assert.Equal(new Point(-1, -1), x.VarNamePos("**abc", 2));
				Assert.Equal(ErrorNo.VarNameNotFound, x.ErrorNo);
				// The lookup ignores case, so **XYZ matches **xyz.
				Assert.True(x.VarCheck("**XYZ"));
				Assert.False(x.VarCheck("**none"));

				// Func2 writes the formula to both **abc cells and to A6:A7. The Str write that
				// follows replaces it on B2 and C4, while A6 and A7 keep it and read 2 after
				// reopening.
				x.Cell("**abc,A6:A7").Func2("1+1", 2);
				x.Cell("**abc").Str = "A";
				// The _[1:2] suffix offsets from **xyz at D2 (3, 1) to E4 (4, 3): one column right
				// and two rows down.
				x.Cell("**xyz_[1:2]").Str = "offset";
				x.Cell("**f,**two").Str = "B";
				x.Cell("**tb").Str = "T";
				Assert.Equal(0, (int)x.ErrorNo);

				XlsxCore y = b.Reopen();
				Assert.Equal(0, y.VarNameCount());
				// After the save no variable text remains: the count is 0, and D2, used only as
				// the base of the offset, reads empty. F2's ##h is untouched.
				Assert.Equal("A|A|offset|B||##h", string.Join("|", new[] { "B2", "C4", "E4", "E2", "D2", "F2" }.Select(c => y.Cell(c).Str)));
				Assert.Equal("T B", TextBoxText(y, 0) + " " + TextBoxText(y, 1));
				Assert.Equal("2 2", y.Cell("A6").Str + " " + y.Cell("A7").Str);
			}
		}

		/// <summary>
		/// With keyword **, InvalidAnswer drops the formula result **f and InvalidTextBox drops
		/// both text boxes. InvalidCellText keeps only the formula result and the text boxes. Under
		/// keyword ## with All, only F2's ##h is found.
		/// </summary>
		[Theory]
		[InlineData(VarInsertMode.InvalidAnswer, "**", "**abc **abc **tb **two **xyz")]
		[InlineData(VarInsertMode.InvalidTextBox, "**", "**abc **abc **f **xyz")]
		[InlineData(VarInsertMode.InvalidCellText, "**", "**f **tb **two")]
		[InlineData(VarInsertMode.All, "##", "##h")]
		public void KeywordAndInsertMode_ChooseTheVariables(VarInsertMode mode, string keyword, string expected)
		{
			ScratchBook b = null;
			try
			{
				b = new ScratchBook(Template(), x => { x.Keyword = keyword; x.VarInsertMode = mode; });
				Assert.Equal(expected, string.Join(" ", b.X.GetVarNames().Select(c => c.VarName)));
				// Writing through the first name found must succeed under each setting.
				b.X.Cell(expected.Split(' ')[0]).Str = "w";
				Assert.Equal(0, (int)b.X.ErrorNo);
			}
			finally
			{
				// Setting the defaults on a new instance restores them only because Keyword and
				// VarInsertMode are shared across instances.
				XlsxCore restore = new XlsxCore(800912677);
				restore.Keyword = "**";
				restore.VarInsertMode = VarInsertMode.All;
				if (b != null)
					b.Dispose();
			}
		}

		// **abc は B2 と C4：行の挿入・削除で位置が動き（削除された行の変数は消え）、書き込みは動いた先に行く
		[Theory]
		[InlineData("insert", 1, 2, "**abc@1,3 **abc@2,5")]
		[InlineData("insert", 2, 1, "**abc@1,1 **abc@2,4")]
		[InlineData("delete", 1, 1, "**abc@2,2")]
		[InlineData("delete", 0, 1, "**abc@1,0 **abc@2,2")]
		[InlineData("clear", 1, 3, "**abc@1,1 **abc@2,3")]
		public void VariablePositions_FollowRowChanges(string change, int row, int count, string expected)
		{
			using (ScratchBook b = new ScratchBook(Template()))
			{
				XlsxCore x = b.X;
				if (change == "insert")
					x.RowInsert(row, count);
				else if (change == "delete")
					x.RowDelete(row, count);
				else
					x.RowClear(row, count);
				Assert.Equal(expected, Names(x, "**abc"));
				// Every remaining **abc position must hold the written text, which shows that
				// writes go to the moved cells.
				x.Cell("**abc").Str = "moved";
				foreach (CellPosition p in x.GetVarNames().Where(c => c.VarName == "**abc"))
					Assert.Equal("moved", x.Pos(p.X, p.Y).Str);
			}
		}
	}
}
