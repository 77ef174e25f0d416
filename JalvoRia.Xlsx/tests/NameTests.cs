/*
 * Checks defined names: finding them per sheet and reading their areas. It also checks changing,
 * adding and removing areas, deleting a sheet-local name, the saved definedNames XML, and areas
 * following row and column edits. Areas prints each rectangle as start and end coordinates, so
 * B2:C3 is "1,1,2,2"; a null result prints as an empty string.
 */
using System;
using System.Drawing;
using System.Linq;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using Xunit;

namespace JalvoRia.Xlsx.Tests
{
	public class NameTests
	{
		// ITEMS は二つの範囲、LOCAL は Sheet1 と Sheet2 それぞれの固有の名前、OTHER は Sheet2 の範囲
		static byte[] Template()
		{
			return ScratchBook.Make(new[] { "<sheetFormatPr defaultRowHeight=\"15\"/><sheetData/>", "<sheetData/>" },
				"<definedName name=\"ITEMS\">Sheet1!$B$2:$C$3,Sheet1!$E$5</definedName><definedName name=\"LOCAL\" localSheetId=\"0\">Sheet1!$A$1</definedName>"
				+ "<definedName name=\"OTHER\">Sheet2!$D$4</definedName><definedName name=\"LOCAL\" localSheetId=\"1\">Sheet2!$F$6</definedName>");
		}

		static string Areas(XlsxCore x, string name)
		{
			Rectangle[] areas = x.NameRangePos(name);
			return areas == null ? "" : string.Join(" ", areas.Select(r => r.X + "," + r.Y + "," + r.Width + "," + r.Height));
		}

		[Fact]
		public void NamedRanges_ReadChangedAndSaved()
		{
			using (ScratchBook b = new ScratchBook(Template()))
			{
				XlsxCore x = b.X;
				// There is one slot for each definedName, in file order; the two names tied to
				// Sheet2 come back null on Sheet1.
				Assert.Equal(new[] { "ITEMS", "LOCAL", null, null }, x.RangeNames());
				// Lookup ignores case and returns the top-left of the first area; a name belonging
				// to another sheet gives (-1, -1).
				Assert.Equal(new Point(1, 1), x.NamePos("items"));
				Assert.Equal(new Point(0, 0), x.NamePos("LOCAL"));
				Assert.Equal(new Point(-1, -1), x.NamePos("OTHER"));
				Assert.Equal("1,1,2,2 4,4,4,4", Areas(x, "ITEMS"));

				// E5 becomes F7:H9, A10 is appended and B2:C3 is removed, which matches the saved
				// Sheet1!$F$7:$H$9,Sheet1!$A$10.
				x.ModifyRange("ITEMS", new Rectangle(4, 4, 4, 4), new Rectangle(5, 6, 7, 8));
				x.AppendRange("ITEMS", new Rectangle(0, 9, 0, 9));
				x.DeleteRange("ITEMS", new Rectangle(1, 1, 2, 2));
				Assert.Equal(0, (int)x.ErrorNo);
				Assert.Equal("5,6,7,8 0,9,0,9", Areas(x, "ITEMS"));
				x.Cell("ITEMS").Str = "in range";
				Assert.Equal("in range", x.Pos(7, 8).Str);

				// Only Sheet1's LOCAL is deleted; Sheet2's LOCAL still points at F6.
				x.DeleteName("LOCAL", 0);
				Assert.Equal(new Point(-1, -1), x.NamePos("LOCAL"));
				x.SheetNo = 1;
				Assert.Equal(new Point(5, 5), x.NamePos("LOCAL"));
				Assert.Equal(new Point(3, 3), x.NamePos("OTHER"));

				// A rectangle that is not among OTHER's areas gives NameRangeError and leaves
				// OTHER unchanged, as the saved XML shows.
				x.ModifyRange("OTHER", new Rectangle(0, 0, 0, 0), new Rectangle(1, 1, 1, 1));
				Assert.Equal(ErrorNo.NameRangeError, x.ErrorNo);

				b.Save();
				Assert.Contains("<definedNames><definedName name=\"ITEMS\">Sheet1!$F$7:$H$9,Sheet1!$A$10</definedName><definedName name=\"OTHER\">Sheet2!$D$4</definedName><definedName name=\"LOCAL\" localSheetId=\"1\">Sheet2!$F$6</definedName></definedNames>", b.Part("xl/workbook.xml"));
			}
		}

		// Sheet1 の行・列の変更は Sheet1 を指す範囲だけを動かす（範囲がすべて消えた参照は #REF! になって外れる）
		[Theory]
		[InlineData("row+", 0, 1, "1,2,2,3 4,5,4,5")]
		[InlineData("row-", 1, 2, "4,2,4,2")]
		[InlineData("row-", 2, 1, "1,1,2,1 4,3,4,3")]
		[InlineData("col-", 0, 1, "0,1,1,2 3,4,3,4")]
		public void NameAreas_FollowRowAndColumnChanges(string change, int at, int count, string expected)
		{
			using (ScratchBook b = new ScratchBook(Template()))
			{
				XlsxCore x = b.X;
				if (change == "row+")
					x.RowInsert(at, count);
				else if (change == "row-")
					x.RowDelete(at, count);
				else
					x.ColumnDelete(at, count);
				// Traced: inserting a row at 0 moves B2:C3 to B3:C4 and E5 to E6. Deleting rows 2
				// and 3 removes B2:C3 and lifts E5 to E3. Deleting row 3 shrinks B2:C3 to B2:C2.
				// Deleting column A gives A2:B3 and D5.
				Assert.Equal(expected, Areas(x, "ITEMS"));
				x.SheetNo = 1;
				Assert.Equal("3,3,3,3", Areas(x, "OTHER"));
			}
		}
	}
}
