using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using Xunit;

namespace JalvoRia.ExcelCreator.Xlsx.Tests
{
	public class ViewTests : IDisposable
	{
		readonly string book = TestBook.TempName(".xlsx");
		readonly Document document = new Document();

		public ViewTests()
		{
			TestBook.Save(book);
		}

		public void Dispose()
		{
			document.Dispose();
			File.Delete(book);
		}

		/// <summary>Reads the test workbook and lays out one sheet as PDFCreator does.</summary>
		View Layout(int sheetNo, int dpi, bool applyPrintArea = false)
		{
			document.ExcelFileType = ExcelFileType.Excel2007;
			document.PDFApplyPrintArea = applyPrintArea;
			Assert.Equal(2, document.SetViewData(book));
			document.Close();
			var view = new View();
			view.SetDpi(dpi, dpi);
			view.Document = document;
			List<PageData> pages = null;
			view.MakeItem(document.ViewData[sheetNo], sheetNo, ref pages);
			return view;
		}

		Bitmap Paint(View view, int zoom)
		{
			var bitmap = new Bitmap(900, 1200);
			using (Graphics g = Graphics.FromImage(bitmap))
			{
				g.Clear(Color.White);
				view.SetZoom(zoom, 100);
				view.OnPaint(new ViewGraphics(g, 0), document.ViewData[0], 0, 0, 0, 1);
			}
			return bitmap;
		}

		/// <summary>Top-left pixel of a colour (within a tolerance), or (-1, -1).</summary>
		static Point Find(Bitmap bitmap, Color color)
		{
			for (int y = 0; y < bitmap.Height; y++)
				for (int x = 0; x < bitmap.Width; x++)
				{
					Color c = bitmap.GetPixel(x, y);
					if (Math.Abs(c.R - color.R) + Math.Abs(c.G - color.G) + Math.Abs(c.B - color.B) < 30)
						return new Point(x, y);
				}
			return new Point(-1, -1);
		}

		// The yellow fill of A6, the picture (red square on blue), the ellipse's fill and black text.
		[Fact]
		public void OnPaint_DrawsPageOntoBitmap()
		{
			using (Bitmap bitmap = Paint(Layout(0, 96), 100))
			{
				foreach (Color color in new[] { Color.Yellow, Color.Red, Color.RoyalBlue, Color.FromArgb(0x9D, 0xC3, 0xE6), Color.Black })
					Assert.NotEqual(new Point(-1, -1), Find(bitmap, color));
			}
		}

		// The merged A8:C8 keeps its outline but not the borders its cells have inside it.
		[Fact]
		public void OnPaint_MergedCell_DrawsNoInnerBorder()
		{
			using (Bitmap bitmap = Paint(Layout(0, 96), 100))
			{
				ViewData vd = document.ViewData[0];
				Rectangle merged = vd.cellData.First(c => c.start.Width == 2 && c.start.Y == 7).end;
				int inner = merged.X + vd.cellWidth[0];
				Assert.Equal(new Rectangle(0, 7, 2, 7), vd.cellData.First(c => c.end == merged).start);
				Assert.True(bitmap.GetPixel(merged.X, merged.Y + 3).GetBrightness() < 0.5);
				Assert.True(bitmap.GetPixel(inner, merged.Y + 3).GetBrightness() > 0.9);
			}
		}

		// Halving the zoom halves where the fill of A6 is drawn.
		[Fact]
		public void OnPaint_Zoom_ScalesTheDrawing()
		{
			View view = Layout(0, 96);
			Point full, half;
			using (Bitmap bitmap = Paint(view, 100))
				full = Find(bitmap, Color.Yellow);
			using (Bitmap bitmap = Paint(view, 50))
				half = Find(bitmap, Color.Yellow);

			Assert.InRange(half.X, full.X / 2 - 1, full.X / 2 + 1);
			Assert.InRange(half.Y, full.Y / 2 - 1, full.Y / 2 + 1);
		}

		// A4 (210 x 297 mm), margins 17/19 mm and header 7 mm (as whole millimetres) turned into pixels;
		// column widths grow with the DPI.
		[Theory]
		[InlineData(96)]
		[InlineData(300)]
		[InlineData(960)]
		public void MakeItem_ConvertsPaperAndCellsToDpi(int dpi)
		{
			View view = Layout(0, dpi);
			ViewData vd = document.ViewData[0];

			Assert.Equal(new[] { 2100 * dpi / 254, 2970 * dpi / 254 }, new[] { vd.paperWidth, vd.paperHeight });
			Assert.Equal(new Rectangle(170 * dpi / 254, 190 * dpi / 254, 170 * dpi / 254, 190 * dpi / 254), vd.marginArea);
			Assert.Equal(70 * dpi / 254, vd.headerMargin);
			// Column A is 14 digits of DejaVu Sans 11 pt wide (a digit is 0.64 em, about 0.1 inch).
			Assert.InRange(vd.cellWidth[0] / (double)dpi, 1.3, 1.6);
		}

		// "Data": rows 1-30 and 31-60 by the manual break, or only A1:B10 when the print area applies.
		[Theory]
		[InlineData(false, "0,0,1,29 0,30,1,59")]
		[InlineData(true, "0,0,1,9")]
		public void MakeItem_BreaksPagesAtBreaksAndPrintArea(bool applyPrintArea, string pages)
		{
			Layout(1, 300, applyPrintArea);
			ViewData vd = document.ViewData[1];

			Assert.Equal(pages, string.Join(" ", vd.pageRect.Select(r => r.X + "," + r.Y + "," + r.Width + "," + r.Height)));
			Assert.Equal(vd.pageRect.Count, vd.pageRectCount);
		}
	}
}
