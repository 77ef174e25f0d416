/*
 * Checks page setup on XlsxCore: paper, scale, orientation, resolution, centering and margins. It
 * also covers the paper size from the printer settings part, header and footer, page breaks, zero
 * display, zoom and grid lines, then changes them and reads them back. Template gives Sheet1 a
 * full setup and a DEVMODE blob, and leaves Sheet2 bare so that it shows the defaults.
 */
using System;
using System.Drawing;
using System.Text;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using Xunit;

namespace JalvoRia.Xlsx.Tests
{
	public class PageSetupTests
	{
		// Sheet1：ページ設定一式と印刷設定（DEVMODE：用紙 148x100mm "Postcard"、600dpi）、Sheet2：何もなし
		static byte[] Template()
		{
			// The offsets follow the DEVMODEW layout: dmPaperLength at 80 and dmPaperWidth at 82,
			// in tenths of a millimetre, dmPrintQuality at 90, and dmFormName at 102 as UTF-16.
			byte[] devmode = new byte[220];
			BitConverter.GetBytes((short)1480).CopyTo(devmode, 80);
			BitConverter.GetBytes((short)1000).CopyTo(devmode, 82);
			BitConverter.GetBytes((short)600).CopyTo(devmode, 90);
			Encoding.Unicode.GetBytes("Postcard").CopyTo(devmode, 102);
			return ScratchBook.Make(new[] {
				"<sheetViews><sheetView showZeros=\"0\" workbookViewId=\"0\"/></sheetViews><sheetData/><printOptions horizontalCentered=\"1\" verticalCentered=\"1\"/>"
				+ "<pageMargins left=\"0.5\" right=\"0.6\" top=\"0.7\" bottom=\"0.8\" header=\"0.2\" footer=\"0.3\"/><pageSetup paperSize=\"8\" scale=\"75\" orientation=\"landscape\" pageOrder=\"overThenDown\" r:id=\"rId1\"/>"
				+ "<headerFooter><oddHeader>&amp;CTitle</oddHeader><oddFooter>&amp;RPage &amp;P</oddFooter></headerFooter>"
				+ "<rowBreaks count=\"2\" manualBreakCount=\"2\"><brk id=\"10\" max=\"16383\" man=\"1\"/><brk id=\"20\" max=\"16383\" man=\"1\"/></rowBreaks><colBreaks count=\"1\" manualBreakCount=\"1\"><brk id=\"5\" max=\"1048575\" man=\"1\"/></colBreaks>",
				"<sheetData/>" }, null, null,
				"xl/worksheets/_rels/sheet1.xml.rels", ScratchBook.Rels("rId1", "printerSettings", "../printerSettings/printerSettings1.bin"),
				"xl/printerSettings/printerSettings1.bin", devmode);
		}

		static string Page(XlsxCore x)
		{
			int paper = 0, scale = 0, orientation = 0, resolution = 0, order = -1, center = -1;
			x.GetPageMode2(ref paper, ref scale, ref orientation, ref resolution);
			x.GetSheetMode(ref order, ref center);
			Rectangle m = new Rectangle();
			short header = 0, footer = 0;
			x.GetMargin(ref m, ref header, ref footer);
			// Margins print as left, right, top, bottom, taken from X, Width, Y, Height.
			return paper + " " + scale + " " + orientation + " " + resolution + " " + center + " " + m.X + "," + m.Width + "," + m.Y + "," + m.Height + "," + header + "," + footer;
		}

		[Fact]
		public void PageSetup_ReadWrittenAndReadBack()
		{
			using (ScratchBook b = new ScratchBook(Template()))
			{
				XlsxCore x = b.X;
				// Inch margins come out as whole millimetres, truncated: 0.5 in is 12.7 mm, giving
				// 12, and 0.7 in is 17.78, giving 17. Landscape reads as orientation 0, and
				// centering in both directions reads as 3.
				Assert.Equal("8 75 0 600 3 12,15,17,20,5,7", Page(x));
				int height = 0, width = 0, vCount = 0, hCount = 0;
				string paperName = null, header = null, footer = null;
				x.GetPaperSize(ref height, ref width, ref paperName);
				Assert.Equal("1480 1000 Postcard", height + " " + width + " " + paperName);
				x.GetHeaderFooter2(ref header, ref footer);
				Assert.Equal("&CTitle|&RPage &P", header + "|" + footer);
				x.GetBreakCount(ref vCount, ref hCount);
				int[] v = new int[vCount], h = new int[hCount];
				x.GetVBreak(v, vCount);
				x.GetHBreak(h, hCount);
				// Vertical breaks are the column break ids and horizontal breaks the row break
				// ids, as written in the XML.
				Assert.Equal("5|10,20", string.Join(",", v) + "|" + string.Join(",", h));
				Assert.False(x.IsDspZeros);
				int order = -1, center = -1;
				x.GetSheetMode(ref order, ref center);
				// overThenDown reads as order 1.
				Assert.Equal(1, order);

				// PageMode sets paper 9, scale 80, orientation 2, and header and footer margins of
				// 8 and 14; the resolution stays 600.
				x.PageMode(9, 80, 2, 8, 14);
				x.SetMargin(10, 12, 16, 18);
				x.Zoom = 150;
				x.ModeGrid = false;
				x.HeaderFooterMode = HeaderFooterMode.OddEven | HeaderFooterMode.First;
				Assert.Equal(0, (int)x.ErrorNo);

				XlsxCore y = b.Reopen();
				Assert.Equal("9 80 2 600 3 10,12,16,18,8,14", Page(y));
				string sheet = b.Part("xl/worksheets/sheet1.xml");
				Assert.Contains("zoomScale=\"150\"", sheet);
				Assert.Contains("showGridLines=\"0\"", sheet);
				Assert.Contains("<headerFooter differentOddEven=\"1\" differentFirst=\"1\"><oddHeader>", sheet);
			}
		}

		// 設定のないシートは既定値（A4、100%、縦）、表示の設定は sheetView がなければ、倍率が範囲外なら失敗
		[Fact]
		public void PageSetup_DefaultsAndRefusedValues()
		{
			using (ScratchBook b = new ScratchBook(Template()))
			{
				XlsxCore x = b.X;
				x.Zoom = 401;
				// A zoom of 401 is refused with cmErrorData.
				Assert.Equal(ErrorNo.cmErrorData, x.ErrorNo);
				x.SheetNo = 1;
				// The bare sheet reads paper 9, scale 100 and orientation 2, with zeros everywhere
				// else.
				Assert.Equal("9 100 2 0 0 0,0,0,0,0,0", Page(x));
				int height = -1, width = -1, vCount = -1, hCount = -1;
				string paperName = "none", header = null, footer = null;
				x.GetPaperSize(ref height, ref width, ref paperName);
				x.GetHeaderFooter2(ref header, ref footer);
				x.GetBreakCount(ref vCount, ref hCount);
				// With no printer settings, GetPaperSize leaves its arguments as they were, and
				// both break counts are 0.
				Assert.Equal("-1 -1 none||0 0", height + " " + width + " " + paperName + "|" + header + "|" + footer + vCount + " " + hCount);
				Assert.True(x.IsDspZeros);
				// Sheet2 has no sheetView, so even an in-range zoom fails there.
				x.Zoom = 150;
				Assert.Equal(ErrorNo.cmErrorData, x.ErrorNo);
			}
		}
	}
}
