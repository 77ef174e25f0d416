/*
 * Checks what XlsxCore reports for data validations, conditional formatting and hyperlinks. The
 * first test reads a saved workbook from the test data; the second reads validations written into
 * a two-sheet book built by ScratchBook.Make. The two Text helpers flatten a validation or a
 * conditional format into one line, so each expectation is a single string comparison.
 */
using System;
using System.Linq;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using Xunit;

namespace JalvoRia.Xlsx.Tests
{
	public class ValidationTests
	{
		static string Text(DataValidation v)
		{
			// Gives the type and operator, then allowBlank, showInputMessage and showErrorMessage
			// as digits run together (for example 100), and the ranges joined by commas. Next come
			// the list items in brackets, min and max, and, when a prompt is set, its title, text,
			// error title and error joined by colons.
			return v.type + " " + v._operator + " " + v.allowBlank + v.showInputMessage + v.showErrorMessage + " " + string.Join(",", v.cellPositions.Select(c => c.Cell))
				+ " [" + (v.data == null ? "" : string.Join("|", v.data)) + "] " + v.min + " " + v.max + (v.prompt == null ? "" : " " + v.promptTitle + ":" + v.prompt + ":" + v.errorTitle + ":" + v.error);
		}

		static string Text(ConditionalFormatting f)
		{
			// Each rule shows its type, operator, priority, stopIfTrue and formulas joined by "|".
			// When it has a dxf, rgb and icvBack follow as six hex digits each.
			return f.cellPosition.Cell + " " + string.Join(";", f.cfRules.Select(r => r.type + " " + r._operator + " " + r.priority + " " + r.stopIfTrue + " " + string.Join("|", r.formula)
				+ (r.dxf == null ? "" : " " + r.dxf.rgb.ToString("X6") + " " + r.dxf.icvBack.ToString("X6"))));
		}

		// validation.xlsx は LibreOffice で作った：データの入力規則 5 つ、条件付き書式 2 つ、URL と シート内のハイパーリンク
		[Fact]
		public void ValidationsFormatsAndLinks_ReadFromAWorkbook()
		{
			using (ScratchBook b = new ScratchBook(System.IO.File.ReadAllBytes(ScratchBook.Data("validation.xlsx"))))
			{
				XlsxCore x = b.X;
				Assert.Equal(5, x.GetDataValidationCount());
				Assert.Equal(new[] {
					"list equal 100 B2 [a|b|c] 0 0",
					"list equal 100 B3 [Red|Green|Blue] 0 0",
					"whole between 111 C2:C5 [] 1 10 Count:1 to 10:Bad:Out of range",
					"decimal greaterThan 100 D2 [] 0.5 0",
					"custom equal 100 E2 [E2>0] 0 0" }, Enumerable.Range(0, 5).Select(i => Text(x.GetDataValidation(i))));
				// An index past the last entry returns null rather than throwing, here for
				// validations, formats and links alike.
				Assert.Null(x.GetDataValidation(5));

				Assert.Equal(2, x.GetConditionalFormattingCount());
				Assert.Equal("F2:F10 1 6 2 -1 5 006600 CCFFCC", Text(x.GetConditionalFormatting(0)));
				Assert.Equal("G2:G5 2 -1 3 -1 G2<0 0000CC CCCCFF", Text(x.GetConditionalFormatting(1)));
				Assert.Null(x.GetConditionalFormatting(2));

				Assert.Equal(2, x.GetHyperlinkCount());
				Hyperlink link = x.GetHyperlink(0);
				// The hyperlink's cell position and target come back from index 0.
				Assert.Equal("H2 https://example.com/", link.cellPosition.Cell + " " + link.hyperlink);
				Assert.Null(x.GetHyperlink(1));
				Assert.Null(x.GetHyperlink(2));
			}
		}

		// 入力規則の種類ごとの読み方：名前で指す別シートの一覧、既定の比較（between）、数値でない式、複数のセル範囲
		[Theory]
		[InlineData("type=\"list\" allowBlank=\"1\" sqref=\"A1 B2:B3\"><formula1>Colors</formula1>", "list between 100 A1,B2:B3 [x|y] 0 0")]
		[InlineData("type=\"whole\" showErrorMessage=\"0\" sqref=\"C1\"><formula1>1</formula1><formula2>9</formula2>", "whole between 000 C1 [] 1 9")]
		[InlineData("type=\"textLength\" operator=\"lessThan\" sqref=\"D1\"><formula1>LIMIT</formula1>", "textLength lessThan 000 D1 [LIMIT] 0 0")]
		[InlineData("type=\"date\" operator=\"notBetween\" sqref=\"E1\"><formula1>DATE(2020,1,1)</formula1><formula2>TODAY()</formula2>", "date notBetween 000 E1 [DATE(2020,1,1)|TODAY()] 0 0")]
		[InlineData("type=\"none\" showInputMessage=\"true\" promptTitle=\"T\" prompt=\"P\" sqref=\"F1\">", "none between 010 F1 [] 0 0 T:P::")]
		public void DataValidation_ReadByType(string validation, string expected)
		{
			// Make writes the validation into Sheet1, the two string cells into Sheet2, the
			// defined name into workbook.xml and x, y as shared strings 0 and 1.
			byte[] template = ScratchBook.Make(new[] { "<sheetData/><dataValidations count=\"1\"><dataValidation " + validation + "</dataValidation></dataValidations>",
				"<sheetData><row r=\"1\"><c r=\"A1\" t=\"s\"><v>0</v></c></row><row r=\"2\"><c r=\"A2\" t=\"s\"><v>1</v></c></row></sheetData>" },
				"<definedName name=\"Colors\">Sheet2!$A$1:$A$2</definedName>", new[] { "x", "y" });
			using (ScratchBook b = new ScratchBook(template))
				Assert.Equal(expected, Text(b.X.GetDataValidation(0)));
		}
	}
}
