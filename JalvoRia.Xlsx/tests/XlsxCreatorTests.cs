/*
 * Runs XlsxCreator end to end against the template.xlsx, block.emf and picture.png test data, each
 * test writing into its own temporary directory that Dispose removes. One test drives a fixed
 * sequence of sheet, row, style, image and page-break calls, then reads the result back with
 * XlsxCore. The others check that a one-cell merge is refused and that the right border styles and
 * drawing anchors reach the saved XML.
 */
using System;
using System.IO;
using System.IO.Compression;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using Xunit;

namespace JalvoRia.Xlsx.Tests
{
	public class XlsxCreatorTests : IDisposable
	{
		/// <summary>
		/// xUnit creates a new instance for each test, so every test gets its own directory.
		/// </summary>
		private readonly string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());

		public XlsxCreatorTests()
		{
			Directory.CreateDirectory(dir);
		}

		public void Dispose()
		{
			Directory.Delete(dir, true);
		}

		private static string Data(string name)
		{
			return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name);
		}

		private static string Part(string file, string name)
		{
			using (ZipArchive zip = ZipFile.OpenRead(file))
			using (StreamReader r = new StreamReader(zip.GetEntry(name).Open()))
			{
				return r.ReadToEnd();
			}
		}

		// Make_XlsFile_Wide's calls, in its order.
		[Fact]
		public void BuildsBookAsWordcnvDoes()
		{
			string output = Path.Combine(dir, "out.xlsx");
			XlsxCreator xls = new XlsxCreator();
			Assert.Equal(0, xls.OpenBook(output, Data("template.xlsx")));
			// Work continues on the copy at index 1, and DeleteSheet(0, 1) at the end leaves only
			// that renamed copy, as the reopened book shows.
			xls.CopySheet(0, 1);
			xls.SheetNo = 1;
			xls.Margin(20, 0, 15, 15);
			xls.Pos(0, 0, 0, 130).RowHeight = 12.75;
			xls.Pos(0, 2).Attr.FontName = "ＭＳ ゴシック";
			xls.Pos(0, 2).Str = "見出し";
			xls.Pos(0, 2).Attr.FontPoint = 14;
			// The merge covers columns 2 to 5 on row 4. GetMergeCellScope later returns it as
			// Rectangle(2, 4, 5, 4), whose last two fields hold end coordinates, not a width and
			// height.
			xls.Pos(2, 4, 5, 4).Attr.MergeCells = true;
			xls.Pos(2, 4).Str = "A";
			xls.Pos(2, 4, 5, 4).Attr.HorizontalAlignment = HorizontalAlignment.Center;
			xls.Pos(2, 4, 5, 4).Attr.VerticalAlignment = VerticalAlignment.Middle;
			xls.Pos(2, 4, 5, 4).Attr.LineLeft((BorderStyle)16777216, xlColor.Black);
			xls.Pos(2, 4, 5, 4).Attr.LineTop((BorderStyle)117440512, xlColor.Black);
			xls.Pos(2, 4, 5, 4).Attr.LineLeftUp((BorderStyle)16777216, xlColor.Black);
			// ScaleMode 6 makes AddImage positions and sizes millimetres; the anchor check in the
			// last test works this out.
			xls.ScaleMode = 6;
			xls.Pos(0, 6).Drawing.AddImage(Data("block.emf"), 0.7, 0.1, 170.7, 50, 170, 50);
			xls.Pos(0, 20).Drawing.AddImage(Data("picture.png"), 10, 5, 20, 10);
			xls.Pos(86, 65).Break = true;
			xls.SheetName = "Page 1～2";
			// 130 - 66 - 1 is 63 rows, 66 through 128, so row 65 with its page break stays.
			xls.RowDelete(66, 130 - 66 - 1);
			xls.DeleteSheet(0, 1);
			xls.CloseBook(true);
			Assert.Equal(ErrorNo.NoError, xls.ErrorNo);
			xls.Dispose();

			XlsxCore book = new XlsxCore(800912677);
			// The saved output is loaded from its bytes under a separate output name, so out.xlsx
			// itself is not written again.
			Assert.Equal(0, book.OpenBookEmbed(Path.Combine(dir, "again.xlsx"), File.ReadAllBytes(output)));
			Assert.Equal(1, book.SheetCount);
			Assert.Equal("Page 1～2", book.SheetName);
			Assert.Equal("見出し", book.Pos(0, 2).Str);
			Assert.Equal("A", book.Pos(2, 4).Str);
			Assert.Equal(new System.Drawing.Rectangle(2, 4, 5, 4), book.GetMergeCellScope()[0]);
			int v = 0, h = 0;
			book.GetBreakCount(ref v, ref h);
			// Only the break set on row 65 is checked, as one horizontal break; v is not checked.
			Assert.Equal(1, h);
			// Each of the two AddImage calls must leave one image in the saved book.
			Assert.Equal(2, book.ImageNames().Length);
			book.CloseBook(false);
		}

		[Fact]
		public void MergeOfSingleCellIsRefused()
		{
			XlsxCreator xls = new XlsxCreator();
			xls.OpenBook(Path.Combine(dir, "out.xlsx"), Data("template.xlsx"));
			// A merge of a single cell is refused and reported as CellMerge.
			xls.Pos(1, 1).Attr.MergeCells = true;
			Assert.Equal(ErrorNo.CellMerge, xls.ErrorNo);
			xls.CloseBook(false);
		}

		[Fact]
		public void BorderNumbersAreLineStylesAndImagesArePlacedInMillimetres()
		{
			string output = Path.Combine(dir, "out.xlsx");
			XlsxCreator xls = new XlsxCreator();
			xls.OpenBook(output, Data("template.xlsx"));
			// Each side and the up diagonal get a numeric border value, which styles.xml must show
			// as thin, medium, hair or diagonalUp.
			xls.Pos(1, 1).Attr.LineLeft((BorderStyle)16777216, xlColor.Black);
			xls.Pos(1, 1).Attr.LineRight((BorderStyle)33554432, xlColor.Black);
			xls.Pos(1, 1).Attr.LineBottom((BorderStyle)117440512, xlColor.Black);
			xls.Pos(1, 1).Attr.LineRightUp((BorderStyle)16777216, xlColor.Black);
			xls.ScaleMode = 6;
			xls.Pos(0, 3).Drawing.AddImage(Data("picture.png"), 0, 2, 25.4, 12);
			xls.CloseBook(true);

			string styles = Part(output, "xl/styles.xml");
			Assert.Contains("<left style=\"thin\"", styles);
			Assert.Contains("<right style=\"medium\"", styles);
			Assert.Contains("<bottom style=\"hair\"", styles);
			Assert.Contains("diagonalUp=\"1\"", styles);
			string drawing = Part(output, "xl/drawings/drawing1.xml");
			// 2 mm down from row 3 is 8 px; 25.4 x 10 mm is 96 x 38 px: 7 columns of 13 px and 5 px,
			// the rest of row 3 (9 px), row 4 (17 px) and 12 px.
			Assert.Contains("<xdr:from><xdr:col>0</xdr:col><xdr:colOff>0</xdr:colOff><xdr:row>3</xdr:row><xdr:rowOff>" + 8 * 9525 + "</xdr:rowOff>", drawing);
			// Anchor offsets are in EMU, with 9525 EMU to one pixel at 96 pixels per inch.
			Assert.Contains("<xdr:to><xdr:col>7</xdr:col><xdr:colOff>" + 5 * 9525 + "</xdr:colOff><xdr:row>5</xdr:row><xdr:rowOff>" + 12 * 9525 + "</xdr:rowOff>", drawing);
		}
	}
}
